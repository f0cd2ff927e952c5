' STAND-IN for the vane unit (a device), on channel 0 of the stand-in CAN bus (canlib.vb). It
' computes every frame it sends from the frames it is sent and from time, as shared/vane-unit.md
' describes: the angle follows the angular velocity, the raw force a torque curve over the angle
' turned, and samples are taken at the sampling rate into a numbered ring buffer.
Imports System.Threading

Public Class VaneUnit
    Private Const Version As UInt16 = 10100
    Private Const BufferSize As UInt16 = 1000
    Private Shared ReadOnly Lock As New Object
    Private Shared Started As Boolean

    ''' <summary>The unit's serial number; a 0x286 frame with a nonzero serial changes it.</summary>
    Public Shared Property Serial As UInt16 = 2317
    Private Shared Gear As UInt16 = 1
    Private Shared Pulses As UInt16 = 3600
    Private Shared Cal1Raw As UInt16 = 5400
    Private Shared Cal2Raw As UInt16 = 65000
    Private Shared Cal1Nm As Int16 = 0
    Private Shared Cal2Nm As Int16 = 10000
    Private Shared ReadOnly CompileTime As UInt32 = (New DateTime(2026, 1, 15, 8, 0, 0) - New DateTime(1970, 1, 1)).TotalSeconds
    Private Shared ClockBase As Double
    Private Shared ReadOnly ClockTimer As Stopwatch = Stopwatch.StartNew()
    Private Shared Alarms As UInt16 = 16
    Private Shared AngleV As Int16
    Private Shared Angle As Double
    Private Shared SamplingRate As UInt16
    Private Shared Commands As UInt16
    Private Shared Newest As UInt16
    Private Shared LastRequested As UInt16
    Private Shared ReadOnly Held(BufferSize) As Boolean
    Private Shared ReadOnly SampleTime(BufferSize) As Double
    Private Shared ReadOnly SampleAngle(BufferSize) As Int16
    Private Shared ReadOnly SampleRaw(BufferSize) As UInt16

    ''' <summary>Off, the unit sends nothing and ignores what it is sent; on, it goes on as it was.</summary>
    Public Shared Property Powered As Boolean = True

    Friend Shared Sub PlugIn()
        SyncLock Lock
            If Started Then Exit Sub
            Started = True
        End SyncLock
        Dim T As New Thread(AddressOf Run) With {.IsBackground = True}
        T.Start()
    End Sub

    Private Shared Sub Run()
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Dim LastTick As Double = 0, LastReport As Double = 0, LastSample As Double = 0
        Do
            Thread.Sleep(5)
            Dim Now As Double = Watch.Elapsed.TotalMilliseconds
            Dim Frames As New List(Of KeyValuePair(Of Integer, Byte()))
            SyncLock Lock
                If Powered Then
                    Angle += AngleV * (Now - LastTick) / 60000.0
                    If SamplingRate = 0 Then LastSample = Now
                    While SamplingRate > 0 AndAlso Now - LastSample >= SamplingRate
                        LastSample += SamplingRate
                        TakeSample((Now - LastSample) / 1000)
                    End While
                    If Now - LastReport >= 100 Then
                        LastReport = Now
                        Frames.Add(Frame(&H185, 5, Alarms, Newest, 0))
                        Frames.Add(Frame(&H285, RawForce(), CUShort(AngleTenths() And &HFFFF), CUShort(AngleV And &HFFFF), 0))
                    End If
                Else
                    LastReport = Now : LastSample = Now
                End If
                LastTick = Now
            End SyncLock
            Send(Frames)
        Loop
    End Sub

    Private Shared Function AngleTenths() As Int16
        Dim Tenths As Long = CLng(Math.Round(Angle * 10)) Mod 65536
        If Tenths > 32767 Then Tenths -= 65536
        If Tenths < -32768 Then Tenths += 65536
        Return CShort(Tenths)
    End Function

    ''' <summary>
    ''' The zero level while at rest; turning, the torque rises to a peak at 15 degrees turned, then
    ''' falls toward a residual, in hundredths of Nm, through the two calibration points.
    ''' </summary>
    Private Shared Function RawForce() As UInt16
        Dim Turned As Double = Math.Abs(Angle)
        Dim Torque As Double = 0
        If AngleV <> 0 Then
            Torque = If(Turned < 15, 3000 * Turned / 15, 1200 + 1800 * Math.Exp(-(Turned - 15) / 20))
        End If
        Dim Raw As Double = Cal1Raw + (Torque - Cal1Nm) * (CDbl(Cal2Raw) - Cal1Raw) / If(Cal2Nm = Cal1Nm, 1, CDbl(Cal2Nm) - Cal1Nm)
        Return CUShort(Math.Max(1, Math.Min(65535, Raw)))
    End Function

    Private Shared Function Clock() As Double
        Return ClockBase + ClockTimer.Elapsed.TotalSeconds
    End Function

    ''' <param name="Late">Seconds since the sample was due.</param>
    Private Shared Sub TakeSample(ByVal Late As Double)
        Newest = If(Newest >= BufferSize, 1US, CUShort(Newest + 1))
        If Held(Newest) AndAlso Newest = LastRequested Then Alarms = Alarms Or 8US
        Held(Newest) = True
        SampleTime(Newest) = Clock() - Late
        SampleAngle(Newest) = AngleTenths()
        SampleRaw(Newest) = RawForce()
    End Sub

    ''' <summary>Called by the stand-in bus with each frame written on channel 0.</summary>
    Friend Shared Sub Receive(ByVal Id As Integer, ByVal Msg As Byte())
        Dim Frames As New List(Of KeyValuePair(Of Integer, Byte()))
        SyncLock Lock
            If Not Powered Then Exit Sub
            Dim W0 As UInt16 = BitConverter.ToUInt16(Msg, 0), W1 As UInt16 = BitConverter.ToUInt16(Msg, 2)
            Dim W2 As UInt16 = BitConverter.ToUInt16(Msg, 4), W3 As UInt16 = BitConverter.ToUInt16(Msg, 6)
            Select Case Id
                Case &H186
                    AngleV = BitConverter.ToInt16(Msg, 0)
                    If SamplingRate = 0 AndAlso W1 > 0 Then
                        Newest = 0
                        Array.Clear(Held, 0, Held.Length)
                        Alarms = Alarms And Not 8US
                    End If
                    SamplingRate = W1
                    If W3 <> Commands Then Angle = 0
                    Commands = W3
                    If W2 >= 1 AndAlso W2 <= BufferSize AndAlso Held(W2) Then
                        LastRequested = W2
                        Dim Seconds As Double = Math.Floor(SampleTime(W2))
                        Dim F As Byte() = Frame(&H385, W2, 0, 0, CUShort(Math.Floor((SampleTime(W2) - Seconds) * 1000))).Value
                        Array.Copy(BitConverter.GetBytes(CUInt(Seconds)), 0, F, 2, 4)
                        Frames.Add(New KeyValuePair(Of Integer, Byte())(&H385, F))
                        Frames.Add(Frame(&H485, W2, CUShort(SampleAngle(W2) And &HFFFF), SampleRaw(W2), 0))
                    End If
                Case &H286
                    Dim Time As UInt32 = BitConverter.ToUInt32(Msg, 4)
                    If W0 = 0 AndAlso W1 = 0 AndAlso Time = 0 Then
                        Frames.Add(Frame(&H1A5, Version, Serial, BufferSize, &H100))
                        Frames.Add(Frame(&H2A5, CUShort(CompileTime And &HFFFF), CUShort(CompileTime >> 16), 0, 0))
                        Frames.Add(Calibration())
                    End If
                    If W0 <> 0 Then Serial = W0
                    If W1 <> 0 Then Gear = W1
                    If Time <> 0 Then
                        ClockBase = Time : ClockTimer.Restart()
                        Alarms = Alarms And Not 16US
                    End If
                Case &H386
                    If W0 <> 0 Then Pulses = W0
                Case &H486
                    Cal1Raw = W0 : Cal2Raw = W1 : Cal1Nm = BitConverter.ToInt16(Msg, 4) : Cal2Nm = BitConverter.ToInt16(Msg, 6)
                    Frames.Add(Calibration())
            End Select
        End SyncLock
        Send(Frames)
    End Sub

    Private Shared Function Calibration() As KeyValuePair(Of Integer, Byte())
        Return Frame(&H3A5, Cal1Raw, Cal2Raw, CUShort(Cal1Nm And &HFFFF), CUShort(Cal2Nm And &HFFFF))
    End Function

    Private Shared Function Frame(ByVal Id As Integer, ByVal W0 As UInt16, ByVal W1 As UInt16, ByVal W2 As UInt16, ByVal W3 As UInt16) As KeyValuePair(Of Integer, Byte())
        Dim Msg(7) As Byte
        For i As Integer = 0 To 3
            Array.Copy(BitConverter.GetBytes({W0, W1, W2, W3}(i)), 0, Msg, i * 2, 2)
        Next
        Return New KeyValuePair(Of Integer, Byte())(Id, Msg)
    End Function

    Private Shared Sub Send(ByVal Frames As List(Of KeyValuePair(Of Integer, Byte())))
        For Each F As KeyValuePair(Of Integer, Byte()) In Frames
            canlib.UnitWrite(F.Key, F.Value)
        Next
    End Sub
End Class

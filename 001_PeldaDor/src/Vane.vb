' Drives a rotating-vane torque unit over a CAN bus through canlib. ConnectUnit finds a channel
' whose unit answers with its serial, then starts a receive thread and a send thread. The receive
' thread decodes status, live readings, stored samples, identity and calibration frames. The send
' thread repeats the 0x186 command frame at least every 500 ms. Stored samples are fetched one
' number at a time: each 0x185 status drives GetNextSample to request a number, and the paired
' 0x385/0x485 replies are stored and logged by ReceiveSample. Speed, sampling rate, log path and
' last serial persist in the current user's registry. CleanUp closes the channel when the threads
' end and can start ReConnect.
Imports System.Threading
Imports Microsoft.Win32

Public Class Vane
    ''' <summary>
    ''' Stored samples live here from index 1 up to NrSamples, and index 0 is never filled. Because
    ''' the array is Shared, every instance sees the same samples. ReceiveSample grows it by 100000
    ''' entries when full.
    ''' </summary>
    Private Shared Samples(1000) As TorqueSample
    ''' <summary>
    ''' One stored sample. Time is built from the unit's epoch seconds plus milliseconds. Angle is
    ''' divided by 10 in the log line. RawForce is the raw count that Calibrated converts.
    ''' </summary>
    Public Structure TorqueSample
        Dim Used As Boolean
        Dim Time As DateTime
        Dim RawForce As UInt16
        Dim Angle As Int16
    End Structure
    ''' <summary>
    ''' C_ fields hold the latest values decoded from frames the unit sends. CI_ fields hold values
    ''' sent in the 0x186 frame: CI_AngleV in bytes 0-1, CI_SamplingRate in bytes 2-3,
    ''' CI_LoadSampleNr in bytes 4-5 and CI_Commands in bytes 6-7.
    ''' </summary>
    Private Shared C_SystemState As UInt16
    Private Shared C_AlarmBits As UInt16
    Private Shared C_NewestSample As UInt16
    Private Shared C_CurrentRawForce As UInt16
    Private Shared C_CurrentAngle As Int16
    Private Shared C_CurrentAngleV As Int16
    ''' <summary>
    ''' A stored sample arrives in two frames. 0x385 carries the number, seconds and milliseconds,
    ''' and 0x485 carries the number again, the angle and the raw force. ReceiveSample stores it
    ''' only when both numbers agree.
    ''' </summary>
    Private Shared C_SampleNr As UInt16
    Private Shared C_SampleTime As UInt32
    Private Shared C_SampleMs As UInt16
    Private Shared C_SampleNr2 As UInt16
    Private Shared C_SampleAngle As Int16
    Private Shared C_SampleRawForce As UInt16
    Private Shared C_SampleReserved As UInt16
    Private Shared C_Version As UInt16
    Private Shared C_Serial As UInt16
    Private Shared C_BufferSize As UInt16
    Private Shared C_CompileDT As UInt32
    Private Shared CI_AngleV As Int16
    Private Shared CI_SamplingRate As UInt16
    Private Shared CI_LoadSampleNr As UInt16
    Private Shared CI_PulsesPerRotation As UInt16
    Private Shared CI_SetTime As UInt32
    Private Shared C_InitCounter As Byte
    ''' <summary>
    ''' ResetAngle's only action is to increment this value and send the frame.
    ''' </summary>
    Private Shared CI_Commands As UInt16

#Region "Dimensions and declarations"
    ''' <summary>
    ''' Index of the canlib channel in use, -1 until ConnectUnit scans. Receive and Send each open
    ''' their own handle on this channel.
    ''' </summary>
    Private Shared Channel As Integer = -1
    ''' <summary>
    ''' Opened by ConnectUnit and used by the parameter setters; CleanUp closes it. The 0x186 frame
    ''' goes out through CanTxHandle, which Send opens.
    ''' </summary>
    Private CanHandle As Int32
    Private CanTxHandle As Int32 = 0
    ''' <summary>
    ''' Each of these is replaced by a new Thread object before it is started, because a Thread
    ''' cannot be started twice.
    ''' </summary>
    Private ReConnectThread As New Threading.Thread(AddressOf ReConnect)
    Private ReceiveThread As New Threading.Thread(AddressOf Receive)
    Private SendThread As New Threading.Thread(AddressOf Send)
    Private CleanUpThread As New Threading.Thread(AddressOf CleanUp)
    Private LastSend186h As DateTime
    ''' <summary>
    ''' Connected is set only by ConnectUnit after a matching reply. Disconnect, CleanUp, or either
    ''' thread clears it when the link fails, and both threads stop when it is False. TestConnection
    ''' keeps Receive running during ConnectUnit's probe, before Connected is set.
    ''' </summary>
    Private Connected As Boolean
    Private TestConnection As Boolean
    Private ReConnectTo As Int32 '0 = no reconnect, >= 1 = connect to this unit
    ''' <summary>
    ''' LastSampleNr is the unit's number of the last stored sample, 0 after a clear. NrSamples is
    ''' both the count and the highest used index of Samples.
    ''' </summary>
    Private Shared LastSampleNr As Int32
    Private Shared NrSamples As Int32
    ''' <summary>
    ''' Once NrSamples reaches this value, Errors reports bit 6.
    ''' </summary>
    Private SamplesLimit As Int32 = Int32.MaxValue - 1
    Private LogFile As String
    Private LogFilePath As String
    ''' <summary>
    ''' 1048576 bytes. NextLogFile reuses the day's last file only while it is smaller than this,
    ''' and ReceiveSample moves to a new file when 50 more bytes would pass it.
    ''' </summary>
    Private LogFileLimit As Int32 = 1048576
    Private IncorrectValue As Boolean
    ''' <summary>
    ''' Nonzero sampling rates below this are rejected and replaced by 0; 0 itself is accepted.
    ''' </summary>
    Private SamplingRateLowLimit As UInt16 = 20
    Public PlcBufferOverflow As Boolean
    ''' <summary>
    ''' ConnectLock keeps Connect and ReConnect from probing at the same time. ReceiveLock keeps
    ''' sample storage and ClearAllSamples apart. ConnectingLock guards the Connecting flag.
    ''' Send186hLock serialises request numbers and frame timing.
    ''' </summary>
    Private Shared ConnectLock As New Object
    Private Shared ReceiveLock As New Object
    Private Shared Connecting As Boolean = False
    Private Shared ConnectingLock As New Object
    ''' <summary>
    ''' These record which number is being requested and since when, so GetNextSample can skip a
    ''' number the unit does not answer within 1000 ms.
    ''' </summary>
    Private LoadSampleNrM As Int32
    Private LoadSampleTimer As DateTime
    ''' <summary>
    ''' Set when Send186h defers a frame. The Send thread then sends it once 50 ms have passed since
    ''' the last frame.
    ''' </summary>
    Private Send186Again As Boolean = False
    Private Send186LoadSampleNr As UInt16
    Private Send186hLock As New Object
    'Values for conversion raw vane value to Nm
    Public CF_Cal1Raw As Double = 5400
    Public CF_Cal1Nm As Double = 0
    Public CF_Cal2Raw As Double = 65000
    Public CF_Cal2Nm As Double = 100
    ''' <summary>
    ''' Raw counts per unit of the Nm value. Receive recomputes this and CalibrationZero, the raw
    ''' count at zero, from each 0x3A5 frame.
    ''' </summary>
    Private RawNm As Double = 595
    Public CalibrationZero As Double = 5400
#End Region

#Region "read-only properties"
    ''' <summary>
    ''' Age of the newest stored sample measured on the PC clock, or zero when there are no samples.
    ''' Sample times come from the unit's clock, which SetTime sets from this PC.
    ''' </summary>
    Public ReadOnly Property BufferDelay As TimeSpan
        Get
            If NrSamples = 0 Then
                Return TimeSpan.FromMilliseconds(0)
            Else
                Return DateTime.Now - Samples(NrSamples).Time
            End If
        End Get
    End Property

    ''' <summary>
    ''' Share of the unit's buffer not yet fetched: the distance from the requested number up to the
    ''' newest, wrapped by the buffer size. With newest 10, requested 990 and size 1000, Calc is
    ''' -980 + 1000 = 20, giving 0.02. When C_BufferSize is 0, the Double division gives NaN or
    ''' infinity instead of throwing.
    ''' </summary>
    Public ReadOnly Property BufferInUse As Double
        Get
            Dim Calc As Int32 = CInt(C_NewestSample) - CInt(CI_LoadSampleNr)
            If Calc < 0 Then Calc += C_BufferSize
            Return Calc / C_BufferSize
        End Get
    End Property

    Public ReadOnly Property SamplingRate As Integer
        Get
            Return CI_SamplingRate
        End Get
    End Property

    ''' <summary>
    ''' Loads the assembly file in the working directory for reflection only and packs its version
    ''' as major*10000 + minor*100 + build. For example, 1.0.5 gives 10005.
    ''' </summary>
    Public ReadOnly Property Version As UInt16
        Get
            Dim Path As String = ".\PeldaDor.dll"
            Dim Asm As System.Reflection.Assembly =
                System.Reflection.Assembly.ReflectionOnlyLoadFrom(Path)
            Dim Name As System.Reflection.AssemblyName
            Name = Asm.GetName()
            Dim Vs As System.Version = Name.Version
            Return CUShort(Vs.Major * 10000 + Vs.Minor * 100 + Vs.Build)
        End Get
    End Property
    ''' <summary>
    ''' Uses the file's creation time in UTC, not a timestamp stored in the assembly.
    ''' </summary>
    Public ReadOnly Property CompileDate As DateTime
        Get
            Return System.IO.File.GetCreationTimeUtc(".\PeldaDor.dll")
        End Get
    End Property

    Public ReadOnly Property PlcVersion As UInt16
        Get
            Return C_Version
        End Get
    End Property
    ''' <summary>
    ''' C_CompileDT holds seconds since 1970-01-01 from 0x2A5. The string parses to the same date
    ''' whether day or month is read first. A value of 0, meaning not yet received or reset by
    ''' CleanUp, returns DateTime's default value.
    ''' </summary>
    Public ReadOnly Property PlcCompileDate As DateTime
        Get
            Dim CD As New DateTime
            If C_CompileDT > 0 Then
                CD = CDate("01-01-1970")
                CD = CD.AddSeconds(C_CompileDT)
                Return CD
            Else
                Return CD
            End If
        End Get
    End Property

    Public ReadOnly Property VaneUnit As UInt16
        Get
            ' Reports 0 while disconnected, even if C_Serial still holds a value.
            Return IIf(Connected, C_Serial, 0)
        End Get
    End Property
    Public ReadOnly Property VaneUnitConnected As Boolean
        Get
            Return Connected
        End Get
    End Property

    ''' <summary>
    ''' Packs eight flags into a 16-bit value; CopyTo puts BitArray element i into bit i of the
    ''' Int32. For example, not connected plus a PLC reset gives 2 + 32 = 34. Alarm bits 8 and 16
    ''' are handled in Receive rather than here.
    ''' </summary>
    Public ReadOnly Property Errors As UInt16
        Get
            Dim E = New BitArray(16)
            Dim EV(0) As Int32
            E(0) = IncorrectValue            'Incorrect value given.
            E(1) = Not Connected             'Not connected to unit.
            E(2) = C_AlarmBits And 1         'Watchdog alarm from PLC
            E(3) = C_AlarmBits And 2         'Overrun time from PLC
            E(4) = C_AlarmBits And 4         'NMT Method Alarm
            E(5) = C_AlarmBits And 32        'Reset of PLC detected.
            E(6) = NrSamples >= SamplesLimit 'Limit of samples exceeded.
            E(7) = PlcBufferOverflow         'Buffer overflow in PLC detected
            E.CopyTo(EV, 0)
            Return EV(0)
        End Get
    End Property

    Public ReadOnly Property CurrentRawForce As UInt16
        Get
            Return C_CurrentRawForce
        End Get
    End Property

    Public ReadOnly Property CurrentAngle As Int16
        Get
            Return C_CurrentAngle
        End Get
    End Property

    Public ReadOnly Property CurrentAngleV As Int16
        Get
            Return C_CurrentAngleV
        End Get
    End Property

    Public ReadOnly Property SampleCount As Int32
        Get
            Return NrSamples
        End Get
    End Property

    ''' <summary>
    ''' Indexes run from 1 to SampleCount. An index outside that range returns an empty sample with
    ''' Time = DateTime.MinValue and sets IncorrectValue, and a valid read clears it.
    ''' </summary>
    Default Public ReadOnly Property Sample(ByVal n As Int32) As TorqueSample
        Get
            Dim TS As TorqueSample
            IncorrectValue = n > NrSamples OrElse n <= 0
            If Not IncorrectValue Then
                TS.Angle = Samples(n).Angle
                TS.Time = Samples(n).Time
                TS.RawForce = Samples(n).RawForce
                TS.Used = Samples(n).Used
            Else
                TS.Angle = 0
                TS.Time = DateTime.MinValue
                TS.RawForce = 0
                TS.Used = False
            End If
            Return TS
        End Get
    End Property
#End Region
#Region "Communication with vane unit"
    ''' <summary>
    ''' Narrowing to Int16 throws OverflowException outside -32768..32767. The value is saved to the
    ''' registry before the frame is sent.
    ''' </summary>
    Public Function SetAngularVelocity(AngularVelocity As Int32) As Boolean
        IncorrectValue = False
        CI_AngleV = AngularVelocity
        WriteRegistry()
        Return Send186h()
    End Function

    ''' <summary>
    ''' A rate of 1 to 19 sets IncorrectValue, and 0 is sent in its place. For example, a rate of 10
    ''' sends 0 and returns False. A negative rate throws when it is narrowed to UInt16.
    ''' </summary>
    Public Function SetSamplingRate(SamplingRate As Int32) As Boolean
        IncorrectValue = SamplingRate < SamplingRateLowLimit AndAlso SamplingRate > 0
        If IncorrectValue Then
            SamplingRate = 0
        End If
        CI_SamplingRate = SamplingRate
        WriteRegistry()
        Return Send186h() AndAlso Not IncorrectValue
    End Function

    ''' <summary>
    ''' Applies the same rate check as SetSamplingRate, but speed and rate go out together in one
    ''' frame.
    ''' </summary>
    Public Function StartWith(ByVal AngularVelocity As Int16, ByVal SamplingRate As UInt16) As Boolean
        IncorrectValue = SamplingRate < SamplingRateLowLimit AndAlso SamplingRate > 0
        If IncorrectValue Then
            SamplingRate = 0
        End If
        CI_AngleV = AngularVelocity
        CI_SamplingRate = SamplingRate
        WriteRegistry()
        Return Send186h() AndAlso Not IncorrectValue
    End Function

    ''' <summary>
    ''' The 0 is not written to the registry. The next Connect to the same unit therefore restores
    ''' the saved speed, and the next 0x186 frame sends it.
    ''' </summary>
    Public Function StopMotor() As Boolean
        CI_AngleV = 0
        Return Send186h()
    End Function

    ''' <summary>
    ''' Zeroes the rate without saving it, then sends a single frame through StopMotor.
    ''' </summary>
    Public Function StopAll() As Boolean
        CI_SamplingRate = 0
        Return StopMotor()
    End Function

    Public Function ClearAllSamples() As Boolean
        ' Index 0 is never filled, and ReceiveSample grows the array again as needed. The lock
        ' keeps ReceiveSample from storing a sample while the array is emptied.
        SyncLock ReceiveLock
            ReDim Samples(0)
            NrSamples = 0
            ' UInt16.MaxValue (65535) marks that no sample is requested.
            CI_LoadSampleNr = UInt16.MaxValue
            LastSampleNr = 0
        End SyncLock
        ' Sends the 65535 marker. With LastSampleNr at 0, the next 0x185 status makes
        ' GetNextSample request number 1.
        If Connected Then Send186h()
        PlcBufferOverflow = False
        Return True
    End Function

    Public Function ResetAngle() As Boolean
        CI_Commands += 1
        Return Send186h()
    End Function

    'Set parameters in unit: device serial, gear of rotating blades, pulses per rotation, two calibration points
    'Only if serial number, gear of blades and pulses per rotation are not zero
    Public Function SetParameters(ByVal Serial As UInt16, ByVal Gear As UInt16, ByVal PulsesPerRotation As UInt16, Optional ByVal Cal1Raw As UInt16 = 6000, Optional ByVal Cal2Raw As UInt16 = 65535, Optional ByVal Cal1Nm As Int16 = 0, Optional ByVal Cal2Nm As Int16 = 10000) As Boolean
        ' Nothing is sent if any of the three required values is 0. Three frames go out: 0x286
        ' carries serial and gear, 0x386 carries pulses per rotation, and 0x486 carries both
        ' calibration points.
        IncorrectValue = (Serial = 0 OrElse Gear = 0) OrElse PulsesPerRotation = 0
        If IncorrectValue Then Return False
        Dim CanErr As canlibCLSNET.canlib.canStatus
        Dim C1(7) As Byte
        Dim C2(7) As Byte
        Dim C3(7) As Byte
        Dim B1(2) As Byte
        Dim B2(2) As Byte
        Dim B3(2) As Byte

        ' BitConverter puts the low byte first on little-endian hosts, the same order Receive
        ' assumes when it decodes frames.
        B1 = BitConverter.GetBytes(Serial) : C1(0) = B1(0) : C1(1) = B1(1)
        B1 = BitConverter.GetBytes(Gear) : C1(2) = B1(0) : C1(3) = B1(1)
        B2 = BitConverter.GetBytes(PulsesPerRotation) : C2(0) = B2(0) : C2(1) = B2(1)

        B3 = BitConverter.GetBytes(Cal1Raw) : C3(0) = B3(0) : C3(1) = B3(1)
        B3 = BitConverter.GetBytes(Cal2Raw) : C3(2) = B3(0) : C3(3) = B3(1)
        B3 = BitConverter.GetBytes(Cal1Nm) : C3(4) = B3(0) : C3(5) = B3(1)
        B3 = BitConverter.GetBytes(Cal2Nm) : C3(6) = B3(0) : C3(7) = B3(1)

        CanErr = canlibCLSNET.canlib.canWrite(CanHandle, &H286, C1, 8, canlibCLSNET.canlib.canMSG_STD)
        CanErr = canlibCLSNET.canlib.canWrite(CanHandle, &H386, C2, 8, canlibCLSNET.canlib.canMSG_STD)
        CanErr = canlibCLSNET.canlib.canWrite(CanHandle, &H486, C3, 8, canlibCLSNET.canlib.canMSG_STD)
        Return If(CanErr = canlibCLSNET.canlib.canStatus.canOK, True, False)
    End Function

    'Set serial number only
    Public Function SetUnitSerial(ByVal Serial As UInt16) As Boolean
        ' The frame is sent even when Serial is 0, but the function then returns False. Bytes 2-7
        ' of 0x286 go out as zero.
        IncorrectValue = Serial = 0
        Dim CanErr As canlibCLSNET.canlib.canStatus
        Dim C(7) As Byte
        Dim B() As Byte = BitConverter.GetBytes(Serial)
        C(0) = B(0) : C(1) = B(1)
        CanErr = canlibCLSNET.canlib.canWrite(CanHandle, &H286, C, 8, canlibCLSNET.canlib.canMSG_STD)
        Return If(CanErr = canlibCLSNET.canlib.canStatus.canOK AndAlso Not IncorrectValue, True, False)
    End Function

    'Set gear of rotating blades only
    Public Function SetGear(ByVal Gear As UInt16) As Boolean
        ' Only bytes 2-3 are filled, so the serial and time bytes of this 0x286 frame are zero.
        IncorrectValue = Gear = 0
        Dim CanErr As canlibCLSNET.canlib.canStatus
        Dim C(7) As Byte
        Dim B() As Byte = BitConverter.GetBytes(Gear)
        C(2) = B(0) : C(3) = B(1)
        CanErr = canlibCLSNET.canlib.canWrite(CanHandle, &H286, C, 8, canlibCLSNET.canlib.canMSG_STD)
        Return If(CanErr = canlibCLSNET.canlib.canStatus.canOK AndAlso Not IncorrectValue, True, False)
    End Function

    'Synchronize time in PLC with current time in PC
    Public Function SetTime() As Boolean
        ' Sends local-time seconds since 1970-01-01, rounded to whole seconds, in bytes 4-7 of
        ' 0x286. ReceiveSample converts sample times back from the same epoch. Receive calls this
        ' method whenever alarm bit 16 is set.
        Dim CanErr As canlibCLSNET.canlib.canStatus
        Dim C(7) As Byte
        Dim Dt As DateTime = CDate("01-01-1970")
        Dim S As UInt32 = (DateTime.Now - Dt).TotalSeconds
        Dim B() As Byte = BitConverter.GetBytes(S)
        C(4) = B(0) : C(5) = B(1) : C(6) = B(2) : C(7) = B(3)
        CanErr = canlibCLSNET.canlib.canWrite(CanHandle, &H286, C, 8, canlibCLSNET.canlib.canMSG_STD)
        Return If(CanErr = canlibCLSNET.canlib.canStatus.canOK, True, False)
    End Function

    'Number of pulses from vane transducer per rotation.
    Public Function SetPulsesPerRotation(ByVal PulsesPerRotation As UInt16) As Boolean
        IncorrectValue = PulsesPerRotation = 0
        Dim CanErr As canlibCLSNET.canlib.canStatus
        Dim C(7) As Byte
        Dim B() As Byte = BitConverter.GetBytes(PulsesPerRotation)
        C(0) = B(0) : C(1) = B(1)
        CanErr = canlibCLSNET.canlib.canWrite(CanHandle, &H386, C, 8, canlibCLSNET.canlib.canMSG_STD)
        Return If(CanErr = canlibCLSNET.canlib.canStatus.canOK AndAlso Not IncorrectValue, True, False)
    End Function

#End Region
#Region "File logging"
    Public Function SetLog(ByVal Path As String) As Boolean
        ' Adds the trailing backslash that NextLogFile relies on when it joins the path and file
        ' name. An empty path fails the directory test and sets IncorrectValue.
        If Path.Length > 0 AndAlso Right(Path, 1) <> "\" Then Path &= "\"
        IncorrectValue = Not IO.Directory.Exists(Path)
        If Not IncorrectValue Then
            LogFilePath = Path
            NextLogFile()
            WriteRegistry()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Chooses GV_yyMMdd_n.DAT in LogFilePath by finding the first free n, then stepping back to
    ''' the previous file if it is still under LogFileLimit. For example, if _0 and _1 exist and _1
    ''' holds 200 KB, logging continues in _1; if _1 already holds 1 MiB, _2 is used. An empty
    ''' LogFilePath leaves LogFile unchanged.
    ''' </summary>
    Private Sub NextLogFile()
        Try
            If LogFilePath = "" Then Exit Sub
            Dim i As Int32 = -1
            Dim base As String = LogFilePath & "GV_" & Today.ToString("yyMMdd") & "_"
            Do
                i += 1
                LogFile = base & i & ".DAT"
            Loop Until Not IO.File.Exists(LogFile)
            If i > 0 Then
                Dim F As New IO.FileInfo(base & i - 1 & ".DAT")
                If F.Length < LogFileLimit Then
                    i -= 1
                    LogFile = base & i & ".DAT"
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region
#Region "Connection handling"
    Public Function Connect(Optional ByVal VaneUnit As UInt16 = 0) As Boolean
        '0=Connect to first unit found, otherwise look for specified serial number.
        Try
            ' A second Connect while one is running returns False at once instead of queueing on
            ' ConnectLock.
            SyncLock ConnectingLock
                If Connecting Then Return False
                Connecting = True
            End SyncLock
            IncorrectValue = False
            SyncLock ConnectLock

                ReadRegistry()
                ' When the requested unit is not the one last seen, whose serial ReadRegistry put in
                ' ReConnectTo, stored samples, speed and sampling rate are reset so settings carry
                ' over only to the same unit.
                If ReConnectTo <> VaneUnit OrElse ReConnectTo = 0 Then
                    ClearAllSamples()
                    CI_AngleV = 0
                    CI_SamplingRate = 0
                    WriteRegistry()
                End If
                ' Cleared so that the CleanUp started by ConnectUnit does not start ReConnect for
                ' a previous unit. Receive or Send set it to the live serial again when the link
                ' drops.
                ReConnectTo = 0
                Dim C As Boolean = ConnectUnit(VaneUnit)
                Connecting = False
                Return C
            End SyncLock
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Event Reconnected()

    ''' <summary>
    ''' Started by CleanUp. Retries ConnectUnit with the recorded serial every 500 ms under
    ''' ConnectLock. It exits without raising the event if another call connects first or
    ''' ReConnectTo drops to 0 or below, as Disconnect's -1 does. Each retry starts a CleanUp, but
    ''' that CleanUp sees this thread alive and does not start another.
    ''' </summary>
    Private Sub ReConnect()
        Do
            SyncLock ConnectLock
                If Connected Then Exit Sub
                If ReConnectTo <= 0 Then Exit Sub
                ConnectUnit(ReConnectTo)
            End SyncLock

            Thread.Sleep(500)
        Loop Until Connected
        RaiseEvent Reconnected()
    End Sub

    ''' <summary>
    ''' First waits for any earlier CleanUp to finish, so it cannot close the handle opened here.
    ''' Then walks channels from 0 until canGetChannelData returns a nonzero status. Each channel
    ''' that goes bus-on at 250 kbit/s is probed, and the first one with a matching reply is kept
    ''' open.
    ''' </summary>
    Private Function ConnectUnit(ByVal VaneUnit As UInt16) As Boolean
        Try
            Dim vStatus As canlibCLSNET.canlib.canStatus
            Dim vChannelName As Object = 0
            Dim B() As Byte = {0, 0, 0, 0, 0, 0, 0, 0}
            Connected = False
            Do
                Thread.Sleep(8)
            Loop While CleanUpThread.IsAlive
            Try
                CleanUpThread.Join()
            Catch ex As Exception
            End Try
            vStatus = canlibCLSNET.canlib.canInitializeLibrary()
            Channel = -1
            Do
                Channel += 1
                Dim K As Integer = canlibCLSNET.canlib.canGetChannelData(Channel, canlibCLSNET.canlib.canCHANNELDATA_CHANNEL_NAME, vChannelName)
                If K Then Exit Do
                Try
                    CanHandle = canlibCLSNET.canlib.canOpenChannel(Channel, 0)
                    vStatus = canlibCLSNET.canlib.canSetBusParams(CanHandle, canlibCLSNET.canlib.canBITRATE_250K, 0, 0, 0, 0, 0)
                    TestConnection = canlibCLSNET.canlib.canBusOn(CanHandle) = canlibCLSNET.canlib.canStatus.canOK
                Catch ex As Exception
                    TestConnection = False
                    MsgBox(ex.Message)
                End Try
                If TestConnection Then
                    ' Zeroed so that only a 0x1A5 reply received during this probe counts.
                    C_Serial = 0
                    C_InitCounter = 0
                    ReceiveThread = New Threading.Thread(AddressOf Receive) With {.Priority = ThreadPriority.Highest}
                    ReceiveThread.Start()

                    Try
                        ReDim B(7)
                        ' An all-zero 0x286 frame is sent every 50 ms, up to about 550 ms (11 × 50 ms),
                        ' until a serial number arrives, so a reply that comes before the receive
                        ' thread listens is asked for again.
                        For i As Int32 = 0 To 10
                            canlibCLSNET.canlib.canWrite(CanHandle, &H286, B, 8, canlibCLSNET.canlib.canMSG_STD)
                            Thread.Sleep(50)
                            If C_Serial > 0 Then Exit For
                        Next
                        TestConnection = False
                        ' With TestConnection now False, the receive thread ends on its own. It
                        ' has ended before Connected is set, so that it never runs beside the live
                        ' receive thread, and before the channel is closed.
                        Do
                            Thread.Sleep(5)
                        Loop While ReceiveThread.IsAlive
                        Try
                            ReceiveThread.Join()
                        Catch ex As Exception
                        End Try
                        ' A requested serial must match exactly. With 0 requested, any unit whose
                        ' 0x1A5 carried a nonzero init counter is accepted. For example, request 0
                        ' with a reply of serial 1234 and counter 3 is accepted.
                        If (C_Serial > 0 AndAlso C_Serial = VaneUnit) OrElse (VaneUnit = 0 AndAlso C_InitCounter > 0) Then
                            Connected = True
                            Exit Do
                        Else
                            canlibCLSNET.canlib.canBusOff(CanHandle)
                            canlibCLSNET.canlib.canClose(CanHandle)
                        End If
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            Loop
            ' Connected is still False here when every channel was tried without a match.
            If Connected Then
                NextLogFile()
                ' The test receive thread has ended. Fresh receive and send threads are started for
                ' the live connection.
                ReceiveThread = New Threading.Thread(AddressOf Receive)
                SendThread = New Threading.Thread(AddressOf Send)
                ReceiveThread.Start()
                SendThread.Start()
            End If

            ' Started in both cases. With live threads it waits for them to end; without them it
            ' runs at once, resetting unit values and unloading canlib.
            CleanUpThread = New Threading.Thread(AddressOf CleanUp)
            CleanUpThread.Start()
            Return Connected
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Disconnect()
        StopAll()
        ' A stop that Send186h deferred goes out from the Send thread before the connection ends.
        Do While Send186Again AndAlso Connected
            Thread.Sleep(10)
        Loop

        ' With Connected False, Send exits on its next pass, and Receive exits after its current
        ' 500 ms wait. CleanUp then closes the channel. ReConnectTo = -1 keeps CleanUp from
        ' starting ReConnect.
        Connected = False
        ReConnectTo = -1
    End Sub

    ''' <summary>
    ''' Polls every 10 ms until both threads have ended. Then zeroes the unit's values so the
    ''' properties show nothing stale, closes the main handle and unloads canlib. ReConnect is
    ''' started only when a serial is recorded and no ReConnect is already running.
    ''' </summary>
    Private Sub CleanUp()
        Try
            Do
                Thread.Sleep(10)
            Loop While ReceiveThread.IsAlive OrElse SendThread.IsAlive

            Try
                ReceiveThread.Join()
            Catch ex As Exception
            End Try
            Try
                SendThread.Join()
            Catch ex As Exception
            End Try
            Connected = False
            C_Serial = 0
            C_InitCounter = 0
            C_Version = 0
            C_CompileDT = 0
            C_BufferSize = 0
            C_CurrentRawForce = 0
            C_CurrentAngle = 0
            C_CurrentAngleV = 0
            Try
                canlibCLSNET.canlib.canBusOff(CanHandle)
                canlibCLSNET.canlib.canClose(CanHandle)
                canlibCLSNET.canlib.canUnloadLibrary()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            If ReConnectTo > 0 AndAlso Not ReConnectThread.IsAlive Then
                Try
                    ReConnectThread.Join()
                Catch ex As Exception
                End Try
                ReConnectThread = New Threading.Thread(AddressOf ReConnect)
                ReConnectThread.Start()
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Communications Thread functions"
    ''' <summary>
    ''' Opens its own handle on Channel and waits up to 500 ms for canlib's event, then reads queued
    ''' frames until canRead stops returning OK. The outer loop ends when the last status is
    ''' anything but no-message, when neither Connected nor TestConnection holds, or after 1000 ms
    ''' without a 0x185 frame.
    ''' </summary>
    Private Sub Receive()
        Dim CanErr As canlibCLSNET.canlib.canStatus
        On Error Resume Next
        Dim vHandle As Int32 = 0
        Thread.CurrentThread.Priority = ThreadPriority.Highest
        vHandle = canlibCLSNET.canlib.canOpenChannel(Channel, 0)
        canlibCLSNET.canlib.canBusOn(vHandle)
        Dim WaitEvent As New CanlibWaitEvent(vHandle)
        Dim WaitHandles() As Threading.WaitHandle = {WaitEvent}
        Dim T As New Stopwatch
        T.Start()
        Do

            ' WaitAny returns 0 when the canlib event was signalled, and WaitHandle.WaitTimeout on
            ' timeout.
            If WaitHandle.WaitAny(WaitHandles, 500, False) = 0 Then
                Dim vId As Int32 = 0
                Dim vMsg(7) As Byte
                Dim vDlc As Int32 = 0
                Dim vFlags As Int32 = 0
                Dim vTime As Int64 = 0
                Do
                    If Not Connected AndAlso Not TestConnection Then Exit Do
                    CanErr = canlibCLSNET.canlib.canStatus.canERR_NOMSG
                    CanErr = canlibCLSNET.canlib.canRead(vHandle, vId, vMsg, vDlc, vFlags, vTime)
                    ' Frames with flag bit 32 set are ignored. Only the unit's 0x185, sent every
                    ' 100 ms, restarts the 1000 ms silence timer, since the frames that this
                    ' program's other handles write on the channel arrive here too.
                    If CanErr = canlibCLSNET.canlib.canStatus.canOK AndAlso ((vFlags And 32) = 0) Then
                        Select Case vId
                            Case &H185
                                T.Restart()
                                C_SystemState = BitConverter.ToUInt16(vMsg, 0)
                                C_AlarmBits = BitConverter.ToUInt16(vMsg, 2)
                                C_NewestSample = BitConverter.ToUInt16(vMsg, 4)
                                ' Alarm bit 8 latches PlcBufferOverflow until ClearAllSamples
                                ' clears it.
                                If Connected AndAlso (C_AlarmBits And 8) <> 0 Then
                                    PlcBufferOverflow = True
                                End If
                                If Connected AndAlso (C_AlarmBits And 16) <> 0 Then SetTime()
                                ' Each status report drives the fetch loop, so samples are
                                ' requested at the pace of the 0x185 frames and after each stored
                                ' sample.
                                If Connected Then GetNextSample()
                            Case &H285
                                C_CurrentRawForce = BitConverter.ToUInt16(vMsg, 0)
                                C_CurrentAngle = BitConverter.ToInt16(vMsg, 2)
                                C_CurrentAngleV = BitConverter.ToInt16(vMsg, 4)
                            ' Both halves call ReceiveSample, so whichever half arrives second
                            ' completes the pair. The LastSampleNr check keeps a repeated pair
                            ' from being stored twice.
                            Case &H385
                                C_SampleNr = BitConverter.ToUInt16(vMsg, 0)
                                C_SampleTime = BitConverter.ToUInt32(vMsg, 2)
                                C_SampleMs = BitConverter.ToUInt16(vMsg, 6)
                                SyncLock ReceiveLock
                                    If Connected Then
                                        ReceiveSample()
                                    End If
                                End SyncLock
                            Case &H485
                                C_SampleNr2 = BitConverter.ToInt16(vMsg, 0)
                                C_SampleAngle = BitConverter.ToInt16(vMsg, 2)
                                C_SampleRawForce = BitConverter.ToUInt16(vMsg, 4)
                                C_SampleReserved = BitConverter.ToInt16(vMsg, 6)
                                SyncLock ReceiveLock
                                    If Connected Then
                                        ReceiveSample()
                                    End If
                                End SyncLock
                            Case &H1A5
                                C_Version = BitConverter.ToUInt16(vMsg, 0)
                                C_Serial = BitConverter.ToUInt16(vMsg, 2)
                                C_BufferSize = BitConverter.ToUInt16(vMsg, 4)
                                C_InitCounter = vMsg(7)
                                ' Nonzero versions below 10005 get fixed calibration values in
                                ' place of the defaults. A later 0x3A5 frame overrides them.
                                If C_Version > 0 AndAlso C_Version < 10005 Then
                                    CF_Cal1Raw = 5958
                                    CF_Cal1Nm = 0
                                    RawNm = 595.7727273
                                    CalibrationZero = 5958
                                End If
                            Case &H2A5
                                C_CompileDT = BitConverter.ToUInt32(vMsg, 0)
                            Case &H3A5
                                CF_Cal1Raw = BitConverter.ToUInt16(vMsg, 0)
                                CF_Cal2Raw = BitConverter.ToUInt16(vMsg, 2)
                                CF_Cal1Nm = BitConverter.ToInt16(vMsg, 4)
                                CF_Cal2Nm = BitConverter.ToInt16(vMsg, 6)
                                ' Using SetParameters' defaults (6000, 65535, 0, 10000): RawNm =
                                ' 59535 / 10000 = 5.9535 and CalibrationZero = 6000. Equal Nm
                                ' points make the Double division return infinity or NaN.
                                RawNm = (CF_Cal2Raw - CF_Cal1Raw) / (CF_Cal2Nm - CF_Cal1Nm)
                                CalibrationZero = CF_Cal1Raw - CF_Cal1Nm * RawNm
                        End Select
                    End If
                Loop Until CanErr <> canlibCLSNET.canlib.canStatus.canOK
            End If
            Thread.Sleep(10)
        Loop Until CanErr <> canlibCLSNET.canlib.canStatus.canERR_NOMSG OrElse Not (Connected OrElse TestConnection) OrElse T.ElapsedMilliseconds >= 1000
        ' A live link lost here records its serial, so the CleanUp waiting on this thread starts
        ' ReConnect.
        If Connected Then
            Connected = False
            ReConnectTo = C_Serial
        End If
        canlibCLSNET.canlib.canBusOff(vHandle)
        canlibCLSNET.canlib.canClose(vHandle)
    End Sub

    ''' <summary>
    ''' Called under ReceiveLock after either half arrives. It stores a sample only when both halves
    ''' carry the requested number, that number differs from the last stored one, and number, time
    ''' and buffer size are all nonzero. The sample goes at NrSamples + 1, is appended to the log,
    ''' and the next number is requested.
    ''' </summary>
    Private Sub ReceiveSample()
        On Error Resume Next
        If C_SampleNr <> C_SampleNr2 OrElse
            C_SampleNr <> CI_LoadSampleNr OrElse
            C_SampleNr = LastSampleNr OrElse
            C_SampleNr = 0 OrElse
            C_SampleTime = 0 OrElse
             C_BufferSize = 0 Then Exit Sub

        Dim i As Int32
        If NrSamples < SamplesLimit Then i = NrSamples + 1
        If i > UBound(Samples) Then
            ReDim Preserve Samples(UBound(Samples) + 100000)
        End If
        Samples(i).Used = True
        Samples(i).Angle = C_SampleAngle
        Samples(i).RawForce = C_SampleRawForce
        Dim Time As DateTime = CDate("01-01-1970")
        Time = Time.AddSeconds(C_SampleTime)
        Time = Time.AddMilliseconds(C_SampleMs)
        Samples(i).Time = Time
        NrSamples = i
        Dim F As New IO.FileInfo(LogFile)
        If F.Length + 50 > LogFileLimit Then NextLogFile()
        Using LS As New IO.StreamWriter(LogFile, True)
            ' Writes serial in five digits, a tab, the local time to the millisecond, a tab, raw
            ' force in five digits, a tab, then angle / 10 with one decimal and a degree sign. For
            ' example, serial 42, raw 6123 and angle 1234 give 00042, the time, 06123 and 123.4°.
            LS.WriteLine("{1:00000}{0}{2}{0}{3:00000}{0}{4:0.0}°", vbTab, C_Serial, Samples(i).Time.ToString("dd-MM-yyyy HH:mm:ss.fff"), Samples(i).RawForce, Samples(i).Angle / 10.0)
        End Using
        SyncLock Send186hLock
            LastSampleNr = C_SampleNr
            GetNextSample()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Requests LastSampleNr + 1, wrapping from C_BufferSize back to 1; with size 1000, 1000 is
    ''' followed by 1. Nothing is sent while the newest number is 0 or already requested. When the
    ''' next number is the newest, the skip tracker resets, so the newest number is never skipped.
    ''' </summary>
    Private Sub GetNextSample()
        If (C_NewestSample <> CI_LoadSampleNr) AndAlso (C_NewestSample <> 0) Then
            SyncLock Send186hLock
                CI_LoadSampleNr = LastSampleNr + 1
                If CI_LoadSampleNr > C_BufferSize Then CI_LoadSampleNr = 1
                If C_NewestSample <> CI_LoadSampleNr Then
                    ' A number requested for over 1000 ms without an answer is skipped. For
                    ' example, with last 41 and 42 unanswered, LastSampleNr becomes 42 and 43 is
                    ' requested.
                    If CI_LoadSampleNr = LoadSampleNrM AndAlso (DateTime.Now > LoadSampleTimer.AddMilliseconds(1000)) Then
                        LastSampleNr += 1
                        If LastSampleNr > C_BufferSize Then LastSampleNr = 1
                        CI_LoadSampleNr = LastSampleNr + 1
                        If CI_LoadSampleNr > C_BufferSize Then CI_LoadSampleNr = 1
                    End If
                    ' The timer starts when a number is first requested, not at each repeat.
                    If CI_LoadSampleNr <> LoadSampleNrM Then LoadSampleTimer = DateTime.Now
                    LoadSampleNrM = CI_LoadSampleNr
                Else
                    LoadSampleNrM = 0
                End If

                Send186h()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Opens the transmit handle that Send186h uses. Every 50 ms it resends 0x186 once 500 ms have
    ''' passed, or a deferred frame once 50 ms have passed. It exits quietly when Connected is
    ''' cleared. A failed write drops the link and records the serial for ReConnect.
    ''' </summary>
    Private Sub Send()
        On Error Resume Next
        Dim WriteOK As Boolean = True
        CanTxHandle = canlibCLSNET.canlib.canOpenChannel(Channel, 0)
        canlibCLSNET.canlib.canBusOn(CanTxHandle)
        Do
            If Not Connected Then Exit Sub
            If DateTime.Now >= LastSend186h.AddMilliseconds(500) OrElse
                (Send186Again AndAlso DateTime.Now >= LastSend186h.AddMilliseconds(50)) Then
                WriteOK = Send186h()
            End If
            Thread.Sleep(50)
        Loop While WriteOK

        Connected = False
        ReConnectTo = C_Serial
    End Sub

    ''' <summary>
    ''' Returns Connected without sending while disconnected, or while CI_LoadSampleNr is above
    ''' C_BufferSize and is not the 65535 marker. The same request number within 20 ms of the last
    ''' frame is deferred through Send186Again and reported as True.
    ''' </summary>
    Private Function Send186h() As Boolean
        SyncLock Send186hLock
            Dim CanErr As canlibCLSNET.canlib.canStatus
            Try
                If CI_LoadSampleNr > C_BufferSize AndAlso CI_LoadSampleNr <> UInt16.MaxValue OrElse Not Connected Then
                    Return Connected
                End If
                If DateTime.Now < LastSend186h.AddMilliseconds(20) AndAlso CI_LoadSampleNr = Send186LoadSampleNr Then
                    Send186Again = True
                    Return True
                Else
                    Send186Again = False
                End If

                Dim C(7) As Byte
                Dim B() As Byte = New Byte(2) {}
                B = BitConverter.GetBytes(CI_AngleV) : C(0) = B(0) : C(1) = B(1)
                B = BitConverter.GetBytes(CI_SamplingRate) : C(2) = B(0) : C(3) = B(1)
                B = BitConverter.GetBytes(CI_LoadSampleNr) : C(4) = B(0) : C(5) = B(1)
                B = BitConverter.GetBytes(CI_Commands) : C(6) = B(0) : C(7) = B(1)
                ' Recorded before the write, so the 20 ms rule and Send's timing also count a
                ' write that fails.
                Send186LoadSampleNr = CI_LoadSampleNr
                LastSend186h = DateTime.Now
                CanErr = canlibCLSNET.canlib.canWrite(CanTxHandle, &H186, C, 8, canlibCLSNET.canlib.canMSG_STD)

                Return If(CanErr = canlibCLSNET.canlib.canStatus.canOK, True, False)
            Catch ex As Exception
                Return False
            End Try
        End SyncLock
    End Function
#End Region

#Region "Force calibration"
    ''' <summary>
    ''' Computes Cal1Nm + (raw - Cal1Raw - offset) / RawNm, then divides by 100. A positive
    ''' MeasuredZero shifts the curve by its difference from CalibrationZero. With Cal1Raw 6000, Nm
    ''' 0 and RawNm 5.9535, raw 65535 gives 10000 / 100 = 100. With MeasuredZero 6100 and
    ''' CalibrationZero 6000, raw 6100 gives 0.
    ''' </summary>
    Public Function Calibrated(ByVal RawForce As Double, Optional ByVal MeasuredZero As Double = 0) As Double
        Dim Offset As Double = 0
        If MeasuredZero > 0 Then Offset = MeasuredZero - CalibrationZero
        Dim C As Double = CF_Cal1Nm + (RawForce - CF_Cal1Raw - Offset) / RawNm
        C /= 100
        Return C
    End Function
#End Region

#Region "Reading and writing Windows registry keys"
    ''' <summary>
    ''' Saves serial, speed, rate and log path under the current user's software key, creating the
    ''' key if it is absent; ReadRegistry reads the same names. If this runs before a unit is known,
    ''' the saved serial is 0, and the next Connect then resets the saved settings.
    ''' </summary>
    Private Sub WriteRegistry()
        Dim RK As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\Garveno Equipment\\PeldaDor", True)
        If RK Is Nothing Then
            RK = Registry.CurrentUser.CreateSubKey("SOFTWARE\\Garveno Equipment\\PeldaDor")
        End If
        If Not RK Is Nothing Then
            RK.SetValue("Serial", C_Serial)
            RK.SetValue("AngleV", CI_AngleV)
            RK.SetValue("SamplingRate", CI_SamplingRate)
            If Not LogFilePath Is Nothing Then
                RK.SetValue("LogFilePath", LogFilePath)
            Else
                RK.SetValue("LogFilePath", "")
            End If
            RK.Close()
        End If
    End Sub

    ''' <summary>
    ''' The saved serial goes into ReConnectTo for Connect's comparison. A saved log path that no
    ''' longer exists is dropped, so NextLogFile does nothing until SetLog sets a new path. On Error
    ''' Resume Next skips values that fail to convert.
    ''' </summary>
    Private Sub ReadRegistry()
        On Error Resume Next
        Dim RK As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\Garveno Equipment\\PeldaDor", False)
        If Not RK Is Nothing Then
            ReConnectTo = RK.GetValue("Serial", 0)
            CI_AngleV = RK.GetValue("AngleV", 0)
            CI_SamplingRate = RK.GetValue("SamplingRate", 0)
            LogFilePath = RK.GetValue("LogFilePath", "")
            RK.Close()
            If LogFilePath.Length > 0 AndAlso Right(LogFilePath, 1) <> "\" Then
                LogFilePath &= "\"
            End If
            If Not IO.Directory.Exists(LogFilePath) Then LogFilePath = ""
        End If
    End Sub
#End Region

End Class

Imports canlibCLSNET
Imports Microsoft.Win32

''' <summary>PeldaDor's jobs, through Vane against the stand-in unit.</summary>
Public Class VaneTests
    Inherits KeepsRegistry

    ''' <summary>
    ''' Serial of the unit on the bus. Tests connect by it and restore it after changing parameters.
    ''' </summary>
    Private Const Serial As UInt16 = 2317

    <Fact>
    Public Sub ConnectsToTheFirstUnitOrToAGivenSerial()
        ' Connected powers the unit and waits up to 5 s; Connect with no argument takes the first
        ' unit found.
        Connected()
        Assert.Equal(Serial, Vane.VaneUnit)
        ' A serial not on the bus fails and also drops the existing connection, leaving VaneUnit
        ' 0.
        Assert.False(Vane.Connect(Serial + 1))
        Assert.False(Vane.VaneUnitConnected)
        Assert.Equal(0US, Vane.VaneUnit)
        Assert.True(Vane.Connect(Serial))
        Assert.Equal(Serial, Vane.VaneUnit)
        ' The sampling rate carries over to the unit last seen, after a disconnect too.
        Assert.True(Vane.SetSamplingRate(50))
        Vane.Disconnect()
        ' PlcVersion falls to 0 once disconnected. Waiting for it makes the next Connect start
        ' from a fully disconnected state.
        Assert.True(WaitFor(Function() Vane.PlcVersion = 0))
        Assert.True(Vane.Connect(Serial))
        ' 50 comes back although it was not set again after reconnecting.
        Assert.Equal(50, Vane.SamplingRate)
        Vane.Disconnect()
        Assert.False(Vane.VaneUnitConnected)
        ' Errors bit 2 is set after a Disconnect.
        Assert.Equal(2, Vane.Errors And 2)
    End Sub

    <Fact>
    Public Sub ReconnectsByItselfWhenTheUnitIsBack()
        Connected()
        Dim Raised As Boolean = False
        ' The delegate is kept so Finally removes the same one. Otherwise it would stay on the
        ' shared Vane for later tests.
        Dim Handler As PeldaDor.Vane.ReconnectedEventHandler = Sub() Raised = True
        AddHandler Vane.Reconnected, Handler
        Try
            VaneUnit.Powered = False
            Assert.True(WaitFor(Function() Not Vane.VaneUnitConnected, 5))
            ' A second with the unit off must pass without Reconnected.
            Thread.Sleep(1000)
            Assert.False(Raised)
            VaneUnit.Powered = True
            ' Once the unit is powered again, Vane reconnects without a Connect call, within 10 s,
            ' to the same serial.
            Assert.True(WaitFor(Function() Raised, 10))
            Assert.True(Vane.VaneUnitConnected)
            Assert.Equal(Serial, Vane.VaneUnit)
        Finally
            RemoveHandler Vane.Reconnected, Handler
            ' Later tests share the one unit, so it is powered again even if an assertion failed.
            VaneUnit.Powered = True
        End Try
    End Sub

    <Fact>
    Public Sub MotorTurnsStopsAndResets()
        Connected()
        Assert.True(Vane.SetAngularVelocity(1200))
        Assert.True(WaitFor(Function() Vane.CurrentAngle > 50 AndAlso Vane.CurrentAngleV = 1200))
        Assert.True(Vane.StopMotor())
        Assert.True(WaitFor(Function() Vane.CurrentAngleV = 0))
        ' The angle is reset only after the motor has stopped.
        Assert.True(Vane.ResetAngle())
        Assert.True(WaitFor(Function() Vane.CurrentAngle = 0))
        Assert.True(Vane.SetAngularVelocity(-1200))
        Assert.True(WaitFor(Function() Vane.CurrentAngle < -50))
        Assert.True(Vane.StopAll())
        ' Disconnect stops the motor even right after another frame, as the unit's 0x285 shows.
        Assert.True(Vane.SetAngularVelocity(1200))
        Assert.True(WaitFor(Function() Vane.CurrentAngleV = 1200))
        ' A second velocity frame sent just before Disconnect; the stop must still follow it.
        Vane.SetAngularVelocity(1200)
        Vane.Disconnect()
        ' The test's own handle on channel 0 sees the frames Vane sends.
        Dim H As Integer = canlib.canOpenChannel(0, 0)
        canlib.canBusOn(H)
        Dim Id, Dlc, Flags As Integer, Msg(7) As Byte, Time As Long
        Assert.True(WaitFor(Function()
                                ' Each poll drains every queued frame while canRead returns canOK.
                                ' It succeeds on a 0x285 frame whose Int16 at bytes 4–5 is 0,
                                ' within 2 s.
                                Do While canlib.canRead(H, Id, Msg, Dlc, Flags, Time) = canlib.canStatus.canOK
                                    If Id = &H285 AndAlso BitConverter.ToInt16(Msg, 4) = 0 Then Return True
                                Loop
                                Return False
                            End Function, 2))
        ' The handle is closed so it does not stay on the bus for later tests.
        canlib.canClose(H)
    End Sub

    <Fact>
    Public Sub SamplingRateBelowTheLimitIsRefusedAndStopsSampling()
        Connected()
        Assert.True(Vane.SetSamplingRate(20))
        Assert.Equal(20, Vane.SamplingRate)
        Assert.Equal(0, Vane.Errors And 1)
        ' 19 is below the limit of 20: it is refused, sets Errors bit 1, and stops sampling, so
        ' the rate reads 0.
        Assert.False(Vane.SetSamplingRate(19))
        Assert.Equal(1, Vane.Errors And 1)
        Assert.Equal(0, Vane.SamplingRate)
        ' StartWith's second argument is the sampling rate, and 5 is refused the same way.
        Assert.False(Vane.StartWith(600, 5))
        Assert.Equal(0, Vane.SamplingRate)
        ' 0 is accepted and clears bit 1.
        Assert.True(Vane.SetSamplingRate(0))
        Assert.Equal(0, Vane.Errors And 1)
    End Sub

    <Fact>
    Public Sub SamplesArriveInOrderWithTheUnitsClock()
        Connected()
        ' Cleared first, so indices 1..20 hold only this run's samples.
        Vane.ClearAllSamples()
        Assert.True(Vane.StartWith(1200, 50))
        Assert.True(WaitFor(Function() Vane.SampleCount >= 20))
        Vane.StopAll()
        Dim Previous As PeldaDor.Vane.TorqueSample = Vane(1)
        Assert.True(Previous.Used)
        ' The unit's clock was set by Vane when it raised alarm bit 16.
        Assert.InRange(Previous.Time, DateTime.Now.AddSeconds(-30), DateTime.Now)
        ' With a positive velocity, each sample is later in time, no lower in angle, and has a raw
        ' force of at least 5400.
        For n As Integer = 2 To 20
            Dim S As PeldaDor.Vane.TorqueSample = Vane(n)
            Assert.True(S.Time > Previous.Time AndAlso S.Angle >= Previous.Angle AndAlso S.RawForce >= 5400)
            Previous = S
        Next
        ' Just after stopping, the delay lies within -1..5 s and the buffer is at most a tenth
        ' used.
        Assert.InRange(Vane.BufferDelay.TotalSeconds, -1, 5)
        Assert.InRange(Vane.BufferInUse, 0, 0.1)
        Vane.ClearAllSamples()
        Assert.Equal(0, Vane.SampleCount)
        Assert.Equal(TimeSpan.Zero, Vane.BufferDelay)
    End Sub

    <Fact>
    Public Sub AnIndexOutsideTheSamplesGivesAnEmptySample()
        Connected()
        Vane.ClearAllSamples()
        ' On empty samples, 0, 1 and -1 all give an unused sample with Time MinValue and set
        ' Errors bit 1.
        For Each n As Integer In {0, 1, -1}
            Dim S As PeldaDor.Vane.TorqueSample = Vane(n)
            Assert.False(S.Used)
            Assert.Equal(DateTime.MinValue, S.Time)
            Assert.Equal(1, Vane.Errors And 1)
        Next
    End Sub

    <Fact>
    Public Sub ALappedUnitBufferIsReported()
        Connected()
        Vane.ClearAllSamples()
        Assert.False(Vane.PlcBufferOverflow)
        ' A 0x185 frame with alarm bit 8, as the unit sends when its newest sample laps the requested one.
        Dim H As Integer = canlib.canOpenChannel(0, 0)
        canlib.canBusOn(H)
        ' Written from the test's own handle, this frame reaches Vane as if the unit had sent it.
        canlib.canWrite(H, &H185, {5, 0, 8, 0, 0, 0, 0, 0}, 8, canlib.canMSG_STD)
        canlib.canClose(H)
        Assert.True(WaitFor(Function() Vane.PlcBufferOverflow))
        Assert.Equal(128, Vane.Errors And 128)
        ' ClearAllSamples also clears the overflow flag.
        Vane.ClearAllSamples()
        Assert.False(Vane.PlcBufferOverflow)
    End Sub

    <Fact>
    Public Sub LogsEachSampleToTheLogFolder()
        Connected()
        ' A folder that does not exist is refused and sets Errors bit 1.
        Assert.False(Vane.SetLog(IO.Path.Combine(IO.Path.GetTempPath(), "no such folder")))
        Assert.Equal(1, Vane.Errors And 1)
        Dim Folder As String = NewFolder()
        Assert.True(Vane.SetLog(Folder))
        Vane.ClearAllSamples()
        Vane.StartWith(600, 50)
        Assert.True(WaitFor(Function() Vane.SampleCount >= 5))
        Vane.StopAll()
        Dim Log As String = IO.Path.Combine(Folder, "GV_" & Today.ToString("yyMMdd") & "_0.DAT")
        Assert.True(WaitFor(Function() IO.File.Exists(Log) AndAlso IO.File.ReadAllLines(Log).Length >= 5))
        Dim Lines() As String = IO.File.ReadAllLines(Log)
        ' Each line holds the five-digit zero-padded serial (2317 gives 02317), a day-first
        ' timestamp with milliseconds, a five-digit raw force, and the angle with one decimal and
        ' a degree sign, all tab-separated. Either decimal separator is accepted, since the
        ' culture is not fixed here.
        Assert.All(Lines, Sub(L) Assert.Matches("^02317\t\d\d-\d\d-\d{4} \d\d:\d\d:\d\d\.\d{3}\t\d{5}\t-?\d+[.,]\d°$", L))
        ' The first line is sample 1, with the same timestamp.
        Assert.StartsWith("02317" & vbTab & Vane(1).Time.ToString("dd-MM-yyyy HH:mm:ss.fff"), Lines(0))
        ' SetLog and StartWith store their settings under this key, the folder with a trailing
        ' backslash. KeepsRegistry puts the keys back after the test.
        Using RK As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Garveno Equipment\PeldaDor")
            Assert.Equal(Folder & "\", RK.GetValue("LogFilePath"))
            Assert.Equal("2317", RK.GetValue("Serial").ToString())
            Assert.Equal("600", RK.GetValue("AngleV").ToString())
            Assert.Equal("50", RK.GetValue("SamplingRate").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ParametersReachTheUnit()
        Connected()
        ' A zero serial, gear or pulse count is refused.
        Assert.False(Vane.SetParameters(0, 1, 3600))
        Assert.False(Vane.SetParameters(Serial, 0, 3600))
        Assert.False(Vane.SetParameters(Serial, 1, 0))
        Assert.False(Vane.SetGear(0))
        Assert.False(Vane.SetPulsesPerRotation(0))
        Assert.False(Vane.SetUnitSerial(0))
        Assert.True(Vane.SetGear(2))
        Assert.True(Vane.SetPulsesPerRotation(1000))
        Assert.True(Vane.SetTime())
        Try
            ' Calibrated(60000) reaching 50 shows the new calibration points came back from the
            ' unit.
            Assert.True(Vane.SetParameters(Serial + 1, 2, 1000, 6000, 60000, 0, 5000))
            Assert.True(WaitFor(Function() Math.Abs(Vane.Calibrated(60000) - 50) < 0.001))
            ' Vane stays on the old serial until Connect finds the unit under 2318.
            Assert.Equal(Serial, Vane.VaneUnit)
            Assert.True(Vane.Connect())
            Assert.Equal(Serial + 1, Vane.VaneUnit)
        Finally
            ' The unit's gear, pulses, calibration points and serial are put back, then Vane
            ' reconnects, so later tests see the unit as before.
            Vane.SetParameters(Serial + 1, 1, 3600, 5400, 65000, 0, 10000)
            Vane.SetUnitSerial(Serial)
            Vane.Connect()
        End Try
        Assert.Equal(Serial, Vane.VaneUnit)
    End Sub

    <Fact>
    Public Sub CalibratesWithTheUnitsPointsAndAMeasuredZero()
        Connected()
        Assert.Equal(0, Vane.Calibrated(5400), 6)
        Assert.Equal(100, Vane.Calibrated(65000), 6)
        ' Points 5400 and 65000 map to 0..100: (35200-5400)/(65000-5400)*100 = 29800/59600*100 =
        ' 50.
        Assert.Equal(50, Vane.Calibrated(35200), 6)
        ' A measured zero shifts raw values by its distance from 5400: with zero 5500, 35300 reads
        ' as 35200, which gives 50.
        Assert.Equal(0, Vane.Calibrated(5500, 5500), 6)
        Assert.Equal(50, Vane.Calibrated(35300, 5500), 6)
    End Sub

    <Fact>
    Public Sub ReportsTheVersionsOfUnitAndLibrary()
        Connected()
        Assert.Equal(10100US, Vane.PlcVersion)
        Assert.Equal(New DateTime(2026, 1, 15, 8, 0, 0), Vane.PlcCompileDate)
        ' The working directory is set to the test binaries' folder before the library's Version
        ' and CompileDate are read.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Assert.Equal(10000US, Vane.Version)
        ' CompileDate may be no later than a minute from now.
        Assert.InRange(Vane.CompileDate, New DateTime(2020, 1, 1), DateTime.UtcNow.AddMinutes(1))
    End Sub
End Class

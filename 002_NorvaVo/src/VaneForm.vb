Imports PeldaDor

''' <summary>
''' Main window: connects to the vane unit, shows its angle, torque and samples, and runs a test,
''' writing each new sample to the test file named in ProjectSettings.
''' </summary>
Public Class VaneForm
    ''' <summary>
    ''' Shared, because GetZeroForm reads it on a worker thread, where VaneForm's default instance is
    ''' another, hidden form.
    ''' </summary>
    Public Shared Vane As New Vane
    ''' <summary>
    ''' The raw force at rest, stored by GetZeroForm.
    ''' </summary>
    Public ZeroOffset As Double = 0
    ''' <summary>
    ''' The running test's file, or "" when no test runs.
    ''' </summary>
    Private TestFile As String = ""
    Private WrittenSamples As Int32 = 0

    ''' <summary>
    ''' The torque in Nm, with ZeroOffset as the measured zero.
    ''' </summary>
    Public Function Calibrated(RawForce As Double) As Double
        Return Vane.Calibrated(RawForce, ZeroOffset)
    End Function

    Private Sub VaneForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Vane.Connect()
        UpdateTimer.Start()
    End Sub

    Private Sub ConnectButton_Click(sender As Object, e As EventArgs) Handles ConnectButton.Click
        Vane.Connect()
    End Sub

    Private Sub UpdateTimer_Tick(sender As Object, e As EventArgs) Handles UpdateTimer.Tick
        UnitLabel.Text = If(Vane.VaneUnitConnected, "Vane unit " & Vane.VaneUnit, "No vane unit connected")
        ' CurrentAngle is in tenths of a degree.
        AngleLabel.Text = "Angle: " & StringValue(Vane.CurrentAngle / 10.0) & "°"
        TorqueLabel.Text = "Torque: " & StringValue(Calibrated(Vane.CurrentRawForce), 3) & " Nm"
        SamplesLabel.Text = "Samples: " & Vane.SampleCount
        Rotation1.Angle = Vane.CurrentAngle / 10.0
        If TestFile <> "" Then WriteSamples()
    End Sub

    Private Sub NewTestButton_Click(sender As Object, e As EventArgs) Handles NewTestButton.Click
        Using Settings As New ProjectSettings
            If Settings.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            EndTest()
            Vane.SetLog(Settings.LogFolder.Text)
            Vane.ClearAllSamples()
            Vane.ResetAngle()
            ' ProjectSettings ends LogFolder with a backslash.
            TestFile = Settings.LogFolder.Text & Settings.Filename.Text
            Using Header As New IO.StreamWriter(TestFile, False)
                Header.WriteLine("Project" & vbTab & Settings.Project.Text)
                Header.WriteLine("Customer" & vbTab & Settings.Customer.Text)
                Header.WriteLine("Location" & vbTab & Settings.LocationName.Text)
                Header.WriteLine("Operator" & vbTab & Settings.OperatorName.Text)
                Header.WriteLine("Test number" & vbTab & Settings.TestNumber.Text & vbTab & Settings.TestNumber2.Text)
                Header.WriteLine("Depth (m)" & vbTab & Settings.Depth.Text)
                Header.WriteLine("Water level" & vbTab & Settings.WaterLevel.Text)
                Header.WriteLine("Vane type" & vbTab & Settings.VaneType.Text)
                Header.WriteLine("Comment" & vbTab & Settings.Comment.Text)
                Header.WriteLine("Zero offset" & vbTab & StringValue(ZeroOffset))
                Header.WriteLine("Time" & vbTab & "Angle (°)" & vbTab & "Torque (Nm)")
            End Using
            WrittenSamples = 0
            Vane.StartWith(AngularVelocity.Value, SamplingRate.Value)
        End Using
    End Sub

    ''' <summary>
    ''' Appends the samples not yet written: time, angle in degrees and torque in Nm.
    ''' </summary>
    Private Sub WriteSamples()
        If WrittenSamples >= Vane.SampleCount Then Exit Sub
        Using Data As New IO.StreamWriter(TestFile, True)
            Do While WrittenSamples < Vane.SampleCount
                WrittenSamples += 1
                Dim S As PeldaDor.Vane.TorqueSample = Vane(WrittenSamples)
                Data.WriteLine(S.Time.ToString("dd-MM-yyyy HH:mm:ss.fff") & vbTab & StringValue(S.Angle / 10.0) & vbTab & StringValue(Calibrated(S.RawForce), 3))
            Loop
        End Using
    End Sub

    Private Sub EndTest()
        If TestFile <> "" Then WriteSamples()
        TestFile = ""
    End Sub

    Private Sub StopButton_Click(sender As Object, e As EventArgs) Handles StopButton.Click
        Vane.StopAll()
        EndTest()
    End Sub

    Private Sub VaneForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        UpdateTimer.Stop()
        EndTest()
        Vane.Disconnect()
    End Sub
End Class

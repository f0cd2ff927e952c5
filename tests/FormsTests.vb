Imports System.Drawing
Imports Microsoft.Win32
Imports NorvaVo

''' <summary>VaneTest's jobs, through the forms as the program joins them, on the UI thread.</summary>
Public Class FormsTests
    Inherits KeepsRegistry

    ''' <summary>The main window as the dialogs see it: VaneForm's default instance on the UI thread.</summary>
    Private Shared Function MainForm() As VaneForm
        ' Show is called only while the default instance is hidden, so repeated calls from several
        ' tests hand back the same visible window. Because it is created inside Run, it lives on
        ' the thread that Run uses.
        Return Run(Function()
                       If Not NorvaVo.My.Forms.VaneForm.Visible Then NorvaVo.My.Forms.VaneForm.Show()
                       Return NorvaVo.My.Forms.VaneForm
                   End Function)
    End Function

    Private Shared Sub KeepSettings(Folder As String)
        ' Values holds names at even indexes and their values at odd ones, hence Step 2. From
        ' these, the tests expect the file name P1_7_2.DAT: project P1, test number 7, and a sub
        ' number one above the stored 1.
        Using RK As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Garveno Equipment\VaneTest")
            Dim Values() As String = {"Project", "P1", "Customer", "C", "Location", "L", "Operator", "O", "TestNumber", "7", "TestNumber2", "1",
                                      "Depth", "2.5", "WaterLevel", "1.2", "VaneType", "V65", "Comment", "", "LogFilePath", Folder}
            For i As Integer = 0 To Values.Length - 1 Step 2
                RK.SetValue(Values(i), Values(i + 1))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TheProgramStartsWithTheMainWindowConnected()
        Connected()
        Vane.Disconnect()
        ' A fresh MyApplication on its own STA thread, as WinForms needs, makes its startup form a
        ' new VaneForm rather than the default instance, which is why the lookup below leaves the
        ' default instance out.
        Dim App As New Thread(Sub() Call New NorvaVo.My.MyApplication().Run(New String() {}))
        App.SetApartmentState(ApartmentState.STA)
        App.Start()
        Dim F As VaneForm = Nothing
        Assert.True(WaitFor(Function()
                                F = Run(Function() Application.OpenForms.OfType(Of VaneForm)().FirstOrDefault(Function(X) X.Visible AndAlso X IsNot NorvaVo.My.Forms.VaneForm))
                                Return F IsNot Nothing
                            End Function))
        Try
            Assert.Equal("VaneTest", F.Text)
            Assert.True(WaitFor(Function() F.Invoke(Function() F.UnitLabel.Text) = "Vane unit 2317"))
            ' The test waits until the needle has moved past 5 degrees, showing that each timer
            ' tick copies CurrentAngle / 10 into Rotation1.
            Vane.SetAngularVelocity(1200)
            Assert.True(WaitFor(Function() F.Invoke(Function() F.Rotation1.Angle) > 5))
            Vane.StopMotor()
            ' The test waits for a stopped motor and a needle equal to the library's angle in
            ' degrees, so a tick has run since the stop and the labels checked next show a settled
            ' reading. The angle pattern has no minus sign, so it fails for a negative angle.
            Assert.True(WaitFor(Function() Vane.CurrentAngleV = 0 AndAlso F.Invoke(Function() F.Rotation1.Angle) = Vane.CurrentAngle / 10.0))
            Assert.Matches("^Angle: \d+\.\d°$", F.Invoke(Function() F.AngleLabel.Text))
            Assert.Matches("^Torque: \d+\.\d{3} Nm$", F.Invoke(Function() F.TorqueLabel.Text))
            Assert.Matches("^Samples: \d+$", F.Invoke(Function() F.SamplesLabel.Text))
        Finally
            ' Closing the startup form ends MyApplication.Run, which lets the thread finish within
            ' the 10 s Join. FormClosing also disconnects the shared Vane, which the last assert
            ' waits for.
            Vane.StopAll()
            F.Invoke(Sub() F.Close())
            Assert.True(App.Join(10000))
        End Try
        Assert.True(WaitFor(Function() Not Vane.VaneUnitConnected))
    End Sub

    <Fact>
    Public Sub NewTestChecksZeroAndRunsTheUnitIntoTheTestFileUntilStop()
        Connected()
        ' The unit is stopped first, so the zero check sees the unit at rest.
        Vane.StopAll()
        Dim F As VaneForm = MainForm()
        Dim Folder As String = NewFolder()
        KeepSettings(Folder)
        Run(Sub()
                F.AngularVelocity.Value = 1200
                F.SamplingRate.Value = 50
            End Sub)
        ' The button is posted rather than run, because it opens a modal dialog and Run would
        ' block until that dialog closed. Open then finds the dialog once it shows.
        Post(Sub() F.NewTestButton.PerformClick())
        Dim Settings As ProjectSettings = Open(Of ProjectSettings)()
        Post(Sub() Settings.OK_Button.PerformClick())
        Dim Zero As GetZeroForm = Open(Of GetZeroForm)()
        Run(Sub() Zero.OK_Button.PerformClick())
        Assert.True(WaitFor(Function() Run(Function() Zero.Label1.Text).StartsWith("Done")))
        Assert.Equal("Done. Zero offset = 5400.0  (0.000 Nm)", Run(Function() Zero.Label1.Text))
        Dim TestFile As String = IO.Path.Combine(Folder, "P1_7_2.DAT")
        ' The header takes 11 lines, so 20 lines means at least 9 written samples. That is about
        ' half a second of sampling at 50 ms.
        Assert.True(WaitFor(Function() IO.File.Exists(TestFile) AndAlso IO.File.ReadAllLines(TestFile).Length >= 20, 15))
        Run(Sub() F.StopButton.PerformClick())
        ' After Stop, TestFile is "". The sampling rate reads back 0 once StopAll has run.
        Assert.Equal(0, Vane.SamplingRate)
        Assert.Equal(5400, Run(Function() F.ZeroOffset), 0)
        Dim Lines() As String = IO.File.ReadAllLines(TestFile)
        ' Indexes 0, 4 and 9 follow VaneForm's header order: Project, Test number and Zero offset.
        Assert.Equal({"Project" & vbTab & "P1", "Test number" & vbTab & "7" & vbTab & "2", "Zero offset" & vbTab & "5400.0"}, {Lines(0), Lines(4), Lines(9)})
        For i As Integer = 11 To Lines.Length - 1
            Assert.Matches("^\d\d-\d\d-\d{4} \d\d:\d\d:\d\d\.\d{3}\t\d+\.\d\t-?\d+\.\d{3}$", Lines(i))
            Assert.StartsWith(Vane(i - 10).Time.ToString("dd-MM-yyyy HH:mm:ss.fff"), Lines(i))
        Next
        Dim GV() As String = IO.Directory.GetFiles(Folder, "GV_*.DAT")
        ' Single throws unless exactly one GV_*.DAT file exists. That file must hold at least as
        ' many lines as the test file has samples.
        Assert.True(IO.File.ReadAllLines(GV.Single()).Length >= Lines.Length - 11)
        ' With TestFile cleared, timer ticks no longer append, so the file keeps its length half a
        ' second later.
        Thread.Sleep(500)
        Assert.Equal(Lines.Length, IO.File.ReadAllLines(TestFile).Length)
    End Sub

    <Fact>
    Public Sub ProjectSettingsRequireTheirFieldsAUnitAndLeaveToOverwrite()
        Connected()
        Dim Folder As String = NewFolder()
        KeepSettings(Folder)
        MainForm()
        Dim Result As DialogResult = DialogResult.None
        Post(Sub() Result = New ProjectSettings().ShowDialog())
        Dim Settings As ProjectSettings = Open(Of ProjectSettings)()
        Run(Sub()
                ' With PerformZero unchecked, OK does not open a zero check. The empty Depth field
                ' must be refused first.
                Settings.PerformZero.Checked = False
                Settings.Depth.Text = ""
            End Sub)
        Post(Sub() Settings.OK_Button.PerformClick())
        Assert.Equal("Not all required fields are filled in." & vbCrLf & "Please check and try again.", Answer())
        Assert.True(Run(Function() Settings.Visible))
        Run(Sub() Settings.Depth.Text = "3")

        ' A disconnected unit is refused even though every field is now filled.
        Vane.Disconnect()
        Post(Sub() Settings.OK_Button.PerformClick())
        Assert.Equal("No vane unit connected." & vbCrLf & "Please connect before starting new test.", Answer())
        Assert.True(Run(Function() Settings.Visible))
        Connected()

        ' An empty file with the expected name triggers the overwrite warning. The first reply
        ' keeps the dialog open, and the second lets it return OK.
        IO.File.WriteAllText(IO.Path.Combine(Folder, "P1_7_2.DAT"), "")
        Post(Sub() Settings.OK_Button.PerformClick())
        Assert.Equal("File already exists." & vbCrLf & "Old data will be deleted.", Answer(1))
        Assert.True(Run(Function() Settings.Visible))
        Post(Sub() Settings.OK_Button.PerformClick())
        Answer(0)
        Assert.True(WaitFor(Function() Result = DialogResult.OK))
    End Sub

    <Fact>
    Public Sub ProjectSettingsComeBackWithTheNextSubNumber()
        ' No unit is connected, because this dialog is opened and cancelled without one.
        Dim Folder As String = NewFolder()
        KeepSettings(Folder)
        Dim Result As DialogResult = DialogResult.None
        Post(Sub() Result = New ProjectSettings().ShowDialog())
        Dim Settings As ProjectSettings = Open(Of ProjectSettings)()
        Dim Picked As String = NewFolder()
        Run(Sub()
                Settings.Comment.Text = "first"
                ' SelectedPath is preset, so accepting the folder browser hands back Picked. The
                ' browser is found as a visible form with an AcceptButton other than Settings.
                Settings.LogFolderDialog.SelectedPath = Picked
            End Sub)
        Post(Sub() Settings.SelectLogFolder.PerformClick())
        Dim Picker As Form = Nothing
        Assert.True(WaitFor(Function()
                                Picker = Run(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(X) X.Visible AndAlso X.AcceptButton IsNot Nothing AndAlso X IsNot Settings))
                                Return Picker IsNot Nothing
                            End Function))
        Run(Sub() Picker.AcceptButton.PerformClick())
        Assert.True(WaitFor(Function() Run(Function() Settings.LogFolder.Text) = Picked))
        Run(Sub() Settings.Cancel_Button.PerformClick())
        Assert.True(WaitFor(Function() Result = DialogResult.Cancel))

        Post(Sub() Result = New ProjectSettings().ShowDialog())
        Settings = Open(Of ProjectSettings)()
        ' The second opening shows sub number 3, the comment and the picked folder, so those
        ' values outlive a Cancel.
        Assert.Equal({"P1", "7", "3", "first", Picked, "P1_7_3.DAT"},
                     Run(Function() {Settings.Project.Text, Settings.TestNumber.Text, Settings.TestNumber2.Text, Settings.Comment.Text, Settings.LogFolder.Text, Settings.Filename.Text}))
        Run(Sub() Settings.Cancel_Button.PerformClick())
    End Sub

    <Fact>
    Public Sub ZeroCheckCancelsOnlyDuringARunAndNeedsARawForce()
        Connected()
        MainForm()
        Dim Result As DialogResult = DialogResult.None
        Post(Sub() Result = New GetZeroForm().ShowDialog())
        Dim Zero As GetZeroForm = Open(Of GetZeroForm)()
        Run(Sub() Zero.OK_Button.PerformClick())
        ' Cancel during a running check must not close the dialog. After 300 ms it is still shown
        ' with OK enabled again and no result.
        Run(Sub() Zero.Cancel_Button.PerformClick())
        Thread.Sleep(300)
        Assert.True(Run(Function() Zero.Visible AndAlso Zero.OK_Button.Enabled))
        Assert.Equal(DialogResult.None, Result)

        Vane.Disconnect()
        Assert.True(WaitFor(Function() Vane.CurrentRawForce = 0))
        Run(Sub() Zero.OK_Button.PerformClick())
        Assert.Equal("Unable to perform zero check" & vbCrLf & "Raw value out of range", Answer())
        Assert.True(WaitFor(Function() Result = DialogResult.Cancel))
    End Sub
End Class

Public Class RotationTests
    ''' <summary>
    ''' The subclass reaches the protected OnClick and OnDoubleClick, so the test can check that
    ''' Rotation raises Clicked and DoubleClicked, in that order.
    ''' </summary>
    Private Class ClickedRotation
        Inherits Rotation
        Public Sub ClickTwice()
            OnClick(EventArgs.Empty)
            OnDoubleClick(EventArgs.Empty)
        End Sub
    End Class

    Private Shared Function Needle(R As Rotation, X As Integer, Y As Integer) As Boolean
        ' The control is drawn into a 60×60 bitmap, and the test checks whether one pixel is
        ' exactly VaneColor. The points (30,8), (52,30), (30,52) and (8,30) lie above, right of,
        ' below and left of the centre (30,30).
        Dim B As New Bitmap(60, 60)
        R.DrawToBitmap(B, New Rectangle(0, 0, 60, 60))
        Return B.GetPixel(X, Y).ToArgb() = Color.Red.ToArgb()
    End Function

    <Fact>
    Public Sub NeedlePointsUpAtZeroAndTurnsClockwiseFromTheResetAngle()
        Run(Sub()
                Dim R As New ClickedRotation With {.Size = New Size(60, 60), .ForeColor = Color.Black, .BorderWidth = 1, .VaneColor = Color.Red, .VaneWidth = 3}
                Assert.True(Needle(R, 30, 8) AndAlso Not Needle(R, 52, 30))
                R.Angle = 90
                Assert.True(Needle(R, 52, 30) AndAlso Not Needle(R, 30, 8) AndAlso Not Needle(R, 8, 30))
                R.Angle = 180
                Assert.True(Needle(R, 30, 52))
                ' Reset makes the current angle of 180 the zero, so 270 then points right: 270 −
                ' 180 = 90 degrees.
                R.Reset()
                Assert.True(Needle(R, 30, 8))
                R.Angle = 270
                Assert.True(Needle(R, 52, 30))
                Dim Raised As New List(Of String)
                AddHandler R.Clicked, Sub(S, E) Raised.Add("Clicked")
                AddHandler R.DoubleClicked, Sub(S, E) Raised.Add("DoubleClicked")
                R.ClickTwice()
                Assert.Equal({"Clicked", "DoubleClicked"}, Raised)
            End Sub)
    End Sub
End Class

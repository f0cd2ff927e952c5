' Collects the project and test details for a new vane test, keeps them between runs in a per-user
' registry key, and builds the log file name from them. On load, ReadRegistry fills the fields and
' advances the second test number. Editing Project, TestNumber or TestNumber2 rebuilds the file
' name. OK accepts the dialog only after its checks and the optional zeroing pass. WriteRegistry
' runs on OK and again on FormClosed, so values are saved even when the dialog is cancelled.
Imports Microsoft.Win32


Public Class ProjectSettings

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        ' Comment is the only text field that may stay empty.
        If (Project.Text = "" OrElse Customer.Text = "" OrElse LocationName.Text = "" OrElse OperatorName.Text = "" OrElse
            TestNumber.Text = "" OrElse TestNumber2.Text = "" OrElse Depth.Text = "" OrElse WaterLevel.Text = "" OrElse
            VaneType.Text = "" OrElse LogFolder.Text = "") OrElse Filename.Text = "" Then
            MsgBox("Not all required fields are filled in." & vbNewLine &
                   "Please check and try again.", vbExclamation, VaneForm.Text)
            ' This keeps the dialog open.
            Me.DialogResult = Windows.Forms.DialogResult.None

        ElseIf (VaneForm.Vane.VaneUnitConnected = False) AndAlso (System.Diagnostics.Debugger.IsAttached() = False) Then
            MsgBox("No vane unit connected." & vbNewLine &
                   "Please connect before starting new test.", vbExclamation, VaneForm.Text)
            Me.DialogResult = Windows.Forms.DialogResult.None

        Else
            ' The folder must end in a backslash because it is joined directly to Filename below,
            ' and the fixed path is what WriteRegistry stores.
            If Microsoft.VisualBasic.Right(LogFolder.Text, 1) <> "\" Then LogFolder.Text &= "\"

            ' This only warns about the existing file; nothing is deleted here.
            If IO.File.Exists(LogFolder.Text & Filename.Text) Then
                If MsgBox("File already exists." & vbNewLine &
                          "Old data will be deleted.", MsgBoxStyle.OkCancel, Me.Text) = MsgBoxResult.Cancel Then
                    Me.DialogResult = Windows.Forms.DialogResult.None
                    Exit Sub
                End If
            End If

            ' Cancelling zeroing keeps this dialog open, and the zero form is disposed on both
            ' paths.
            If PerformZero.Checked Then
                Dim zf As New GetZeroForm
                If zf.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                    Me.DialogResult = Windows.Forms.DialogResult.None
                    zf.Dispose()
                    Exit Sub
                End If
                zf.Dispose()
            End If

            Call WriteRegistry()
            ' OK sets the result itself: Mono closes a modal dialog as soon as a button sets its
            ' DialogResult, before Click runs, so the button has none.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' Saving on close also covers Cancel and the close box, so typed values come back next time.
    ''' </summary>
    Private Sub ProjectSettings_FormClosed() Handles MyBase.FormClosed
        WriteRegistry()
    End Sub

    Private Sub SelectLogFolder_Click(sender As Object, e As EventArgs) Handles SelectLogFolder.Click
        If LogFolderDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            LogFolder.Text = LogFolderDialog.SelectedPath
        End If
    End Sub

    Private Sub WriteRegistry()
        Dim ProjectKey As Microsoft.Win32.RegistryKey
        ProjectKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\Garveno Equipment\\VaneTest", True)
        If ProjectKey Is Nothing Then
            ProjectKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\\Garveno Equipment\\VaneTest")
        End If
        ' If the key can be neither opened nor created, nothing is saved and no error is shown.
        If Not ProjectKey Is Nothing Then
            ProjectKey.SetValue("Project", Project.Text)
            ProjectKey.SetValue("Customer", Customer.Text)
            ProjectKey.SetValue("Location", LocationName.Text)
            ProjectKey.SetValue("Operator", OperatorName.Text)
            ProjectKey.SetValue("TestNumber", TestNumber.Text)
            ProjectKey.SetValue("TestNumber2", TestNumber2.Text)
            ProjectKey.SetValue("Depth", Depth.Text)
            ProjectKey.SetValue("WaterLevel", WaterLevel.Text)
            ProjectKey.SetValue("VaneType", VaneType.Text)
            ProjectKey.SetValue("Comment", Comment.Text)
            ProjectKey.SetValue("LogFilePath", LogFolder.Text)
            ProjectKey.SetValue("LogFileName", Filename.Text)
            ProjectKey.Close()
        End If
    End Sub

    Private Sub ReadRegistry() Handles MyBase.Load

        ' Any failing statement is skipped. A non-numeric TestNumber2 leaves iTestNumber at 0, so
        ' the check below fails and the text is kept.
        On Error Resume Next

        Dim ProjectKey As Microsoft.Win32.RegistryKey
        ProjectKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\Garveno Equipment\\VaneTest")
        If Not ProjectKey Is Nothing Then
            Project.Text = ProjectKey.GetValue("Project", "")
            Customer.Text = ProjectKey.GetValue("Customer", "")
            LocationName.Text = ProjectKey.GetValue("Location", "")
            OperatorName.Text = ProjectKey.GetValue("Operator", "")
            TestNumber.Text = ProjectKey.GetValue("TestNumber", "")
            ' TestNumber2 is loaded after TestNumber because setting TestNumber resets TestNumber2
            ' to "1" through its handler.
            TestNumber2.Text = ProjectKey.GetValue("TestNumber2", "")
            Depth.Text = ProjectKey.GetValue("Depth", "")
            WaterLevel.Text = ProjectKey.GetValue("WaterLevel", "")
            VaneType.Text = ProjectKey.GetValue("VaneType", "")
            Comment.Text = ProjectKey.GetValue("Comment", "")
            LogFolder.Text = ProjectKey.GetValue("LogFilePath", "")
            Filename.Text = ProjectKey.GetValue("LogFileName", "")
            ProjectKey.Close()

            Dim iTestNumber As Integer = TestNumber2.Text
            ' The number is advanced only when the text is already in plain integer form: "7"
            ' becomes "8", but "007" is kept. The change also rebuilds Filename, replacing the
            ' stored name.
            If TestNumber2.Text = iTestNumber.ToString Then
                TestNumber2.Text = iTestNumber + 1
            End If
        End If
    End Sub


    Private Sub UpdateFilename() Handles Project.TextChanged, TestNumber2.TextChanged
        ' For example, Project "P1", TestNumber "12" and TestNumber2 "3" give "P1_12_3.DAT". Any
        ' hand-edited name is overwritten.
        Filename.Text = Project.Text & "_" & TestNumber.Text & "_" & TestNumber2.Text & ".DAT"
    End Sub

    Private Sub TestNumber_TextChanged(sender As Object, e As EventArgs) Handles TestNumber.TextChanged
        TestNumber2.Text = "1"

        ' The explicit call is needed because TestNumber2 raises no TextChanged when it already
        ' holds "1".
        UpdateFilename()
    End Sub

End Class

' Measures the sensor's resting raw force and stores the average as VaneForm's zero offset. Load
' sets the progress bar to 0..1500 and gives Cancel no automatic result. OK sets the vane's
' angular velocity to 0, then hands a worker lambda to Util.RunThread. The worker samples
' CurrentRawForce every 30 ms until time and sample count both suffice, averages the samples,
' shows the result and then closes with OK. StopZero is shared between the UI handlers and the
' worker: Cancel sets it to end a run early, and the worker sets it whenever it finishes.
Imports System.Threading

Imports PeldaDor

Public Class GetZeroForm
    Private StopZero As Boolean = False

    Private Sub GetZeroForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 1500
        ProgressBar1.Value = 0

        Label1.Text = "Prepare unit for zero check"

        OK_Button.Enabled = True
        ' CancelButton gave Cancel_Button the result Cancel. Mono closes a modal dialog as soon as a
        ' button sets its DialogResult, before Click runs, so Cancel_Button_Click sets it itself.
        Cancel_Button.DialogResult = DialogResult.None
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Try
            OK_Button.Enabled = False
            StopZero = False
            ' The exit test in the sampling loop reads Maximum as its run length in milliseconds,
            ' so it is restored to 1500 here before each run.
            ProgressBar1.Maximum = 1500

            ' Stopping rotation comes before the worker starts, so every sample is taken at zero
            ' angular velocity.
            VaneForm.Vane.SetAngularVelocity(0)

            Util.RunThread(ThreadPriority.Normal,
                   Sub()
                       Try
                           Dim TimeToStart = DateTime.Now
                           Dim RawValues As New List(Of Double)
                           Dim RequiredSamples As Integer = 10
                           Dim SampleDelay As Integer = 30
                           Do
                               Thread.Sleep(SampleDelay)
                               ' A reading of exactly 0 aborts the run. The Catch below shows the
                               ' message and sets Cancel. The reading checked is the one added.
                               Dim RawForce As Double = VaneForm.Vane.CurrentRawForce
                               If RawForce = 0 Then
                                   Throw New Exception("Unable to perform zero check" & vbCrLf &
                                                       "Raw value out of range")
                               End If

                               RawValues.Add(RawForce)
                               Dim SampleCount As Integer = RawValues.Count
                               Dim ElapsedMilliseconds As Double = (DateTime.Now - TimeToStart).TotalMilliseconds
                               BeginInvoke(
                                  Sub()
                                      Try
                                          ' Progress follows the slower of elapsed time and the
                                          ' sample share of Maximum, and is passed through Limit
                                          ' with the bar's bounds. With 5 samples at 600 ms, the
                                          ' bar shows Min(600, 1500*5/10 = 750) = 600.
                                          ProgressBar1.Value =
                                                Limit(ProgressBar1.Minimum,
                                                      Math.Min(ElapsedMilliseconds, ProgressBar1.Maximum * SampleCount / RequiredSamples),
                                                      ProgressBar1.Maximum)
                                      Catch ex As Exception
                                      End Try
                                  End Sub)

                               ' Checked after each sample; Exit Sub still runs the Finally block,
                               ' which re-enables OK.
                               If StopZero Then Exit Sub

                               ' The loop ends only when at least Maximum - SampleDelay = 1470 ms
                               ' have passed and at least 10 samples exist. Both conditions must
                               ' hold.
                               If DateTime.Now >= TimeToStart.AddMilliseconds(ProgressBar1.Maximum - SampleDelay) AndAlso
                           RawValues.Count >= RequiredSamples Then
                                   Exit Do
                               End If
                           Loop
                           Dim Average As Double = RawValues.Average
                           Invoke(
                           Sub()
                               Try
                                   ' The offset is cleared first so that the Nm figure shown is
                                   ' computed from Average while the offset is 0. The new offset
                                   ' is stored afterwards.
                                   VaneForm.ZeroOffset = 0
                                   Label1.Text = "Done. Zero offset = " &
                                   StringValue(Average) & "  (" & StringValue(VaneForm.Calibrated(Average), 3) &
                                   " Nm)"
                                   VaneForm.ZeroOffset = Average
                               Catch ex As Exception
                               End Try
                           End Sub)

                           ' Keeps the result on screen for 2.5 s, polling every 50 ms, so that
                           ' Cancel can still end the run before the OK result is set.
                           TimeToStart = DateTime.Now
                           Do
                               Thread.Sleep(50)
                               If StopZero Then Exit Sub
                               If DateTime.Now > TimeToStart.AddMilliseconds(2500) Then Exit Do
                           Loop

                           Me.DialogResult = DialogResult.OK

                       Catch ex As Exception
                           MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
                           Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

                       Finally
                           ' Runs on success, error or cancel, so a later Cancel click sees OK
                           ' enabled and closes the dialog.
                           StopZero = True
                           If Me.InvokeRequired Then
                               Me.BeginInvoke(
                           Sub()
                               Try
                                   OK_Button.Enabled = True
                               Catch ex As Exception
                               End Try
                           End Sub)
                           End If
                       End Try

                   End Sub)

        Catch ex As Exception
            ' Reached only if starting the run fails, for example in SetAngularVelocity or
            ' Util.RunThread. Errors inside the worker are caught by its own Catch.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
            StopZero = True
            OK_Button.Enabled = True
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        End Try


    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        ' OK enabled means no run is active, so the result Cancel closes the dialog.
        ' During a run, the result None keeps the dialog open.
        If OK_Button.Enabled Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Exit Sub
        End If
        ' The worker notices the flag at its next check, within one sleep interval of 30 or 50 ms.
        StopZero = True
        OK_Button.Enabled = True
        Me.DialogResult = System.Windows.Forms.DialogResult.None
    End Sub

End Class

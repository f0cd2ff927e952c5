<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VaneForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Rotation1 = New NorvaVo.Rotation()
        Me.UnitLabel = New System.Windows.Forms.Label()
        Me.AngleLabel = New System.Windows.Forms.Label()
        Me.TorqueLabel = New System.Windows.Forms.Label()
        Me.SamplesLabel = New System.Windows.Forms.Label()
        Me.ConnectButton = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.AngularVelocity = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SamplingRate = New System.Windows.Forms.NumericUpDown()
        Me.NewTestButton = New System.Windows.Forms.Button()
        Me.StopButton = New System.Windows.Forms.Button()
        Me.UpdateTimer = New System.Windows.Forms.Timer(Me.components)
        CType(Me.AngularVelocity, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SamplingRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Rotation1
        '
        Me.Rotation1.BorderWidth = 1
        Me.Rotation1.ForeColor = System.Drawing.Color.Black
        Me.Rotation1.Location = New System.Drawing.Point(12, 12)
        Me.Rotation1.Name = "Rotation1"
        Me.Rotation1.Size = New System.Drawing.Size(200, 200)
        Me.Rotation1.TabIndex = 0
        Me.Rotation1.VaneColor = System.Drawing.Color.Red
        Me.Rotation1.VaneWidth = 3
        '
        'UnitLabel
        '
        Me.UnitLabel.AutoSize = True
        Me.UnitLabel.Location = New System.Drawing.Point(230, 12)
        Me.UnitLabel.Name = "UnitLabel"
        Me.UnitLabel.Size = New System.Drawing.Size(120, 13)
        Me.UnitLabel.TabIndex = 1
        Me.UnitLabel.Text = "No vane unit connected"
        '
        'AngleLabel
        '
        Me.AngleLabel.AutoSize = True
        Me.AngleLabel.Location = New System.Drawing.Point(230, 40)
        Me.AngleLabel.Name = "AngleLabel"
        Me.AngleLabel.Size = New System.Drawing.Size(40, 13)
        Me.AngleLabel.TabIndex = 2
        Me.AngleLabel.Text = "Angle:"
        '
        'TorqueLabel
        '
        Me.TorqueLabel.AutoSize = True
        Me.TorqueLabel.Location = New System.Drawing.Point(230, 68)
        Me.TorqueLabel.Name = "TorqueLabel"
        Me.TorqueLabel.Size = New System.Drawing.Size(44, 13)
        Me.TorqueLabel.TabIndex = 3
        Me.TorqueLabel.Text = "Torque:"
        '
        'SamplesLabel
        '
        Me.SamplesLabel.AutoSize = True
        Me.SamplesLabel.Location = New System.Drawing.Point(230, 96)
        Me.SamplesLabel.Name = "SamplesLabel"
        Me.SamplesLabel.Size = New System.Drawing.Size(50, 13)
        Me.SamplesLabel.TabIndex = 4
        Me.SamplesLabel.Text = "Samples:"
        '
        'ConnectButton
        '
        Me.ConnectButton.Location = New System.Drawing.Point(230, 124)
        Me.ConnectButton.Name = "ConnectButton"
        Me.ConnectButton.Size = New System.Drawing.Size(90, 23)
        Me.ConnectButton.TabIndex = 5
        Me.ConnectButton.Text = "Connect"
        Me.ConnectButton.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 229)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(130, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Angular velocity (°/min)"
        '
        'AngularVelocity
        '
        Me.AngularVelocity.Location = New System.Drawing.Point(150, 226)
        Me.AngularVelocity.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.AngularVelocity.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.AngularVelocity.Name = "AngularVelocity"
        Me.AngularVelocity.Size = New System.Drawing.Size(80, 20)
        Me.AngularVelocity.TabIndex = 7
        Me.AngularVelocity.Value = New Decimal(New Integer() {12, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 255)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(110, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Sampling rate (ms)"
        '
        'SamplingRate
        '
        Me.SamplingRate.Location = New System.Drawing.Point(150, 252)
        Me.SamplingRate.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.SamplingRate.Minimum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.SamplingRate.Name = "SamplingRate"
        Me.SamplingRate.Size = New System.Drawing.Size(80, 20)
        Me.SamplingRate.TabIndex = 9
        Me.SamplingRate.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'NewTestButton
        '
        Me.NewTestButton.Location = New System.Drawing.Point(250, 224)
        Me.NewTestButton.Name = "NewTestButton"
        Me.NewTestButton.Size = New System.Drawing.Size(90, 23)
        Me.NewTestButton.TabIndex = 10
        Me.NewTestButton.Text = "New test"
        Me.NewTestButton.UseVisualStyleBackColor = True
        '
        'StopButton
        '
        Me.StopButton.Location = New System.Drawing.Point(250, 250)
        Me.StopButton.Name = "StopButton"
        Me.StopButton.Size = New System.Drawing.Size(90, 23)
        Me.StopButton.TabIndex = 11
        Me.StopButton.Text = "Stop"
        Me.StopButton.UseVisualStyleBackColor = True
        '
        'UpdateTimer
        '
        Me.UpdateTimer.Interval = 200
        '
        'VaneForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 286)
        Me.Controls.Add(Me.StopButton)
        Me.Controls.Add(Me.NewTestButton)
        Me.Controls.Add(Me.SamplingRate)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.AngularVelocity)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ConnectButton)
        Me.Controls.Add(Me.SamplesLabel)
        Me.Controls.Add(Me.TorqueLabel)
        Me.Controls.Add(Me.AngleLabel)
        Me.Controls.Add(Me.UnitLabel)
        Me.Controls.Add(Me.Rotation1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "VaneForm"
        Me.Text = "VaneTest"
        CType(Me.AngularVelocity, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SamplingRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Rotation1 As NorvaVo.Rotation
    Friend WithEvents UnitLabel As Label
    Friend WithEvents AngleLabel As Label
    Friend WithEvents TorqueLabel As Label
    Friend WithEvents SamplesLabel As Label
    Friend WithEvents ConnectButton As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents AngularVelocity As NumericUpDown
    Friend WithEvents Label2 As Label
    Friend WithEvents SamplingRate As NumericUpDown
    Friend WithEvents NewTestButton As Button
    Friend WithEvents StopButton As Button
    Friend WithEvents UpdateTimer As Timer
End Class

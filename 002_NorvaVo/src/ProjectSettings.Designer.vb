<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProjectSettings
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Depth = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TestNumber = New System.Windows.Forms.TextBox()
        Me.LocationName = New System.Windows.Forms.TextBox()
        Me.Customer = New System.Windows.Forms.TextBox()
        Me.Project = New System.Windows.Forms.TextBox()
        Me.WaterLevel = New System.Windows.Forms.TextBox()
        Me.VaneType = New System.Windows.Forms.TextBox()
        Me.OperatorName = New System.Windows.Forms.TextBox()
        Me.Comment = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.SelectLogFolder = New System.Windows.Forms.Button()
        Me.LogFolder = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.LogFolderDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.Filename = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.TestNumber2 = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.PerformZero = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(211, 376)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 13
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 14
        Me.Cancel_Button.Text = "Cancel"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 161)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 13)
        Me.Label1.TabIndex = 42
        Me.Label1.Text = "Depth (m) *"
        '
        'Depth
        '
        Me.Depth.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Depth.Location = New System.Drawing.Point(100, 158)
        Me.Depth.Name = "Depth"
        Me.Depth.Size = New System.Drawing.Size(256, 20)
        Me.Depth.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 11)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(47, 13)
        Me.Label2.TabIndex = 43
        Me.Label2.Text = "Project *"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 63)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 44
        Me.Label3.Text = "Location *"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 37)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(58, 13)
        Me.Label4.TabIndex = 45
        Me.Label4.Text = "Customer *"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 89)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(55, 13)
        Me.Label5.TabIndex = 46
        Me.Label5.Text = "Operator *"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 213)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(89, 13)
        Me.Label6.TabIndex = 47
        Me.Label6.Text = "Vane type (size) *"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 187)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(68, 13)
        Me.Label7.TabIndex = 48
        Me.Label7.Text = "Water level *"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 135)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(73, 13)
        Me.Label8.TabIndex = 49
        Me.Label8.Text = "Test number *"
        '
        'TestNumber
        '
        Me.TestNumber.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TestNumber.Location = New System.Drawing.Point(100, 132)
        Me.TestNumber.Name = "TestNumber"
        Me.TestNumber.Size = New System.Drawing.Size(125, 20)
        Me.TestNumber.TabIndex = 5
        '
        'LocationName
        '
        Me.LocationName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LocationName.Location = New System.Drawing.Point(100, 60)
        Me.LocationName.Name = "LocationName"
        Me.LocationName.Size = New System.Drawing.Size(256, 20)
        Me.LocationName.TabIndex = 3
        '
        'Customer
        '
        Me.Customer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Customer.Location = New System.Drawing.Point(100, 34)
        Me.Customer.Name = "Customer"
        Me.Customer.Size = New System.Drawing.Size(256, 20)
        Me.Customer.TabIndex = 2
        '
        'Project
        '
        Me.Project.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Project.Location = New System.Drawing.Point(100, 8)
        Me.Project.Name = "Project"
        Me.Project.Size = New System.Drawing.Size(256, 20)
        Me.Project.TabIndex = 1
        '
        'WaterLevel
        '
        Me.WaterLevel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WaterLevel.Location = New System.Drawing.Point(100, 184)
        Me.WaterLevel.Name = "WaterLevel"
        Me.WaterLevel.Size = New System.Drawing.Size(256, 20)
        Me.WaterLevel.TabIndex = 7
        '
        'VaneType
        '
        Me.VaneType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.VaneType.Location = New System.Drawing.Point(100, 210)
        Me.VaneType.Name = "VaneType"
        Me.VaneType.Size = New System.Drawing.Size(256, 20)
        Me.VaneType.TabIndex = 8
        '
        'OperatorName
        '
        Me.OperatorName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OperatorName.Location = New System.Drawing.Point(100, 86)
        Me.OperatorName.Name = "OperatorName"
        Me.OperatorName.Size = New System.Drawing.Size(256, 20)
        Me.OperatorName.TabIndex = 4
        '
        'Comment
        '
        Me.Comment.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Comment.Location = New System.Drawing.Point(101, 236)
        Me.Comment.Name = "Comment"
        Me.Comment.Size = New System.Drawing.Size(256, 20)
        Me.Comment.TabIndex = 9
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 239)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(85, 13)
        Me.Label9.TabIndex = 57
        Me.Label9.Text = "Extra information"
        '
        'SelectLogFolder
        '
        Me.SelectLogFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SelectLogFolder.Location = New System.Drawing.Point(330, 318)
        Me.SelectLogFolder.Name = "SelectLogFolder"
        Me.SelectLogFolder.Size = New System.Drawing.Size(26, 20)
        Me.SelectLogFolder.TabIndex = 11
        Me.SelectLogFolder.Text = "..."
        Me.SelectLogFolder.UseVisualStyleBackColor = True
        '
        'LogFolder
        '
        Me.LogFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LogFolder.Location = New System.Drawing.Point(101, 318)
        Me.LogFolder.Name = "LogFolder"
        Me.LogFolder.Size = New System.Drawing.Size(232, 20)
        Me.LogFolder.TabIndex = 10
        '
        'Label10
        '
        Me.Label10.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(12, 321)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(58, 13)
        Me.Label10.TabIndex = 60
        Me.Label10.Text = "Log folder*"
        '
        'Filename
        '
        Me.Filename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Filename.Location = New System.Drawing.Point(100, 344)
        Me.Filename.Name = "Filename"
        Me.Filename.Size = New System.Drawing.Size(256, 20)
        Me.Filename.TabIndex = 12
        '
        'Label11
        '
        Me.Label11.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(12, 344)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(56, 13)
        Me.Label11.TabIndex = 62
        Me.Label11.Text = "Filename *"
        '
        'TestNumber2
        '
        Me.TestNumber2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TestNumber2.Location = New System.Drawing.Point(231, 132)
        Me.TestNumber2.Name = "TestNumber2"
        Me.TestNumber2.Size = New System.Drawing.Size(125, 20)
        Me.TestNumber2.TabIndex = 63
        '
        'Label12
        '
        Me.Label12.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(13, 391)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(61, 13)
        Me.Label12.TabIndex = 64
        Me.Label12.Text = "* = required"
        '
        'PerformZero
        '
        Me.PerformZero.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PerformZero.AutoSize = True
        Me.PerformZero.Checked = True
        Me.PerformZero.CheckState = System.Windows.Forms.CheckState.Checked
        Me.PerformZero.Location = New System.Drawing.Point(15, 279)
        Me.PerformZero.Name = "PerformZero"
        Me.PerformZero.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.PerformZero.Size = New System.Drawing.Size(109, 17)
        Me.PerformZero.TabIndex = 65
        Me.PerformZero.Text = "Check zero offset"
        Me.PerformZero.UseVisualStyleBackColor = True
        '
        'ProjectSettings
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(369, 406)
        Me.Controls.Add(Me.PerformZero)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.TestNumber2)
        Me.Controls.Add(Me.Filename)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.SelectLogFolder)
        Me.Controls.Add(Me.LogFolder)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Comment)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.OperatorName)
        Me.Controls.Add(Me.VaneType)
        Me.Controls.Add(Me.WaterLevel)
        Me.Controls.Add(Me.Project)
        Me.Controls.Add(Me.Customer)
        Me.Controls.Add(Me.LocationName)
        Me.Controls.Add(Me.TestNumber)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Depth)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1000, 445)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(385, 445)
        Me.Name = "ProjectSettings"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "VaneTest - Project settings"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents OK_Button As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Depth As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents TestNumber As TextBox
    Friend WithEvents LocationName As TextBox
    Friend WithEvents Customer As TextBox
    Friend WithEvents Project As TextBox
    Friend WithEvents WaterLevel As TextBox
    Friend WithEvents VaneType As TextBox
    Friend WithEvents OperatorName As TextBox
    Friend WithEvents Comment As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents SelectLogFolder As Button
    Friend WithEvents LogFolder As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents LogFolderDialog As FolderBrowserDialog
    Friend WithEvents Filename As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents TestNumber2 As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents PerformZero As CheckBox
End Class

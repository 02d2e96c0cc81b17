Partial Class FrmConv
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
	Friend WithEvents btnStep2 As System.Windows.Forms.Button
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents FileCodeList As System.Windows.Forms.CheckedListBox
	Friend WithEvents LabelCallback As System.Windows.Forms.Label
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents chkBackup As System.Windows.Forms.CheckBox
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents btnExit As System.Windows.Forms.Button
	Friend WithEvents Panel1 As System.Windows.Forms.Panel
	Friend WithEvents chkSave As System.Windows.Forms.CheckBox

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.PictureBox1 = New System.Windows.Forms.PictureBox
		Me.Panel1 = New System.Windows.Forms.Panel
		Me.Label1 = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.FileCodeList = New System.Windows.Forms.CheckedListBox
		Me.chkBackup = New System.Windows.Forms.CheckBox
		Me.chkSave = New System.Windows.Forms.CheckBox
		Me.Label3 = New System.Windows.Forms.Label
		Me.LabelCallback = New System.Windows.Forms.Label
		Me.btnStep2 = New System.Windows.Forms.Button
		Me.btnExit = New System.Windows.Forms.Button
		Me.Panel1.SuspendLayout()
		Me.SuspendLayout()
		'
		'PictureBox1
		'
		Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.PictureBox1.Location = New System.Drawing.Point(8, 8)
		Me.PictureBox1.Name = "PictureBox1"
		Me.PictureBox1.Size = New System.Drawing.Size(96, 312)
		Me.PictureBox1.TabIndex = 0
		Me.PictureBox1.TabStop = False
		'
		'Panel1
		'
		Me.Panel1.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.Label2, Me.FileCodeList, Me.chkBackup, Me.chkSave, Me.Label3, Me.LabelCallback})
		Me.Panel1.Location = New System.Drawing.Point(112, 8)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(400, 312)
		Me.Panel1.TabIndex = 1
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(0, 0)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(400, 32)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Converts the WinForms menus and toolbars of the active project's forms to C1Command."
		'
		'Label2
		'
		Me.Label2.Location = New System.Drawing.Point(0, 36)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(400, 16)
		Me.Label2.TabIndex = 1
		Me.Label2.Text = "Check the files to convert:"
		'
		'FileCodeList
		'
		Me.FileCodeList.CheckOnClick = True
		Me.FileCodeList.Location = New System.Drawing.Point(0, 56)
		Me.FileCodeList.Name = "FileCodeList"
		Me.FileCodeList.Size = New System.Drawing.Size(400, 124)
		Me.FileCodeList.TabIndex = 2
		'
		'chkBackup
		'
		Me.chkBackup.Checked = True
		Me.chkBackup.CheckState = System.Windows.Forms.CheckState.Checked
		Me.chkBackup.Location = New System.Drawing.Point(0, 186)
		Me.chkBackup.Name = "chkBackup"
		Me.chkBackup.Size = New System.Drawing.Size(400, 20)
		Me.chkBackup.TabIndex = 3
		Me.chkBackup.Text = "Keep a backup copy of each converted file"
		'
		'chkSave
		'
		Me.chkSave.Location = New System.Drawing.Point(0, 208)
		Me.chkSave.Name = "chkSave"
		Me.chkSave.Size = New System.Drawing.Size(400, 20)
		Me.chkSave.TabIndex = 4
		Me.chkSave.Text = "Save the project when done"
		'
		'Label3
		'
		Me.Label3.Location = New System.Drawing.Point(0, 234)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(400, 16)
		Me.Label3.TabIndex = 5
		Me.Label3.Text = "Status:"
		'
		'LabelCallback
		'
		Me.LabelCallback.Location = New System.Drawing.Point(0, 252)
		Me.LabelCallback.Name = "LabelCallback"
		Me.LabelCallback.Size = New System.Drawing.Size(400, 60)
		Me.LabelCallback.TabIndex = 6
		'
		'btnStep2
		'
		Me.btnStep2.Enabled = False
		Me.btnStep2.Location = New System.Drawing.Point(344, 328)
		Me.btnStep2.Name = "btnStep2"
		Me.btnStep2.Size = New System.Drawing.Size(80, 24)
		Me.btnStep2.TabIndex = 2
		Me.btnStep2.Text = "Convert"
		'
		'btnExit
		'
		Me.btnExit.Location = New System.Drawing.Point(432, 328)
		Me.btnExit.Name = "btnExit"
		Me.btnExit.Size = New System.Drawing.Size(80, 24)
		Me.btnExit.TabIndex = 3
		Me.btnExit.Text = "Exit"
		'
		'FrmConv
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(520, 360)
		Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.PictureBox1, Me.Panel1, Me.btnStep2, Me.btnExit})
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "FrmConv"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Convert to C1Command"
		Me.Panel1.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub

End Class

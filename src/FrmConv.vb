Imports System
Imports System.Collections
Imports EnvDTE
Public Class FrmConv
	Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

	Public Sub New(ByVal dteob As EnvDTE._DTE)
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
		_dteob = dteob
	End Sub

	Private _dteob As EnvDTE._DTE
	Private _scanner As CodeScanner

#End Region
	Private Sub btnStep2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStep2.Click
		'sync list of matching files against user choices
		Dim i As Integer
		' Unchecked entries are removed from the scanner's file set by the name shown in the
		' list, so StartScan only converts the files still checked.
		For i = FileCodeList.Items.Count - 1 To 0 Step -1
			'Can you use the GetItemCheckState(0) method also to obtain the check state of the item or you can use the  checked property to test if the item is selected or not:

			If FileCodeList.GetItemCheckState(i) = System.Windows.Forms.CheckState.Unchecked Then
				_scanner._srcfiles.Remove(FileCodeList.Items.Item(i))
			End If
		Next
		If _scanner.StartScan(chkBackup.Checked, chkSave.Checked) Then
			LabelCallback.Text = "Done"
			' The button is disabled only after a successful scan; on failure it stays enabled
			' and a retry uses the already pruned file set.
			btnStep2.Enabled = False
		End If

	End Sub

	Private Sub FrmConv_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		_scanner = New CodeScanner(_dteob, LabelCallback)
		If _scanner.CheckActiveSolution() Then
			''now feed form with a list of our matching file found
			Dim d As DictionaryEntry
			For Each d In _scanner._srcfiles
				FileCodeList.Items.Add(CStr(d.Key), True)
			Next
			' The convert button is enabled only when an active solution was found.
			btnStep2.Enabled = True
		Else
			LabelCallback.Text = "Sorry, there is no active solution"
		End If

	End Sub

	Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
		Me.Close()
	End Sub

End Class

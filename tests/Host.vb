' Helpers for the tests: sample copies, and the add-in loaded into the Visual Studio stand-in.
Imports System.IO
Imports System.Windows.Forms
Imports C1CommandConverter
Imports DevEnv

Imports Extensibility

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestHost

    Public Const CommandName As String = "C1CommandConverter.Connect.C1CommandConverter"

    ''' <summary>A fresh copy of samples/name; returns its folder.</summary>
    Public Function CopySample(ByVal name As String) As String
        Dim target As String = Path.Combine(Path.GetTempPath(), "c1conv-" + Guid.NewGuid().ToString("N"))
        Dim source As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "samples", name)
        For Each file As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim copy As String = Path.Combine(target, file.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            IO.File.Copy(file, copy)
        Next
        Return target
    End Function

    ''' <summary>The add-in, created as the stand-in creates it, and connected in that mode.</summary>
    Public Function Connect(ByVal dte As Dte, ByVal mode As ext_ConnectMode) As Connect
        Dim addIn As Connect = CType(CreateObject("C1CommandConverter.Connect"), Connect)
        addIn.OnConnection(dte.Face, mode, New DevEnv.AddIn("C1CommandConverter.Connect").Face, Nothing)
        Return addIn
    End Function

    ''' <summary>
    ''' Runs the command through Exec; while its dialog is shown, action gets the dialog. The
    ''' dialog is closed afterwards if it is still open. Returns Exec's handled, and whether a
    ''' dialog was shown and whether the action left it open.
    ''' </summary>
    Public Function Exec(ByVal addIn As Connect, ByVal name As String, ByVal opt As EnvDTE.vsCommandExecOption, ByVal action As Action(Of Form), Optional ByRef shown As Boolean = False, Optional ByRef leftOpen As Boolean = False) As Boolean
        Dim dialog As Form = Nothing
        Dim wasShown, open As Boolean
        Dim onIdle As EventHandler = Sub(sender, e)
                                         If dialog Is Nothing Then
                                             For Each f As Form In Application.OpenForms
                                                 If TypeOf f Is FrmConv And f.Visible Then dialog = f
                                             Next
                                             If dialog Is Nothing Then Return
                                             wasShown = True
                                             If action IsNot Nothing Then action(dialog)
                                         ElseIf dialog.Visible Then
                                             open = True
                                             dialog.Close()
                                         End If
                                     End Sub
        AddHandler Application.Idle, onIdle
        Dim handled As Boolean
        Try
            addIn.Exec(name, opt, Nothing, Nothing, handled)
        Finally
            RemoveHandler Application.Idle, onIdle
        End Try
        shown = wasShown
        leftOpen = open
        Return handled
    End Function

    Public Function Find(Of T As Control)(ByVal dialog As Form, ByVal name As String) As T
        Return CType(dialog.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Opens the project, checks Save and the backup box as told, unchecks the named files, clicks
    ''' Convert, and returns the status text and whether Convert stayed enabled.
    ''' </summary>
    Public Function Convert(ByVal projectFile As String, ByVal save As Boolean, ByVal backup As Boolean, ByVal ParamArray unchecked() As String) As String
        Dim dte As New Dte(projectFile)
        Dim status As String = Nothing
        Exec(Connect(dte, ext_ConnectMode.ext_cm_AfterStartup), CommandName, EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault,
             Sub(dialog)
                 Find(Of CheckBox)(dialog, "chkSave").Checked = save
                 Find(Of CheckBox)(dialog, "chkBackup").Checked = backup
                 Dim list As CheckedListBox = Find(Of CheckedListBox)(dialog, "FileCodeList")
                 For Each file As String In unchecked
                     list.SetItemChecked(list.Items.IndexOf(file), False)
                 Next
                 Find(Of Button)(dialog, "btnStep2").PerformClick()
                 status = Find(Of Label)(dialog, "LabelCallback").Text + If(Find(Of Button)(dialog, "btnStep2").Enabled, " (Convert enabled)", "")
             End Sub)
        Return status
    End Function

End Module

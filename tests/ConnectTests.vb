Imports System.IO
Imports System.Windows.Forms
Imports DevEnv
Imports EnvDTE
Imports Extensibility
Imports Xunit

Public Class ConnectTests

    <Fact>
    Public Sub UISetupPutsTheCommandFirstOnTheToolsBarOnce()
        Dim host As New DevEnv.Dte(Nothing)
        Dim tools As CommandBar = host.CommandBars.Item("Tools")
        ' UI setup runs twice on the same host, so a repeated setup must neither register a second
        ' command nor add a second control. The caption list expects the converter first, then the
        ' two controls the host starts with.
        For setup As Integer = 1 To 2
            TestHost.Connect(host, ext_ConnectMode.ext_cm_UISetup)
            Assert.Equal({CommandName}, host.CommandSet.List.Select(Function(c) c.Name))
            Assert.Equal({"Convert to C1Command...", "External Tools...", "Options..."}, tools.Controls.Select(Function(c) c.Caption))
        Next
    End Sub

    <Fact>
    Public Sub OtherConnectModesRegisterNothing()
        Dim host As New DevEnv.Dte(Nothing)
        ' After startup, the command set stays empty and the Tools bar keeps its two starting
        ' controls, so only ext_cm_UISetup may add anything.
        TestHost.Connect(host, ext_ConnectMode.ext_cm_AfterStartup)
        Assert.Empty(host.CommandSet.List)
        Assert.Equal(2, host.CommandBars.Item("Tools").Controls.Count)
    End Sub

    <Fact>
    Public Sub QueryStatusEnablesOnlyItsCommand()
        Dim addIn As C1CommandConverter.Connect = TestHost.Connect(New DevEnv.Dte(Nothing), ext_ConnectMode.ext_cm_UISetup)
        Dim status As vsCommandStatus
        ' status is passed ByRef and reused. The second assertion therefore holds only if
        ' QueryStatus overwrites it with Unsupported for a name that is not the add-in's own,
        ' rather than leaving Enabled Or Supported from the first call.
        addIn.QueryStatus(CommandName, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusEnabled Or vsCommandStatus.vsCommandStatusSupported, status)
        addIn.QueryStatus("Tools.Options", vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusUnsupported, status)
    End Sub

    <Fact>
    Public Sub ExecShowsTheDialogOnlyForItsCommandAndDefaultOption()
        Dim addIn As C1CommandConverter.Connect = TestHost.Connect(New DevEnv.Dte(Nothing), ext_ConnectMode.ext_cm_UISetup)
        Dim shown As Boolean
        ' The helper sets shown afresh on every call. Only the add-in's own name with DoDefault
        ' reports handled and opens the dialog; the PromptUser option returns False with no
        ' dialog. With no action given, the helper closes the dialog on the idle after it finds
        ' it.
        Assert.True(Exec(addIn, CommandName, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, shown))
        Assert.True(shown)
        Assert.False(Exec(addIn, "Tools.Options", vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, shown))
        Assert.False(shown)
        Assert.False(Exec(addIn, CommandName, vsCommandExecOption.vsCommandExecOptionPromptUser, Nothing, shown))
        Assert.False(shown)
    End Sub

    <Fact>
    Public Sub DialogListsTheProjectsCodeFilesChecked()
        ' CopySample gives a fresh temporary copy, so the sample in the output folder stays
        ' untouched. The command runs after startup, which shows that Exec needs no earlier UI
        ' setup.
        Dim host As New DevEnv.Dte(Path.Combine(CopySample("VbApp"), "VbApp.vbproj"))
        Dim files() As String = Nothing
        Dim checkedCount As Integer
        Dim enabled As Boolean
        Exec(TestHost.Connect(host, ext_ConnectMode.ext_cm_AfterStartup), CommandName, vsCommandExecOption.vsCommandExecOptionDoDefault,
             Sub(dialog)
                 Dim list As CheckedListBox = Find(Of CheckedListBox)(dialog, "FileCodeList")
                 ' The items are sorted so that their listing order does not matter. Files under
                 ' Forms are expected with a backslash, just as their Compile Include values
                 ' appear in the project file.
                 files = list.Items.Cast(Of String)().OrderBy(Function(f) f).ToArray()
                 checkedCount = list.CheckedItems.Count
                 enabled = Find(Of Button)(dialog, "btnStep2").Enabled
             End Sub)
        Assert.Equal({"Form1.vb", "Forms\Form2.vb", "Forms\ToolForm.vb"}, files)
        Assert.Equal(3, checkedCount)
        Assert.True(enabled)
    End Sub

    <Fact>
    Public Sub DialogWithoutSolutionSaysSoAndExitClosesIt()
        Dim text As String = Nothing
        Dim enabled, shown, leftOpen As Boolean
        ' With no project, LabelCallback carries the message and btnStep2 is disabled. Clicking
        ' btnExit inside the action closes the dialog, so the next idle finds it hidden and
        ' leftOpen stays False.
        Exec(TestHost.Connect(New DevEnv.Dte(Nothing), ext_ConnectMode.ext_cm_AfterStartup), CommandName, vsCommandExecOption.vsCommandExecOptionDoDefault,
             Sub(dialog)
                 text = Find(Of Label)(dialog, "LabelCallback").Text
                 enabled = Find(Of Button)(dialog, "btnStep2").Enabled
                 Find(Of Button)(dialog, "btnExit").PerformClick()
             End Sub, shown, leftOpen)
        Assert.Equal("Sorry, there is no active solution", text)
        Assert.False(enabled)
        Assert.False(leftOpen)
    End Sub

End Class

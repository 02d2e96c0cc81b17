' Rewrites the Windows Forms menus, context menus, toolbars and toolbar buttons in the active
' project's source files into C1.Win.C1Command types by editing code text in place through the
' EnvDTE automation model. CheckActiveSolution must run before StartScan, because it picks the
' project, sets the language flag and collects the source files that StartScan walks. For each
' Form or UserControl class, members are visited in code-model order: field declarations fill the
' TreeStorage of MenuElements and gain new fields, then InitializeComponent is rewritten line by
' line using that tree, and finally the Click handler signatures are changed. Per-file state is
' reset between files, and _cmdHolder records how far the command holder's declaration, creation,
' properties and EndInit have been written. Progress text goes to a Label through Callback.
Imports System.Windows.Forms
Imports EnvDTE
Imports VSLangProj

Public Class CodeScanner

    ''' <summary>
    ''' First project of the active solution, chosen in CheckActiveSolution; StartScan reads its
    ''' path, references and Save from here.
    ''' </summary>
    Private _curproj As Project
    ''' <summary>
    ''' Source files to convert: the key is the path relative to the project (folder prefix plus
    ''' file name) and the value is the ProjectItem.
    ''' </summary>
    Public _srcfiles As Hashtable
    Private _dteob As _DTE
    ''' <summary>
    ''' Name of the MainMenu field in the current file, or the sentinel "none" that
    ''' ProcessAddToControls and ProcessHolderEndInit test for.
    ''' </summary>
    Private _mainmenu As String

    ''' <summary>
    ''' Name of the most recently declared ToolBar field; ToolBarButton fields declared after it
    ''' take it as their Parent.
    ''' </summary>
    Private _toolbar As String
    ''' <summary>
    ''' Name of the last ImageList field seen; empty when the file has none.
    ''' </summary>
    Private _imagelist As String
    Private _toolbarimages As Boolean 'toolbar's deleted ImageList line named _imagelist
    ''' <summary>
    ''' Command holder field name: the existing one found by FindHolder, or "CommandHolder" when one
    ''' has to be added.
    ''' </summary>
    Private _holder As String
    Private _holderPoint As EditPoint
    ''' <summary>
    ''' Per-file list of menu and toolbar elements, filled from the declarations and read while
    ''' InitializeComponent is rewritten.
    ''' </summary>
    Private _tree As TreeStorage
    ''' <summary>
    ''' Progress of the command holder through HolderEnum; the Process*, Change* and Add* routines
    ''' each act only in the states they expect.
    ''' </summary>
    Private _cmdHolder As HolderEnum

    ''' <summary>
    ''' Must be a Label, because Callback casts it to one to show progress.
    ''' </summary>
    Private _callback As Control
    Private _curfile As String
    ''' <summary>
    ''' Backup folder beside the project file, and the backup path of the file now being processed.
    ''' </summary>
    Private _bakdir As String
    Private _bakname As String
    Private _saveBackup As Boolean

    ''' <summary>
    ''' True for Visual Basic projects; it selects the token set in TuneLanguage and the VB or C#
    ''' text each writer emits.
    ''' </summary>
    Private _vbnet As Boolean
    ''' <summary>
    ''' Language tokens: the member prefix ("Me." or "this."), the statement terminator ("" or ";")
    ''' and the assignment-with-New text used in line matching.
    ''' </summary>
    Friend _this As String
    Friend _sm As String
    Private _new As String

    ''' <summary>
    ''' C# Click handler method names collected by ChangeMenuItem, whose signatures
    ''' ProcessHandlesClick later rewrites.
    ''' </summary>
    Private _hclick As ArrayList
    ''' <summary>
    ''' Indent level for statements inside InitializeComponent; field declarations are written one
    ''' level less.
    ''' </summary>
    Friend _indent As Integer
    ''' <summary>
    ''' True once the main menu was added to an existing Controls.AddRange list, so
    ''' ProcessHolderEndInit does not add a second one.
    ''' </summary>
    Private _mainadded As Boolean 'main menu already added to Controls collection

    ''' <summary>
    ''' Folder prefix while ScanProjectItems recurses, such as "Forms\" inside a folder named Forms.
    ''' </summary>
    Private _subfolder As String


#Region "  Public methods"

    ''' <summary>
    ''' The holder state starts at hNone and the tree belongs to this scanner; nothing is read from
    ''' the project until CheckActiveSolution.
    ''' </summary>
    Public Sub New(ByVal dteob As _DTE, ByVal ctr As Control)
        _dteob = dteob
        _cmdHolder = HolderEnum.hNone
        _tree = New TreeStorage(Me)
        _callback = ctr
    End Sub

    ''' <summary>
    ''' Returns False when no project is selected; otherwise it rebuilds the source file list and
    ''' returns True.
    ''' </summary>
    Public Function CheckActiveSolution() As Boolean
        ' ActiveSolutionProjects is returned as an object, so it is cast to Array to get its
        ' length.
        Dim l As Integer = (CType(_dteob.ActiveSolutionProjects, Array)).Length()
        If l = 0 Then
            Return False
        End If
        ' hack
        _curproj = _dteob.ActiveSolutionProjects(0)

        ' The language flag comes only from comparing the project's Kind with this GUID string.
        _vbnet = (_curproj.Kind = "{F184B08F-C81C-45F6-A57F-5ABD9991F28F}")

        ' A new table each call, so calling again rescans the project from scratch.
        _srcfiles = New Hashtable()
        _subfolder = ""
        ScanProjectItems(_curproj.ProjectItems)
        Return True
    End Function

    ''' <summary>
    ''' Items with a code model count as source files, except any whose name contains
    ''' "AssemblyInfo". Items without one but with children are treated as folders and searched
    ''' recursively. Hashtable.Add throws on a repeated key.
    ''' </summary>
    Private Sub ScanProjectItems(ByVal collection As ProjectItems)
        Dim pi As ProjectItem
        For Each pi In collection
            If Not pi.FileCodeModel Is Nothing Then
                If pi.Name.IndexOf("AssemblyInfo") < 0 Then
                    _srcfiles.Add(_subfolder + pi.Name, pi)
                End If
            ElseIf pi.ProjectItems.Count > 0 Then
                ' Saves the prefix and restores it after recursing, so siblings keep their own
                ' path: "Main.vb" inside folder "Forms" gets the key "Forms\Main.vb".
                Dim parent As String = _subfolder
                _subfolder = _subfolder + pi.Name + "\"
                ScanProjectItems(pi.ProjectItems)
                _subfolder = parent
            End If
        Next pi
    End Sub

    ''' <summary>
    ''' Converts every collected file. It returns False and stops at the first file open in the view
    ''' given by the GUID, leaving files already processed changed. saveBackup copies each class's
    ''' text before it is edited, and saveAfter saves the project at the end.
    ''' </summary>
    Public Function StartScan(ByVal saveBackup As Boolean, ByVal saveAfter As Boolean) As Boolean
        TuneLanguage()
        _saveBackup = saveBackup
        _bakdir = _curproj.FullName
        ' Cuts the project file name off its full path, so "Proj\App.vbproj" gives a backup folder
        ' of "Proj\Backup".
        Dim s As String = _bakdir.Substring(0, _bakdir.LastIndexOf("\"))
        _bakdir = s + "\Backup"
        If Not System.IO.Directory.Exists(_bakdir) Then
            System.IO.Directory.CreateDirectory(_bakdir)
        End If

        ' The assembly reference is added once, before any file is edited.
        AddReference()

        Dim pair As DictionaryEntry
        Dim pi As ProjectItem
        Dim path As String
        ' Hashtable enumeration order is not defined, so files are not processed in any set order.
        For Each pair In _srcfiles
            pi = CType(pair.Value, ProjectItem)
            If (pi.IsOpen("{7651A702-06E5-11D1-8EBD-00A0C90F26EA}")) Then
                Callback(pi.Name + " is opened in design mode. Prease close it and start again.")
                Return False
            End If
            _curfile = pi.Name
            ' The backup path mirrors the file's relative key, such as "Backup\Forms\Main.vb", and
            ' its folder is created first.
            _bakname = _bakdir + "\" + CType(pair.Key, String)
            path = _bakname.Substring(0, _bakname.LastIndexOf("\"))
            If Not System.IO.Directory.Exists(path) Then
                System.IO.Directory.CreateDirectory(path)
            End If
            ' Menu, toolbar and holder state belongs to one file, so it is cleared before each
            ' file's code model is walked.
            ResetVar()
            ListEl(pi.FileCodeModel.CodeElements)
        Next pair

        If saveAfter Then
            _curproj.Save("")
        End If

        Return True
    End Function

#End Region

#Region "  private methods"

    ''' <summary>
    ''' Restores the per-file defaults. _holder is not reset here, because ListEl sets it again for
    ''' each Form or UserControl class it finds.
    ''' </summary>
    Private Sub ResetVar()
        _mainmenu = "none"
        _toolbar = ""
        _imagelist = ""
        _toolbarimages = False
        _tree.Clear()
        _mainadded = False
        _cmdHolder = HolderEnum.hNone
    End Sub

    ''' <summary>
    ''' Sets the tokens used to match and build code text for the project language. _hclick is
    ''' created only for C#, where "+=" event wiring is what fills it.
    ''' </summary>
    Private Sub TuneLanguage()
        If _vbnet Then
            _this = "Me."
            _sm = ""
            _new = " = New"
            _indent = 2
        Else
            _this = "this."
            _sm = ";"
            _new = " = new"
            _hclick = New ArrayList()
            _indent = 3
        End If
    End Sub

    ''' <summary>
    ''' Writes the whole document from start to end into _bakname, replacing any earlier copy. As a
    ''' side effect it moves pt to the start of the document.
    ''' </summary>
    Private Sub SaveBackupCopy(ByVal pt As EditPoint)
        Callback("Saving backup copy")

        pt.StartOfDocument()
        Dim ep As EditPoint = pt.CreateEditPoint()
        ep.EndOfDocument()
        Dim sw As New System.IO.StreamWriter(_bakname)
        sw.Write(pt.GetText(ep))
        sw.Flush()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Adds the C1.Win.C1Command.dll reference through the VSProject model of the current project.
    ''' </summary>
    Private Sub AddReference()
        Dim vspr As VSProject = CType(_curproj.Object, VSProject)
        Dim vsrefs As References = vspr.References
        vsrefs.Add("C1.Win.C1Command.dll")
    End Sub

    ''' <summary>
    ''' Walks code elements recursively: namespaces are descended, only classes derived from Form or
    ''' UserControl are converted, and within them variables and InitializeComponent are handled in
    ''' member order.
    ''' </summary>
    Private Sub ListEl(ByVal coll As CodeElements)
        Dim el As CodeElement
        For Each el In coll
            Callback("Element " + el.Name)

            Select Case el.Kind
                Case vsCMElement.vsCMElementClass
                    Dim cc As CodeClass = CType(el, CodeClass)
                    If cc.IsDerivedFrom("System.Windows.Forms.Form") Or cc.IsDerivedFrom("System.Windows.Forms.UserControl") Then
                        Dim ptd As EditPoint = cc.StartPoint.CreateEditPoint()
                        ' FindText searches from the class start to the end of the document. A
                        ' match means a holder already exists, so its name is read and nothing new
                        ' is declared or created for it.
                        If FindText(ptd, "C1CommandHolder") Then
                            _cmdHolder = HolderEnum.hExists
                            FindHolder(ptd)
                        Else
                            _holder = "CommandHolder"
                        End If
                        ' The backup is taken here, before any member of the class is edited.
                        If _saveBackup Then SaveBackupCopy(ptd)

                        ' Members first, then handlers: the Handles and += rewrites rely on the
                        ' cmd_ names and _hclick entries written while the members are processed.
                        ListEl(cc.Members)
                        ProcessHandlesClick(ptd)
                    End If
                Case vsCMElement.vsCMElementNamespace
                    ListEl(CType(el, CodeNamespace).Members)
                Case vsCMElement.vsCMElementVariable
                    Dim cv As CodeVariable = CType(el, CodeVariable)
                    Callback(cv.Name)
                    Dim ptd As EditPoint = cv.StartPoint.CreateEditPoint()
                    ' Editing starts at line start so that replacements cover the whole
                    ' declaration line.
                    ptd.StartOfLine()
                    ProcessVariable(ptd, cv)
                Case vsCMElement.vsCMElementFunction
                    Dim cf As CodeFunction = CType(el, CodeFunction)
                    Callback(cf.Name)
                    ' InitializeComponent is the only method that is rewritten; every other
                    ' function is skipped.
                    If cf.Name = "InitializeComponent" Then
                        Dim ptd As EditPoint = cf.StartPoint.CreateEditPoint()
                        ptd.StartOfLine()
                        ProcessInitialize(ptd, cf)
                    End If
            End Select
        Next el
    End Sub

    ''' <summary>
    ''' Keys on the type name from ".Forms." on, so "System.Windows.Forms.MenuItem" becomes
    ''' ".Forms.MenuItem". Types outside that namespace are ignored, and an ImageList is only
    ''' remembered, not rewritten.
    ''' </summary>
    Private Sub ProcessVariable(ByRef pt As EditPoint, ByVal cv As CodeVariable)
        Dim s As String = cv.Type.AsString
        Dim i As Integer = s.IndexOf(".Forms.")
        If i < 0 Then
            Return
        Else
            s = s.Substring(i)
            Select Case s
                Case ".Forms.MainMenu"
                    ProcessMainMenuDecl(pt, cv)
                Case ".Forms.MenuItem"
                    ProcessMenuItemDecl(pt, cv)
                Case ".Forms.ContextMenu"
                    ProcessContextMenuDecl(pt, cv)
                Case ".Forms.ToolBar"
                    ProcessToolBarDecl(pt, cv)
                Case ".Forms.ToolBarButton"
                    ProcessToolBtnDecl(pt, cv)
                Case ".Forms.ImageList"
                    _imagelist = cv.Name
                Case Else
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Rewrites InitializeComponent one line at a time until the end point. Checks are tried in
    ''' order and the first match wins. ScanPropsLine and the Change* routines can move ptd across
    ''' several lines. pt is set to the function's end on return.
    ''' </summary>
    Private Sub ProcessInitialize(ByRef pt As EditPoint, ByVal cf As CodeFunction)
        Dim ptd As EditPoint = cf.StartPoint.CreateEditPoint()
        Dim ptf As EditPoint = cf.EndPoint.CreateEditPoint()
        While ptd.LessThan(ptf)
            ptd.StartOfLine()
            ' With a main menu named mainMenu1 in VB this looks for "mainMenu1 = New"; with no
            ' main menu the text begins with "none".
            If FindLineText(ptd, _mainmenu + _new) Then
                ProcessMainMenuConstr(ptd)
            ElseIf FindLineText(ptd, _new + " System.Windows.Forms.MenuItem") Then
                ProcessMenuItemConstr(ptd)
            ElseIf FindLineText(ptd, _new + " System.Windows.Forms.ContextMenu()") Then
                ProcessContextMenuConstr(ptd)
            ElseIf FindLineText(ptd, _new + " System.Windows.Forms.ToolBar()") Then
                ProcessToolBarConstr(ptd)
            ElseIf FindLineText(ptd, _new + " System.Windows.Forms.ToolBarButton") Then
                ProcessToolBtnConstr(ptd)
            ElseIf FindLineText(ptd, _this + "Controls.AddRange") Then
                ProcessAddToControls(ptd)
            ElseIf FindLineText(ptd, _this + "Menu =") Then
                ProcessHolderEndInit(ptd)
            ElseIf FindLineText(ptd, _this + "ResumeLayout(") And _cmdHolder = HolderEnum.hProps Then
                ' No "Menu =" line has written EndInit: it goes on a new line before ResumeLayout.
                ptd.Insert(vbCrLf)
                ' Insert leaves ptd at the start of the ResumeLayout line, so LineUp returns to
                ' the empty line just made. ProcessHolderEndInit then moves the state to hEndInit,
                ' so ResumeLayout is not matched again on the next pass.
                ptd.LineUp(1)
                ProcessHolderEndInit(ptd)
            Else
                ' Any other line may be the first property line of a known element.
                ScanPropsLine(ptd, ptf)
            End If
            ptd.LineDown(1)
        End While
        pt = ptf
    End Sub

    ''' <summary>
    ''' Handles a run of property lines that all start with the same object name, stopping at an
    ''' empty name, a different name, or a name missing from the tree. oldname starts as Nothing,
    ''' which VB compares as an empty string, so the first line always passes.
    ''' </summary>
    Private Sub ScanPropsLine(ByRef StartPt As EditPoint, ByVal EndPt As EditPoint)
        Dim name, oldname As String
        Dim kind As VarClassEnum

        While StartPt.LessThan(EndPt)
            StartPt.StartOfLine()

            name = FindName(StartPt)
            If name = "" Then
                Exit While
            End If

            If oldname > "" And oldname <> name Then
                Exit While
            End If

            kind = GetKind(name)
            If kind = VarClassEnum.vcNone Then
                ' A control outside the tree may be given a context menu, such as
                ' "Me.textBox1.ContextMenu = Me.contextMenu1"; only that line is rewritten.
                If FindLineText(StartPt, name + ".ContextMenu = " + _this) Then
                    ReplaceContextMenu(StartPt, name)
                End If
                Exit While
            End If

            oldname = name

            Select Case kind
                Case VarClassEnum.vcMainMenu
                    ChangeMainMenu(StartPt, name)
                Case VarClassEnum.vcSubMenu
                    ChangeSubMenu(StartPt, name)
                Case VarClassEnum.vcMenuItem
                    ChangeMenuItem(StartPt, name)
                Case VarClassEnum.vcContextMenu
                    ChangeContextMenu(StartPt, name)
                Case VarClassEnum.vcToolBar
                    ChangeToolBar(StartPt, name)
                Case VarClassEnum.vcToolBtn
                    ChangeToolBtn(StartPt, name)
            End Select

            StartPt.LineDown(1)
        End While
    End Sub

    ''' <summary>
    ''' Reads the items listed in name.MenuItems.AddRange and records name as their parent, adding
    ''' items the tree lacks as vcMenuItem. "{Me.menuItem1, Me.menuItem2}" gives "menuItem1" and
    ''' "menuItem2", with the "Me." prefix cut by length.
    ''' </summary>
    Private Sub ScanMenuAddRange(ByVal pt As EditPoint, ByVal name As String)
        Dim ptf As EditPoint = pt.CreateEditPoint()
        Dim edf As EditPoint
        FindBrace(ptf, edf, name)

        Dim ob As Integer, cb As Integer
        Dim s As String = ptf.GetText(edf)
        ob = s.IndexOf("{")
        cb = s.IndexOf("}")

        ' Text between the first "{" and the first "}", split on commas; each piece is trimmed
        ' before the prefix is removed.
        Dim ar() As String = s.Substring(ob + 1, cb - ob - 1).Trim().Split(","c)

        Dim i As Integer
        Dim el As MenuElement
        Dim line As String
        Dim at As Integer
        Dim ed As EditPoint
        Dim tr As TextRanges
        For i = 0 To ar.Length - 1
            Dim itemName As String
            itemName = ar(i).Trim().Substring(_this.Length)
            el = _tree.FindByName(itemName)
            If el Is Nothing Then
                el = New MenuElement()
                el.Name = itemName
                el.Kind = VarClassEnum.vcMenuItem
                el.Parent = name
                _tree.Add(el)
            Else
                el.Parent = name
            End If

            ' locate .Index property
            ptf = pt.CreateEditPoint()
            ' Searches from pt to the end of the document. "Me.menuItem2.Index = 1" leaves " 1"
            ' after the 8 characters of ".Index =", and Integer.Parse accepts the leading space,
            ' giving 1. In C# the trailing ";" is cut off first.
            If ptf.FindPattern(_this + itemName + ".Index =", 0, ed, tr) Then
                line = GetLineText(ptf)
                at = line.IndexOf(".Index =")
                line = line.Substring(at + 8)
                If Not _vbnet Then
                    line = line.Substring(0, line.Length - 1)
                End If
                el.Index = Integer.Parse(line)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' In VB, scans every line with ") Handles " and, for menu items and toolbar buttons, changes
    ''' System.EventArgs to ClickEventArgs in that declaration. In C#, the handlers recorded in
    ''' _hclick have their signatures replaced across the whole document.
    ''' </summary>
    Private Sub ProcessHandlesClick(ByVal pt As EditPoint)
        Dim ptd As EditPoint = pt.CreateEditPoint()
        ptd.StartOfDocument()
        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfDocument()

        Callback("Event handlers")

        Dim name As String
        Dim objkind As VarClassEnum
        Dim hpt As EditPoint, handler As String
        If _vbnet Then
            While ptd.LessThan(ptf)
                ptd.StartOfLine()
                ' FindPattern can move ptd forward to a later line; when nothing is found ptd
                ' stays where it is and LineDown moves on.
                If (ptd.FindPattern(") Handles ")) Then
                    name = FindHandlesName(ptd)
                    If name <> "" Then
                        ' ProcessMenuItemConstr renamed "menuItem1.Click" to "cmd_menuItem1.Click"
                        ' in Handles clauses, so "cmd_menuItem1" is looked up as "menuItem1".
                        If name.Length >= 4 AndAlso name.Substring(0, 4) = "cmd_" Then name = name.Substring(4)
                        objkind = GetKind(name)
                        If objkind = VarClassEnum.vcMenuItem Or objkind = VarClassEnum.vcToolBtn Then
                            hpt = ptd.CreateEditPoint()
                            ptd.StartOfLine()
                            hpt.EndOfLine()
                            hpt.CharLeft(1)
                            ' Follows lines ending in the "_" continuation so that hpt reaches the
                            ' end of the whole declaration and the replacement stays inside it.
                            While (GetLineText(hpt).EndsWith("_"))
                                hpt.LineDown()
                                hpt.EndOfLine()
                                hpt.CharLeft()
                            End While
                            hpt.EndOfLine()
                            ptd.FindPattern("System.EventArgs")
                            ptd.ReplacePattern(hpt, "System.EventArgs", "C1.Win.C1Command.ClickEventArgs", 0)
                        End If
                    End If
                End If
                ptd.LineDown()
            End While
        Else
            Dim tmp As EditPoint
            For Each handler In _hclick
                tmp = ptd.CreateEditPoint()
                ' Replaces the exact C# signature text, such as "menuItem1_Click(object sender,
                ' System.EventArgs e)", from the document start to its end.
                tmp.ReplacePattern(ptf, handler + "(object sender, System.EventArgs e)", handler + "(object sender, C1.Win.C1Command.ClickEventArgs e)", 0)
            Next
        End If
    End Sub

#Region "  Process main menu"

    ''' <summary>
    ''' Switches the declaration type, records the main menu name and a top-level element, reads the
    ''' children from its AddRange, and declares the holder if this is the first converted control.
    ''' </summary>
    Private Sub ProcessMainMenuDecl(ByRef pt As EditPoint, ByVal cv As CodeVariable)
        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfLine()
        pt.ReplacePattern(ptf, "System.Windows.Forms.MainMenu", "C1.Win.C1Command.C1MainMenu", 0)
        _mainmenu = cv.Name

        Dim el As New MenuElement()
        el.Name = cv.Name
        el.Kind = VarClassEnum.vcMainMenu
        el.Parent = "Form"
        _tree.Add(el)

        ' The ".MenuItems.Add" search also matches AddRange, and it runs from the declaration to
        ' the end of the document.
        If FindText(pt, _this + _mainmenu + ".MenuItems.Add") Then
            ScanMenuAddRange(pt, _mainmenu)
        End If
        ProcessCmdHolderDecl(pt)
    End Sub

    ''' <summary>
    ''' Switches the constructor type, then creates the holder right after it if it has been
    ''' declared but not yet created.
    ''' </summary>
    Private Sub ProcessMainMenuConstr(ByRef pt As EditPoint)
        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfLine()
        pt.ReplacePattern(ptf, "System.Windows.Forms.MainMenu", "C1.Win.C1Command.C1MainMenu", 0)
        ProcessCmdHolderConstr(pt)
    End Sub

    ''' <summary>
    ''' Replaces the current line, through the line with the next "}", by a CommandHolder assignment
    ''' such as "Me.mainMenu1.CommandHolder = Me.CommandHolder". It then adds one CommandLinks.Add
    ''' per child in Index order, followed by Dock, Name and Text, and the holder's property block.
    ''' </summary>
    Private Sub ChangeMainMenu(ByRef StartPt As EditPoint, ByVal name As String)
        Dim ptf As EditPoint = StartPt.CreateEditPoint()
        ptf.FindPattern("}")
        ptf.EndOfLine()
        StartPt.ReplaceText(ptf, _this + name + ".CommandHolder = " + _this + _holder + _sm, vsEPReplaceTextOptions.vsEPReplaceTextAutoformat)
        StartPt.EndOfLine()

        Dim el As MenuElement
        Dim i As Integer

        ' Sorting groups elements by Parent and orders each group by Index, so the links follow
        ' the original menu order.
        _tree.SortTree()
        For i = 0 To _tree.Count - 1
            el = CType(_tree(i), MenuElement)
            If el.Parent = name Then
                StartPt.Insert(vbCrLf)
                StartPt.Indent(Nothing, _indent)
                StartPt.Insert(_this + name + ".CommandLinks.Add(" + _this + el.Name + ")" + _sm)
            End If
        Next i
        StartPt.Insert(vbCrLf)
        StartPt.Indent(Nothing, _indent)
        StartPt.Insert(_this + name + ".Dock = System.Windows.Forms.DockStyle.Top" + _sm + vbCrLf)
        StartPt.Indent(Nothing, _indent)
        StartPt.Insert(_this + name + ".Name = " + Quoted(name) + _sm + vbCrLf)
        StartPt.Indent(Nothing, _indent)
        StartPt.Insert(_this + name + ".Text = " + Quoted(name) + _sm)

        AddCommandHolder(StartPt)
    End Sub

    ''' <summary>
    ''' Appends the main menu inside an existing Controls list: "{Me.button1}" becomes
    ''' "{Me.button1,Me.mainMenu1}". FindPattern stops at the "}", so the text goes in just before
    ''' it.
    ''' </summary>
    Private Sub ProcessAddToControls(ByRef StartPt As EditPoint)
        If _mainmenu = "none" Then Return

        StartPt.FindPattern("}")

        StartPt.Insert("," + _this + _mainmenu)

        _mainadded = True
    End Sub

#End Region

#Region "  Process submenu items"

    ''' <summary>
    ''' Picks one of three forms from the text after the declaration. An item with its own
    ''' MenuItems.Add becomes a submenu with a sub_ C1CommandMenu field, an item with a Click
    ''' reference gets a cmd_ C1Command field, and any other item becomes a plain link. An item seen
    ''' in no AddRange gets Parent "Unknown", and when it is a plain link it also keeps Kind vcNone.
    ''' </summary>
    Private Sub ProcessMenuItemDecl(ByRef pt As EditPoint, ByVal cv As CodeVariable)
        Dim newfound As Boolean = False
        Dim name As String = cv.Name

        Dim el As MenuElement = _tree.FindByName(name)
        If el Is Nothing Then
            el = New MenuElement()
            el.Parent = "Unknown"
            el.Name = name
            newfound = True
        End If

        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfLine()
        pt.ReplacePattern(ptf, "System.Windows.Forms.MenuItem", "C1.Win.C1Command.C1CommandLink", 0)

        ' Searches from the declaration to the end of the document, not only the next line.
        If FindText(pt, _this + name + ".MenuItems.Add") Then
            ScanMenuAddRange(pt, name)
            el.Kind = VarClassEnum.vcSubMenu
            el.HasCommand = True

            pt.EndOfLine()
            pt.Insert(vbCrLf)
            pt.Indent(Nothing, _indent - 1)
            If _vbnet Then
                pt.Insert("Friend WithEvents sub_" + name + " As C1.Win.C1Command.C1CommandMenu")
            Else
                pt.Insert("private C1.Win.C1Command.C1CommandMenu sub_" + name + _sm)
            End If
            pt.EndOfLine()
        ElseIf Not FindText(pt, name + ".Click") Then
            el.HasCommand = False
        Else
            el.HasCommand = True
            el.Kind = VarClassEnum.vcMenuItem
            pt.EndOfLine()
            pt.Insert(vbCrLf)
            pt.Indent(Nothing, _indent - 1)
            If _vbnet Then
                pt.Insert("Friend WithEvents cmd_" + name + " As C1.Win.C1Command.C1Command")
            Else
                pt.Insert("private C1.Win.C1Command.C1Command cmd_" + name + _sm)
            End If
            pt.EndOfLine()
        End If

        ' Added only after the checks, so an item already in the tree from a parent's AddRange is
        ' updated in place rather than added twice.
        If newfound Then _tree.Add(el)
    End Sub

    ''' <summary>
    ''' Handles "Me.x = New ...MenuItem" lines: switches the type to C1CommandLink and creates the
    ''' sub_ menu or cmd_ command declared for the item on the next line.
    ''' </summary>
    Private Sub ProcessMenuItemConstr(ByRef pt As EditPoint)
        Dim name As String = FindName(pt)

        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfLine()
        Dim el As MenuElement = _tree.FindByName(name)

        pt.ReplacePattern(ptf, "System.Windows.Forms.MenuItem", "C1.Win.C1Command.C1CommandLink", 0)

        If FindText(pt, name + ".MenuItems.Add") Then
            pt.EndOfLine()
            pt.Insert(vbCrLf)
            pt.Indent(Nothing, _indent)
            If _vbnet Then
                pt.Insert("Me.sub_" + name + " = New C1.Win.C1Command.C1CommandMenu()")
            Else
                pt.Insert("this.sub_" + name + " = new C1.Win.C1Command.C1CommandMenu();")
            End If
            pt.EndOfLine()
        ElseIf el.HasCommand Then
            pt.EndOfLine()
            pt.Insert(vbCrLf)
            pt.Indent(Nothing, _indent)
            If _vbnet Then
                pt.Insert("Me.cmd_" + name + " = New C1.Win.C1Command.C1Command()")
            Else
                pt.Insert("this.cmd_" + name + " = new C1.Win.C1Command.C1Command();")
            End If
            pt.EndOfLine()

            ' In VB, every " x.Click" in the document becomes " cmd_x.Click", so Handles clauses
            ' point at the new command; ProcessHandlesClick strips that prefix again when it looks
            ' names up.
            If _vbnet Then
                ptf.StartOfDocument()
                Dim docEnd As EditPoint = ptf.CreateEditPoint()
                docEnd.EndOfDocument()
                ptf.ReplacePattern(docEnd, " " + name + ".Click", " cmd_" + name + ".Click", 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the submenu's own property lines. The Index line becomes a Command assignment to
    ''' sub_x, the MenuItems.Add block is replaced by one CommandLinks.Add per child in Index order,
    ''' and other lines are renamed to sub_x except Merge lines. It leaves StartPt on the block's
    ''' last line.
    ''' </summary>
    Private Sub ChangeSubMenu(ByRef StartPt As EditPoint, ByVal name As String)
        While True
            StartPt.StartOfLine()
            If FindName(StartPt) <> name Then
                StartPt.LineUp()
                Exit While
            End If

            If FindLineText(StartPt, ".Index =") Then
                Dim lineEnd As EditPoint = StartPt.CreateEditPoint()
                lineEnd.EndOfLine()
                StartPt.ReplaceText(lineEnd, _this + name + ".Command = " + _this + "sub_" + name + _sm, vsEPReplaceTextOptions.vsEPReplaceTextAutoformat)
                StartPt.LineDown()
            ElseIf FindLineText(StartPt, "MenuItems.Add") Then
                DeleteLine(StartPt, True)
                Dim el As MenuElement
                Dim i As Integer

                _tree.SortTree()
                For i = 0 To _tree.Count - 1
                    el = CType(_tree(i), MenuElement)
                    If el.Parent = name Then
                        If i > 0 Then StartPt.Indent(Nothing, _indent)
                        StartPt.Insert(_this + "sub_" + name + ".CommandLinks.Add(" + _this + el.Name + ")" + _sm + vbCrLf)
                    End If
                Next i
                StartPt.Indent(Nothing, _indent)
            Else
                Dim tmp As EditPoint = StartPt.CreateEditPoint()
                tmp.EndOfLine()
                If Not FindLineText(StartPt, ".Merge") Then
                    ' "Me.menuFile.Text = ..." becomes "Me.sub_menuFile.Text = ...", moving that
                    ' property onto the command menu.
                    StartPt.ReplacePattern(tmp, name, "sub_" + name, 0)
                End If
                StartPt.LineDown()
            End If
        End While
    End Sub

    ''' <summary>
    ''' Walks the item's own property lines and keeps the link only for ordering. With a command,
    ''' the Index line becomes a Command assignment and the remaining lines move to cmd_x. Without
    ''' one, Index and Visible are dropped. DeleteLine leaves the point on the next line, so those
    ''' branches skip LineDown.
    ''' </summary>
    Private Sub ChangeMenuItem(ByRef StartPt As EditPoint, ByVal name As String)
        Dim el As MenuElement = _tree.FindByName(name)
        Dim tmp As EditPoint
        Dim s As String

        While True
            StartPt.StartOfLine()
            If FindName(StartPt) <> name Then
                StartPt.LineUp()
                Exit While
            End If

            If FindLineText(StartPt, ".Index =") Then
                If el.HasCommand Then
                    tmp = StartPt.CreateEditPoint()
                    tmp.EndOfLine()
                    StartPt.ReplaceText(tmp, _this + name + ".Command = " + _this + "cmd_" + name + _sm, vsEPReplaceTextOptions.vsEPReplaceTextAutoformat)
                    StartPt.LineDown()
                Else
                    DeleteLine(StartPt, False)
                End If
            ElseIf FindLineText(StartPt, ".Click +=") Then
                ' The rename is limited to the text before ".Click +=", so the handler method
                ' name, which often contains the item name, is kept.
                tmp = StartPt.CreateEditPoint()
                tmp.FindPattern(".Click +=")
                StartPt.ReplacePattern(tmp, name, "cmd_" + name)
                tmp.EndOfLine()
                StartPt.StartOfLine()
                StartPt.ReplacePattern(tmp, "System.EventHandler", "C1.Win.C1Command.ClickEventHandler")
                ' "(this.menuItem1_Click);" has "(this." and everything from ")" removed, leaving
                ' "menuItem1_Click" to be recorded.
                StartPt.FindPattern("(" + _this)
                s = StartPt.GetText(tmp)
                s = s.Substring(1 + _this.Length())
                s = s.Substring(0, s.IndexOf(")"))
                _hclick.Add(s)
                StartPt.LineDown()
            ElseIf FindLineText(StartPt, ".DefaultItem") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".MdiList") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".OwnerDraw") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".RadioCheck") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".Visible") And Not el.HasCommand Then
                DeleteLine(StartPt, False)
            Else
                tmp = StartPt.CreateEditPoint()
                tmp.EndOfLine()
                If Not FindLineText(StartPt, ".Merge") And el.HasCommand Then
                    StartPt.ReplacePattern(tmp, name, "cmd_" + name)
                End If
                StartPt.LineDown()
            End If
        End While
    End Sub

    ''' <summary>
    ''' Same steps as the main menu declaration, but the context menu is not recorded in _mainmenu,
    ''' so it is never added to Controls.
    ''' </summary>
    Private Sub ProcessContextMenuDecl(ByRef pt As EditPoint, ByVal cv As CodeVariable)
        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfLine()
        pt.ReplacePattern(ptf, "System.Windows.Forms.ContextMenu", "C1.Win.C1Command.C1ContextMenu", 0)

        Dim el As New MenuElement()
        el.Name = cv.Name
        el.Kind = VarClassEnum.vcContextMenu
        el.Parent = "Form"
        _tree.Add(el)

        If FindText(pt, _this + cv.Name + ".MenuItems.Add") Then
            ScanMenuAddRange(pt, cv.Name)
        End If
        ProcessCmdHolderDecl(pt)
    End Sub

    Private Sub ProcessContextMenuConstr(ByRef pt As EditPoint)
        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfLine()
        pt.ReplacePattern(ptf, "System.Windows.Forms.ContextMenu", "C1.Win.C1Command.C1ContextMenu", 0)
        ProcessCmdHolderConstr(pt)
    End Sub

    ''' <summary>
    ''' When the current line is the AddRange, it is deleted through its "}" and replaced by one
    ''' CommandLinks.Add per child in Index order. The holder block then follows the next line.
    ''' </summary>
    Private Sub ChangeContextMenu(ByRef StartPt As EditPoint, ByVal name As String)
        If FindLineText(StartPt, "AddRange") Then
            DeleteLine(StartPt, True)
            Dim el As MenuElement
            Dim i As Integer

            _tree.SortTree()
            For i = 0 To _tree.Count - 1
                el = CType(_tree(i), MenuElement)
                If el.Parent = name Then
                    StartPt.Indent(Nothing, _indent)
                    StartPt.Insert(_this + name + ".CommandLinks.Add(" + _this + el.Name + ")" + _sm + vbCrLf)
                End If
            Next i
        End If
        StartPt.LineDown()
        StartPt.EndOfLine()

        AddCommandHolder(StartPt)
    End Sub

    ''' <summary>
    ''' Turns "Me.textBox1.ContextMenu = Me.contextMenu1" into
    ''' "Me.CommandHolder.SetC1ContextMenu(Me.textBox1,Me.contextMenu1)". The menu name is the text
    ''' after the first prefix found from the control name onward, and in C# the ";" is cut first.
    ''' </summary>
    Private Sub ReplaceContextMenu(ByRef pt As EditPoint, ByVal name As String)
        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfLine()
        pt.FindPattern(name)
        Dim s As String = pt.GetText(ptf)
        s = s.Substring(s.IndexOf(_this) + _this.Length())
        If Not _vbnet Then
            s = s.Substring(0, s.Length - 1)
        End If

        pt.StartOfLine()
        pt.Indent(Nothing, _indent)
        pt.ReplaceText(ptf, _this + _holder + ".SetC1ContextMenu(" + _this + name + "," + _this + s + ")" + _sm, vsEPReplaceTextOptions.vsEPReplaceTextAutoformat)
    End Sub

#End Region

#Region "  Process toolbar"

    ''' <summary>
    ''' Switches the type and records this toolbar as _toolbar, so that buttons declared afterwards
    ''' are linked to it.
    ''' </summary>
    Private Sub ProcessToolBarDecl(ByRef pt As EditPoint, ByVal cv As CodeVariable)
        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfLine()
        pt.ReplacePattern(ptf, "System.Windows.Forms.ToolBar", "C1.Win.C1Command.C1ToolBar", 0)
        _toolbar = cv.Name

        Dim el As New MenuElement()
        el.Name = cv.Name
        el.Kind = VarClassEnum.vcToolBar
        el.Parent = "Form"
        _tree.Add(el)

        ProcessCmdHolderDecl(pt)
    End Sub

    Private Sub ProcessToolBarConstr(ByRef pt As EditPoint)
        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfLine()
        pt.ReplacePattern(ptf, "System.Windows.Forms.ToolBar", "C1.Win.C1Command.C1ToolBar", 0)
        ProcessCmdHolderConstr(pt)
    End Sub

    ''' <summary>
    ''' Replaces the AddRange line, through its "}", with the CommandHolder assignment and one
    ''' CommandLinks.Add per button of this toolbar. It deletes the toolbar properties that are
    ''' listed here, adds Dock = Top, and writes the holder block.
    ''' </summary>
    Private Sub ChangeToolBar(ByRef StartPt As EditPoint, ByVal name As String)
        Dim ptf As EditPoint = StartPt.CreateEditPoint()
        ptf.FindPattern("}")
        ptf.EndOfLine()
        StartPt.ReplaceText(ptf, _this + name + ".CommandHolder = " + _this + _holder + _sm, vsEPReplaceTextOptions.vsEPReplaceTextAutoformat)
        StartPt.EndOfLine()

        Dim el As MenuElement
        Dim i As Integer

        _tree.SortTree()
        For i = 0 To _tree.Count - 1
            el = CType(_tree(i), MenuElement)
            If el.Kind = VarClassEnum.vcToolBtn And el.Parent = name Then
                StartPt.Insert(vbCrLf)
                StartPt.Indent(Nothing, _indent)
                StartPt.Insert(_this + name + ".CommandLinks.Add(" + _this + el.Name + ")" + _sm)
            End If
        Next i
        StartPt.LineDown(1)
        StartPt.StartOfLine()

        While True
            If FindName(StartPt) <> name Then
                StartPt.LineUp(1)
                Exit While
            End If

            If FindLineText(StartPt, ".Appearance") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".AutoSize") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".BorderStyle") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".Divider") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".DropDownArrows") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".ImageList") Then
                ' Checked before the line is deleted, so the holder can still take the ImageList
                ' after the toolbar's own assignment is gone.
                _toolbarimages = FindLineText(StartPt, _this + _imagelist)
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".ShowToolTips") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".TabIndex") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".TextAlign") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".Wrappable") Then
                DeleteLine(StartPt, False)
            Else
                StartPt.LineDown(1)
            End If
        End While

        StartPt.EndOfLine()
        StartPt.Insert(vbCrLf)
        StartPt.Indent(Nothing, _indent)
        StartPt.Insert(_this + name + ".Dock = System.Windows.Forms.DockStyle.Top" + _sm)

        AddCommandHolder(StartPt)
    End Sub

    ''' <summary>
    ''' The replacement range runs to the end of the declaration's line. The button's parent is
    ''' whichever toolbar was declared most recently; a button declared before any toolbar gets an
    ''' empty parent and is linked to none.
    ''' </summary>
    Private Sub ProcessToolBtnDecl(ByRef pt As EditPoint, ByVal cv As CodeVariable)
        Dim ptf As EditPoint = cv.EndPoint.CreateEditPoint()
        ptf.EndOfLine()
        pt.ReplacePattern(ptf, "System.Windows.Forms.ToolBarButton", "C1.Win.C1Command.C1CommandLink", 0)

        Dim el As New MenuElement()
        el.Name = cv.Name
        el.Kind = VarClassEnum.vcToolBtn
        el.HasCommand = True
        el.Parent = _toolbar
        _tree.Add(el)

        pt.EndOfLine()
        pt.Insert(vbCrLf)
        pt.Indent(Nothing, _indent - 1)
        If _vbnet Then
            pt.Insert("Friend WithEvents cmd_" + cv.Name + " As C1.Win.C1Command.C1Command")
        Else
            pt.Insert("private C1.Win.C1Command.C1Command cmd_" + cv.Name + _sm)
        End If
        pt.EndOfLine()
    End Sub

    ''' <summary>
    ''' The name comes from the "Me.x = New ..." line itself.
    ''' </summary>
    Private Sub ProcessToolBtnConstr(ByRef pt As EditPoint)
        Dim name As String = FindName(pt)

        Dim ptf As EditPoint = pt.CreateEditPoint()
        ptf.EndOfLine()
        pt.ReplacePattern(ptf, "System.Windows.Forms.ToolBarButton", "C1.Win.C1Command.C1CommandLink", 0)

        pt.EndOfLine()
        pt.Insert(vbCrLf)
        pt.Indent(Nothing, _indent)
        If _vbnet Then
            pt.Insert("Me.cmd_" + name + " = New C1.Win.C1Command.C1Command()")
        Else
            pt.Insert("this.cmd_" + name + " = new C1.Win.C1Command.C1Command();")
        End If
        pt.EndOfLine()
    End Sub

    ''' <summary>
    ''' Inserts "Me.x.Command = Me.cmd_x" above the button's first property line, followed by a
    ''' designer-style banner for cmd_x. It then deletes the listed button properties, renames
    ''' Pushed to Pressed, and moves the remaining lines to cmd_x.
    ''' </summary>
    Private Sub ChangeToolBtn(ByRef StartPt As EditPoint, ByVal name As String)
        Dim tmp As EditPoint

        StartPt.LineUp(1)
        StartPt.EndOfLine()
        StartPt.Insert(vbCrLf)
        StartPt.Indent(Nothing, _indent)
        StartPt.Insert(_this + name + ".Command = " + _this + "cmd_" + name + _sm)
        AddName(StartPt, "cmd_" + name)
        StartPt.LineDown(1)

        While True
            StartPt.StartOfLine()
            If FindName(StartPt) <> name Then
                StartPt.LineUp(1)
                Exit While
            End If

            If FindLineText(StartPt, ".DropDownMenu") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".PartialPush") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".Style") Then
                DeleteLine(StartPt, False)
            ElseIf FindLineText(StartPt, ".Tag") Then
                DeleteLine(StartPt, False)
            Else
                tmp = StartPt.CreateEditPoint()
                tmp.EndOfLine()
                If FindLineText(StartPt, ".Pushed") Then
                    ' The point returns to the start of the line so that the name replacement
                    ' after it covers the whole line.
                    StartPt.ReplacePattern(tmp, ".Pushed", ".Pressed", 0)
                    StartPt.StartOfLine()
                End If
                StartPt.ReplacePattern(tmp, name, "cmd_" + name, 0)
                StartPt.LineDown(1)
            End If
        End While
    End Sub

#End Region

#Region "  Process commandholder"

    ''' <summary>
    ''' Declares the holder field once per file, after the first converted declaration, moving hNone
    ''' to hDeclared. An existing holder (hExists) is left alone.
    ''' </summary>
    Private Sub ProcessCmdHolderDecl(ByRef pt As EditPoint)
        If _cmdHolder = HolderEnum.hNone Then
            pt.EndOfLine()
            pt.Insert(vbCrLf)
            pt.Indent(Nothing, _indent - 1)
            If _vbnet Then
                pt.Insert("Friend WithEvents " + _holder + " As C1.Win.C1Command.C1CommandHolder")
            Else
                pt.Insert("private C1.Win.C1Command.C1CommandHolder " + _holder + _sm)
            End If
            pt.EndOfLine()
            _cmdHolder = HolderEnum.hDeclared
        End If
    End Sub

    ''' <summary>
    ''' Writes the holder's New and BeginInit after the first converted constructor, moving
    ''' hDeclared to hCreated; the matching EndInit comes later from ProcessHolderEndInit.
    ''' </summary>
    Private Sub ProcessCmdHolderConstr(ByRef pt As EditPoint)
        If _cmdHolder = HolderEnum.hDeclared Then
            pt.EndOfLine()
            pt.Insert(vbCrLf)
            pt.Indent(Nothing, _indent)
            If _vbnet Then
                pt.Insert("Me." + _holder + " = New C1.Win.C1Command.C1CommandHolder()")
            Else
                pt.Insert("this." + _holder + " = new C1.Win.C1Command.C1CommandHolder();")
            End If
            pt.EndOfLine()
            pt.Insert(vbCrLf)
            pt.Indent(Nothing, _indent)
            If _vbnet Then
                pt.Insert("CType(Me." + _holder + ", System.ComponentModel.ISupportInitialize).BeginInit()")
            Else
                pt.Insert("((System.ComponentModel.ISupportInitialize)(this." + _holder + ")).BeginInit();")
            End If
            _cmdHolder = HolderEnum.hCreated
        End If
    End Sub

    ''' <summary>
    ''' Runs only for a holder created here (hCreated) or already present (hExists), once. A created
    ''' holder gets its name banner and its Owner line, then moves to hProps; a present one, which
    ''' has its own EndInit, moves to hEndInit.
    ''' </summary>
    Private Sub AddCommandHolder(ByRef StartPt As EditPoint)
        If _cmdHolder <> HolderEnum.hCreated And _cmdHolder <> HolderEnum.hExists Then
            Return
        End If

        If _cmdHolder = HolderEnum.hCreated Then
            AddName(StartPt, _holder)
        End If

        ' Every command-bearing element becomes one Commands.Add in current tree order: sub_
        ' menus, cmd_ items and buttons, and context menus under their own names. Items without a
        ' command and the menus themselves are skipped.
        StartPt.Insert(vbCrLf)
        Dim el As MenuElement
        Dim i As Integer
        For i = 0 To _tree.Count - 1
            el = CType(_tree(i), MenuElement)
            If el.Kind = VarClassEnum.vcSubMenu Then
                StartPt.Indent(Nothing, _indent)
                StartPt.Insert(_this + _holder + ".Commands.Add(" + _this + "sub_" + el.Name + ")" + _sm + vbCrLf)
            ElseIf el.Kind = VarClassEnum.vcMenuItem And el.HasCommand Then
                StartPt.Indent(Nothing, _indent)
                StartPt.Insert(_this + _holder + ".Commands.Add(" + _this + "cmd_" + el.Name + ")" + _sm + vbCrLf)
            ElseIf el.Kind = VarClassEnum.vcContextMenu Then
                StartPt.Indent(Nothing, _indent)
                StartPt.Insert(_this + _holder + ".Commands.Add(" + _this + el.Name + ")" + _sm + vbCrLf)
            ElseIf el.Kind = VarClassEnum.vcToolBtn Then
                StartPt.Indent(Nothing, _indent)
                StartPt.Insert(_this + _holder + ".Commands.Add(" + _this + "cmd_" + el.Name + ")" + _sm + vbCrLf)
            End If
        Next i

        If _imagelist > "" Then
            ' The holder takes the ImageList only if the toolbar assigned that list at or after
            ' this point, or in the line that ChangeToolBar has just deleted.
            If _toolbarimages Or FindText(StartPt, _this + _toolbar + ".ImageList = " + _this + _imagelist) Then
                StartPt.Indent(Nothing, _indent)
                StartPt.Insert(_this + _holder + ".ImageList = " + _this + _imagelist + _sm + vbCrLf)
            End If
        End If

        If _cmdHolder = HolderEnum.hCreated Then
            StartPt.Indent(Nothing, _indent)
            If _vbnet Then
                StartPt.Insert("Me." + _holder + ".Owner = Me")
            Else
                StartPt.Insert("this." + _holder + ".Owner = this;")
            End If
            StartPt.EndOfLine()
            _cmdHolder = HolderEnum.hProps
        Else
            _cmdHolder = HolderEnum.hEndInit
        End If
    End Sub

    ''' <summary>
    ''' Triggered by the "Menu =" line of InitializeComponent, whose text is removed, or else by an
    ''' empty line put before the form's ResumeLayout. EndInit is only written once the holder's
    ''' properties have been emitted (hProps). If no Controls.AddRange took the main menu, a new
    ''' AddRange line for it is added here.
    ''' </summary>
    Private Sub ProcessHolderEndInit(ByVal StartPt As EditPoint)
        Dim tmp As EditPoint = StartPt.CreateEditPoint()
        tmp.EndOfLine()
        ' Clears the trigger line's text; the line stays and receives the EndInit.
        StartPt.Delete(tmp)
        If _cmdHolder = HolderEnum.hProps Then
            StartPt.Indent(Nothing, _indent)
            If _vbnet Then
                StartPt.Insert("CType(Me." + _holder + ", System.ComponentModel.ISupportInitialize).EndInit()")
            Else
                StartPt.Insert("((System.ComponentModel.ISupportInitialize)(this." + _holder + ")).EndInit();")
            End If
            _cmdHolder = HolderEnum.hEndInit
        End If
        ' Example: a main menu whose form had no Controls.AddRange gets "Me.Controls.AddRange(New
        ' System.Windows.Forms.Control() {Me.mainMenu1})" on a new line.
        If Not _mainadded And _mainmenu <> "none" Then
            StartPt.EndOfLine()
            StartPt.Insert(vbCrLf)
            StartPt.Indent(Nothing, _indent)
            If _vbnet Then
                StartPt.Insert("Me.Controls.AddRange(New System.Windows.Forms.Control() {Me." + _mainmenu + "})")
            Else
                StartPt.Insert("this.Controls.AddRange(new System.Windows.Forms.Control[] {this." + _mainmenu + "});")
            End If
        End If
    End Sub

#End Region

#Region "  private helpers"

    ''' <summary>
    ''' Takes the holder name from the first ".Commands.Add(" line after StartPt:
    ''' "Me.c1CommandHolder1.Commands.Add(Me.cmd_x)" gives "c1CommandHolder1".
    ''' </summary>
    Private Sub FindHolder(ByVal StartPt As EditPoint)
        Dim tmp As EditPoint = StartPt.CreateEditPoint()

        tmp.FindPattern(".Commands.Add(")
        tmp.StartOfLine()
        _holder = FindName(tmp)

        _holderPoint = tmp
        _holderPoint.EndOfLine()
    End Sub

    ''' <summary>
    ''' Searches from pt to the end of the document on a copy, so pt itself does not move.
    ''' </summary>
    Private Function FindText(ByVal pt As EditPoint, ByVal text As String) As Boolean
        Dim tmp As EditPoint = pt.CreateEditPoint()

        Return tmp.FindPattern(text)
    End Function

    ''' <summary>
    ''' Looks only from pt to the end of its line, which is why callers move to the start of the
    ''' line first.
    ''' </summary>
    Private Function FindLineText(ByVal pt As EditPoint, ByVal text As String) As Boolean
        Return GetLineText(pt).IndexOf(text) >= 0
    End Function

    Private Function GetLineText(ByVal pt As EditPoint) As String
        Dim tmp As EditPoint = pt.CreateEditPoint()
        tmp.EndOfLine()
        Return pt.GetText(tmp)
    End Function

    ''' <summary>
    ''' Returns the text after the first member prefix up to a space or dot: "Me.menuItem1.Text =
    ''' ..." and "Me.menuItem1 = New ..." both give "menuItem1". It returns "" when the line has no
    ''' prefix.
    ''' </summary>
    Private Function FindName(ByVal pt As EditPoint) As String
        Dim s As String = GetLineText(pt)
        Dim i As Integer

        i = s.IndexOf(_this)
        If i < 0 Then
            Return ""
        End If

        s = s.Substring(i + _this.Length())
        Dim n As String = ""
        Dim j As Integer
        For j = 0 To s.Length() - 1
            If s(j) = " " Or s(j) = "." Then
                Exit For
            Else
                n = n + s(j)
            End If
        Next j
        Return n
    End Function

    ''' <summary>
    ''' Reads from pt across "_" continuation lines. ") Handles cmd_x.Click" gives the text between
    ''' "Handles " and ".Click", which is "cmd_x"; it returns "" if either marker is missing.
    ''' </summary>
    Private Function FindHandlesName(ByVal pt As EditPoint) As String
        Dim tmp As EditPoint = pt.CreateEditPoint()
        tmp.EndOfLine()
        tmp.CharLeft(1)
        While (GetLineText(tmp).EndsWith("_"))
            tmp.LineDown()
            tmp.EndOfLine()
            tmp.CharLeft()
        End While

        tmp.EndOfLine()
        Dim s As String = pt.GetText(tmp)
        Dim handlesAt As Integer, clickAt As Integer
        handlesAt = s.IndexOf("Handles ")
        If handlesAt < 0 Then Return ""
        clickAt = s.IndexOf(".Click")
        If clickAt < 0 Then Return ""
        Return s.Substring(handlesAt + 8, clickAt - handlesAt - 8)
    End Function

    ''' <summary>
    ''' Names missing from the tree are vcNone, which makes ScanPropsLine stop.
    ''' </summary>
    Private Function GetKind(ByVal name As String) As VarClassEnum
        Dim el As MenuElement = _tree.FindByName(name)
        If el Is Nothing Then
            Return VarClassEnum.vcNone
        Else
            Return el.Kind
        End If
    End Function

    ''' <summary>
    ''' On return ept1 is at the "{" after name.MenuItems.AddRange and ept2 is just past the next
    ''' "}", which may be lines further down, so the text between them is the whole array literal.
    ''' </summary>
    Private Sub FindBrace(ByRef ept1 As EditPoint, ByRef ept2 As EditPoint, ByVal name As String)
        Dim tr As TextRanges

        ept1.FindPattern(name + ".MenuItems.AddRange", 0, ept2, tr)
        ept2.FindPattern("{")

        ept1 = ept2.CreateEditPoint()
        Do While Not ept2.FindPattern("}")
            ept2.LineDown()
            ept2.StartOfLine()
        Loop
        ept2.CharRight()
    End Sub

    ''' <summary>
    ''' Writes the designer-style three-line banner ("'", "'name", "'") after the current line,
    ''' leaving pt after the last marker without a newline.
    ''' </summary>
    Private Sub AddName(ByRef pt As EditPoint, ByVal name As String)
        Dim comm As String
        If _vbnet Then comm = "'" Else comm = "//"

        pt.EndOfLine()
        pt.Insert(vbCrLf)
        pt.Indent(Nothing, _indent)
        pt.Insert(comm + vbCrLf)

        pt.Indent(Nothing, _indent)
        pt.Insert(comm + name + vbCrLf)

        pt.Indent(Nothing, _indent)
        pt.Insert(comm)
    End Sub

    ''' <summary>
    ''' Deletes the current line, or with brace=True everything through the line holding the next
    ''' "}". pt is left at the start of the line that followed.
    ''' </summary>
    Private Sub DeleteLine(ByRef pt As EditPoint, ByVal brace As Boolean)
        Dim ptf As EditPoint = pt.CreateEditPoint()
        If brace Then
            ptf.FindPattern("}")
            ptf.EndOfLine()
        End If
        ptf.LineDown()
        ptf.StartOfLine()
        pt.StartOfLine()
        pt.Delete(ptf)
    End Sub

    Private Function Quoted(ByVal text As String) As String
        Return """" + text + """"
    End Function

    ''' <summary>
    ''' DoEvents lets the label repaint during the long single-threaded scan.
    ''' </summary>
    Private Sub Callback(ByVal text As String)
        text = "Processing " + _curfile + " :" + vbCrLf + vbCrLf + text
        CType(_callback, Label).Text = text
        Application.DoEvents()
    End Sub

#End Region

#End Region

#Region "  Nested classes"

    ' Class for menuelements sorting
    Private Class MenuElement

        Public Name As String
        Public Kind As VarClassEnum = VarClassEnum.vcNone
        ''' <summary>
        ''' Name of the containing menu or toolbar, "Form" for top-level menus and toolbars, or
        ''' "Unknown" for an item seen at its declaration but in no AddRange.
        ''' </summary>
        Public Parent As String = String.Empty
        ''' <summary>
        ''' Position read from the item's ".Index =" line; items without one stay at 0.
        ''' </summary>
        Public Index As Integer = 0
        Public HasCommand As Boolean = False

    End Class 'menuelement

    ' Class for sorting storage
    Private Class ComparerMenuElement
        Implements IComparer

        ''' <summary>
        ''' Orders by Parent using String.CompareTo, then by Index within the same parent:
        ''' ("mainMenu1", 2) against ("mainMenu1", 0) returns 2, so index 0 sorts first.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim pn1 As String = CType(x, MenuElement).Parent
            Dim pn2 As String = CType(y, MenuElement).Parent
            Dim ind1 As Integer = CType(x, MenuElement).Index
            Dim ind2 As Integer = CType(y, MenuElement).Index

            If pn1 = pn2 And ind1 = ind2 Then
                Return 0
            ElseIf pn1 = pn2 Then
                Return (ind1 - ind2)
            Else
                Return pn1.CompareTo(pn2)
            End If
        End Function

    End Class 'comparermenuelement

    ' New container for menus
    Private Class TreeStorage : Inherits ArrayList

        Private _owner As CodeScanner

        Public Sub New(ByVal owner As CodeScanner)
            _owner = owner
        End Sub

        ''' <summary>
        ''' Linear search that returns the first element with this name, or Nothing.
        ''' </summary>
        Public Function FindByName(ByVal name As String) As MenuElement
            Dim i As Integer
            Dim el As MenuElement
            For i = 0 To Count - 1
                el = CType(Me(i), MenuElement)
                If el.Name = name Then
                    Return el
                End If
            Next i
            Return Nothing
        End Function

        Public Sub SortTree()
            Dim cmp As New ComparerMenuElement()
            Sort(cmp)
        End Sub

    End Class 'treestorage

#End Region

#Region "  Enumerations"

    ''' <summary>
    ''' Holder progression: hNone, then hDeclared, hCreated, hProps, hEndInit. hExists means the
    ''' file already had a holder; it too ends at hEndInit once its commands are added.
    ''' </summary>
    Private Enum HolderEnum
        hNone = 0
        hDeclared
        hCreated
        hProps
        hBeginInit
        hEndInit
        hExists
    End Enum

    Private Enum VarClassEnum
        vcNone = 0
        vcMainMenu
        vcSubMenu
        vcContextMenu
        vcMenuItem
        vcToolBar
        vcToolBtn
        vcSeparator
    End Enum

#End Region

End Class 'codescanner

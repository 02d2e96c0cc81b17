Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class ConvertTests

    ''' <summary>
    ''' Counts literal, non-overlapping matches. Regex.Escape keeps the dots and parentheses in
    ''' pieces such as ".CommandLinks.Add(" from being read as a pattern; for example, "ab ab" with
    ''' "ab" gives 2.
    ''' </summary>
    Private Shared Function Count(ByVal text As String, ByVal piece As String) As Integer
        Return Regex.Matches(text, Regex.Escape(piece)).Count
    End Function

    ''' <summary>
    ''' Checks each neighbouring pair by first occurrence: for A, B, C it checks A before B, then B
    ''' before C. Each piece except the last must be present. A missing last piece gives IndexOf -1,
    ''' which also fails the comparison. Later occurrences of a piece are not checked.
    ''' </summary>
    Private Shared Sub InOrder(ByVal text As String, ByVal ParamArray pieces() As String)
        For i As Integer = 1 To pieces.Length - 1
            Assert.True(text.IndexOf(pieces(i - 1)) >= 0 And text.IndexOf(pieces(i - 1)) < text.IndexOf(pieces(i)), pieces(i - 1) + " before " + pieces(i))
        Next
    End Sub

    <Fact>
    Public Sub ConvertsTheVisualBasicSample()
        ' Convert checks Save and Backup, clicks Convert and returns the LabelCallback text. It
        ' appends " (Convert enabled)" when btnStep2 stays enabled, so a plain "Done" also means
        ' the button was disabled afterwards.
        Dim dir As String = CopySample("VbApp")
        Assert.Equal("Done", TestHost.Convert(Path.Combine(dir, "VbApp.vbproj"), True, True))
        Dim form As String = File.ReadAllText(Path.Combine(dir, "Form1.vb"))

        ' The menu mapping: the main menu becomes C1MainMenu. An item with children stays as a
        ' link and gains a sub_ command menu, and an item with a Click handler gains a cmd_
        ' command.
        Assert.Contains("Friend WithEvents MainMenu1 As C1.Win.C1Command.C1MainMenu", form)
        Assert.Contains("Friend WithEvents MenuItem1 As C1.Win.C1Command.C1CommandLink", form)
        Assert.Contains("Friend WithEvents sub_MenuItem1 As C1.Win.C1Command.C1CommandMenu", form)
        Assert.Contains("Friend WithEvents cmd_MenuItem2 As C1.Win.C1Command.C1Command", form)
        Assert.Contains("Friend WithEvents ContextMenu1 As C1.Win.C1Command.C1ContextMenu", form)
        Assert.Contains("Friend WithEvents ToolBar1 As C1.Win.C1Command.C1ToolBar", form)
        Assert.DoesNotContain("System.Windows.Forms.MenuItem", form)
        ' The form has a main menu, a context menu and a toolbar, yet it must declare the holder
        ' exactly once.
        Assert.Equal(1, Count(form, "As C1.Win.C1Command.C1CommandHolder"))
        ' Creation, BeginInit, command registration, Owner and EndInit must appear in this order
        ' in the form's text.
        InOrder(form, "Me.CommandHolder = New C1.Win.C1Command.C1CommandHolder()",
                "CType(Me.CommandHolder, System.ComponentModel.ISupportInitialize).BeginInit()",
                "Me.CommandHolder.Commands.Add(Me.cmd_MenuItem2)", "Me.CommandHolder.Owner = Me",
                "CType(Me.CommandHolder, System.ComponentModel.ISupportInitialize).EndInit()")
        ' Links keep the order of the original items: MenuItem1 before MenuItem4 on the main menu,
        ' and the submenu's children likewise.
        InOrder(form, "Me.MainMenu1.CommandLinks.Add(Me.MenuItem1)", "Me.MainMenu1.CommandLinks.Add(Me.MenuItem4)")
        InOrder(form, "Me.sub_MenuItem1.CommandLinks.Add(Me.MenuItem2)", "Me.sub_MenuItem1.CommandLinks.Add(Me.MenuItem3)")
        InOrder(form, "Me.ToolBar1.CommandLinks.Add(Me.ToolBarButton1)", "Me.ToolBar1.CommandLinks.Add(Me.ToolBarButton2)")
        ' The exact text is compared, so the generated call has no space after the comma.
        Assert.Contains("Me.CommandHolder.SetC1ContextMenu(Me.TextBox1,Me.ContextMenu1)", form)
        ' The handler's event argument type becomes ClickEventArgs, and its Handles clause points
        ' at the cmd_ command instead of the menu item.
        Assert.Contains("(ByVal sender As System.Object, ByVal e As C1.Win.C1Command.ClickEventArgs) Handles cmd_MenuItem2.Click", form)
        ' Handles lists over a line break are followed; handlers of other controls keep theirs.
        Assert.Contains("(ByVal sender As System.Object, ByVal e As C1.Win.C1Command.ClickEventArgs) Handles cmd_MenuItem4.Click, _", form)
        Assert.Contains("(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click", form)
        Assert.Contains("(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load", form)

        ' An item with no Click handler stays a plain link with no command.
        Assert.DoesNotContain("cmd_MenuItem3", form)
        ' Because MenuItem3 has no handler and gets no command, its Index setting is removed as
        ' well.
        Assert.DoesNotContain("MenuItem3.Index", form)
        ' ToolBar properties that C1ToolBar lacks are dropped, and Pushed becomes Pressed.
        Assert.DoesNotContain("Me.ToolBar1.Appearance", form)
        Assert.DoesNotContain("Me.ToolBar1.ImageList", form)
        Assert.DoesNotContain("Me.ToolBar1.ShowToolTips", form)
        Assert.DoesNotContain("ToolBarButton2.Style", form)
        ' Pushed on a toolbar button becomes Pressed on its cmd_ command. The toolbar's image list
        ' moves to the holder.
        Assert.Contains("Me.cmd_ToolBarButton2.Pressed = True", form)
        Assert.Contains("Me.CommandHolder.ImageList = Me.ImageList1", form)

        ' Two toolbars and no main menu: each toolbar links its own buttons, the first one hands
        ' its image list to the holder, and EndInit comes before ResumeLayout.
        Dim tools As String = File.ReadAllText(Path.Combine(dir, "Forms", "ToolForm.vb"))
        ' Exactly two link additions show that each toolbar received only its own single button.
        Assert.Equal(2, Count(tools, ".CommandLinks.Add("))
        Assert.Contains("Me.ToolBar1.CommandLinks.Add(Me.ToolBarButton1)", tools)
        Assert.Contains("Me.ToolBar2.CommandLinks.Add(Me.ToolBarButton2)", tools)
        Assert.Contains("Me.CommandHolder.ImageList = Me.ImageList1", tools)
        InOrder(tools, "Me.CommandHolder.Owner = Me", "CType(Me.CommandHolder, System.ComponentModel.ISupportInitialize).EndInit()", "Me.ResumeLayout(False)")

        ' The backup is compared with the pristine sample in the output folder, not with the
        ' temporary copy. Files in subfolders are backed up under the same relative path, and the
        ' project file gains a Reference item.
        Assert.Equal(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "samples", "VbApp", "Form1.vb")), File.ReadAllText(Path.Combine(dir, "Backup", "Form1.vb")))
        Assert.True(File.Exists(Path.Combine(dir, "Backup", "Forms", "Form2.vb")))
        Assert.Contains("<Reference Include=""C1.Win.C1Command"">", File.ReadAllText(Path.Combine(dir, "VbApp.vbproj")))
    End Sub

    <Fact>
    Public Sub ConvertsTheCSharpSample()
        Dim dir As String = CopySample("CsApp")
        Assert.Equal("Done", TestHost.Convert(Path.Combine(dir, "CsApp.csproj"), True, True))
        Dim form As String = File.ReadAllText(Path.Combine(dir, "Form1.cs"))

        ' The C# form gets the same conversion in C# syntax: private fields of the new types, one
        ' holder, and the init calls in order.
        Assert.Contains("private C1.Win.C1Command.C1MainMenu mainMenu1;", form)
        Assert.Contains("private C1.Win.C1Command.C1CommandMenu sub_menuItem1;", form)
        Assert.Contains("private C1.Win.C1Command.C1Command cmd_menuItem2;", form)
        Assert.Contains("private C1.Win.C1Command.C1ToolBar toolBar1;", form)
        Assert.Equal(1, Count(form, "private C1.Win.C1Command.C1CommandHolder CommandHolder;"))
        InOrder(form, "((System.ComponentModel.ISupportInitialize)(this.CommandHolder)).BeginInit();",
                "this.CommandHolder.Owner = this;", "((System.ComponentModel.ISupportInitialize)(this.CommandHolder)).EndInit();")
        ' C# wires the event with += and a ClickEventHandler instead of Handles, and the handler's
        ' signature changes to match.
        Assert.Contains("this.cmd_menuItem2.Click += new C1.Win.C1Command.ClickEventHandler(this.menuItem2_Click);", form)
        Assert.Contains("private void menuItem2_Click(object sender, C1.Win.C1Command.ClickEventArgs e)", form)
        Assert.Contains("private void button1_Click(object sender, System.EventArgs e)", form)
        Assert.Contains("this.CommandHolder.SetC1ContextMenu(this.textBox1,this.contextMenu1);", form)
        Assert.Contains("this.toolBar1,this.mainMenu1}", form)
        Assert.True(File.Exists(Path.Combine(dir, "Backup", "Form1.cs")))
    End Sub

    <Fact>
    Public Sub UncheckedFilesAndUnsavedProjectsStayAsTheyWere()
        Dim dir As String = CopySample("VbApp")
        Dim original As String = File.ReadAllText(Path.Combine(dir, "Form1.vb"))
        ' Unchecking Form1.vb leaves that file as it was and gives it no backup, while Form2.vb is
        ' still converted and backed up. Backups are therefore made per converted file.
        Assert.Equal("Done", TestHost.Convert(Path.Combine(dir, "VbApp.vbproj"), True, True, "Form1.vb"))
        Assert.Equal(original, File.ReadAllText(Path.Combine(dir, "Form1.vb")))
        Assert.False(File.Exists(Path.Combine(dir, "Backup", "Form1.vb")))
        Assert.True(File.Exists(Path.Combine(dir, "Backup", "Forms", "Form2.vb")))

        ' Every copy comes from the same sample, so original still describes the new copy's
        ' Form1.vb. Without Save, the status is still "Done", yet neither the form nor the project
        ' file changes.
        dir = CopySample("VbApp")
        Dim project As String = File.ReadAllText(Path.Combine(dir, "VbApp.vbproj"))
        Assert.Equal("Done", TestHost.Convert(Path.Combine(dir, "VbApp.vbproj"), False, True))
        Assert.Equal(original, File.ReadAllText(Path.Combine(dir, "Form1.vb")))
        Assert.Equal(project, File.ReadAllText(Path.Combine(dir, "VbApp.vbproj")))
    End Sub

    <Fact>
    Public Sub WithTheBackupBoxUncheckedNoBackupIsWritten()
        Dim dir As String = CopySample("VbApp")
        ' Without the backup box, the form is still converted but no Backup copy exists.
        Assert.Equal("Done", TestHost.Convert(Path.Combine(dir, "VbApp.vbproj"), True, False))
        Assert.False(File.Exists(Path.Combine(dir, "Backup", "Form1.vb")))
        Assert.Contains("C1.Win.C1Command.C1MainMenu", File.ReadAllText(Path.Combine(dir, "Form1.vb")))
    End Sub

    <Fact>
    Public Sub AFormWithACommandHolderKeepsIt()
        Dim dir As String = CopySample("VbApp")
        Dim file As String = Path.Combine(dir, "Form1.vb")
        Dim declaration As String = "    Friend WithEvents Button1 As System.Windows.Forms.Button"
        Dim creation As String = "        Me.SuspendLayout()"
        ' The sample is edited before conversion to add a holder field and a Commands.Add line.
        ' Replace does nothing when its text is absent, so both strings must match the sample
        ' exactly, indentation included.
        IO.File.WriteAllText(file, IO.File.ReadAllText(file) _
            .Replace(declaration, declaration + vbLf + "    Friend WithEvents C1CommandHolder1 As C1.Win.C1Command.C1CommandHolder") _
            .Replace(creation, creation + vbLf + "        Me.C1CommandHolder1.Commands.Add(Me.C1Command1)"))
        Assert.Equal("Done", TestHost.Convert(Path.Combine(dir, "VbApp.vbproj"), True, True))
        Dim form As String = IO.File.ReadAllText(file)

        ' The form's existing C1CommandHolder1 is reused: there is still one declaration and no
        ' new holder is created. The main menu is pointed at it, and the new commands are added to
        ' it.
        Assert.Equal(1, Count(form, "As C1.Win.C1Command.C1CommandHolder"))
        Assert.DoesNotContain("New C1.Win.C1Command.C1CommandHolder()", form)
        Assert.Contains("Me.MainMenu1.CommandHolder = Me.C1CommandHolder1", form)
        Assert.Contains("Me.C1CommandHolder1.Commands.Add(Me.cmd_MenuItem2)", form)
    End Sub

End Class

' Part of the Visual Studio stand-in (see Host.vb): the code model of a Visual Basic or C# file as
' Visual Studio's designer writes it: namespaces, classes, fields and methods, in the order of the
' text, with live points of the document.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports EnvDTE

''' <summary>A namespace, class, variable or function of the code model.</summary>
Public Class CodeItem
    Public ReadOnly Face As Object
    Public ReadOnly Name As String
    Public ReadOnly Kind As vsCMElement
    Public ReadOnly Children As New FaceList(GetType(CodeElements))
    Public TypeName As String
    Public BaseName As String = ""
    Public StartPoint As Object
    Public EndPoint As Object

    Public Sub New(ByVal kind As vsCMElement, ByVal name As String, ByVal start As Point)
        Me.Kind = kind
        Me.Name = name
        StartPoint = start.Face
        Dim face As Type = GetType(CodeFunction)
        If kind = vsCMElement.vsCMElementNamespace Then face = GetType(CodeNamespace)
        If kind = vsCMElement.vsCMElementClass Then face = GetType(CodeClass)
        If kind = vsCMElement.vsCMElementVariable Then face = GetType(CodeVariable)
        Me.Face = Host.Proxy(Me, face, GetType(CodeElement))
    End Sub

    Public ReadOnly Property Members() As Object
        Get
            Return Children.Face
        End Get
    End Property

    ''' <summary>The base class as written, by its full name or by its last part.</summary>
    Public Function IsDerivedFrom(ByVal fullName As String) As Boolean
        ' Compares text only: a base written as Form matches any full name ending in .Form, and a
        ' base of the base gives False, whereas Visual Studio resolves the types and walks the
        ' whole inheritance chain.
        Return BaseName <> "" And (fullName = BaseName Or fullName.EndsWith("." + BaseName))
    End Function

    Public ReadOnly Property Type() As Object
        Get
            Return New TypeRef(TypeName).Face
        End Get
    End Property
End Class

Public Class TypeRef
    Public ReadOnly Face As Object = Host.Proxy(Me, GetType(CodeTypeRef))
    Public ReadOnly AsString As String

    Public Sub New(ByVal asString As String)
        Me.AsString = asString
    End Sub
End Class

Public Module CodeModel

    ''' <summary>The file's top-level elements, read from its current text.</summary>
    Public Function Read(ByVal doc As Document) As FaceList
        Dim top As New FaceList(GetType(CodeElements))
        If doc.IsVisualBasic Then
            ReadBasic(doc, top)
        Else
            ReadSharp(doc, Blank(doc.Text), 0, top, False)
        End If
        Return top
    End Function

    Private Class Block
        Public Item As CodeItem
        Public Word As String
        Public Reads As Boolean
    End Class

    Private ReadOnly BasicModifiers As New Regex("^((<[^>]*>|Public|Private|Friend|Protected|Shared|Overrides|Overridable|Overloads|NotOverridable|MustOverride|MustInherit|NotInheritable|Partial|Shadows|ReadOnly|WriteOnly|Default|WithEvents|Dim|Static|Const)\s+)*", RegexOptions.IgnoreCase)
    Private ReadOnly BasicBlock As New Regex("^(Namespace|Class|Module|Structure|Interface|Enum|Sub|Function|Property|Operator)\s+([\w.]+)", RegexOptions.IgnoreCase)
    Private ReadOnly BasicField As New Regex("^(\w+)\s+As\s+(New\s+)?([\w.]+)", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Reads logical lines (joined over " _"). A block ends at its own "End" line; inside methods
    ''' and blocks that are not elements nothing else is read. Fields are read at class level.
    ''' </summary>
    Private Sub ReadBasic(ByVal doc As Document, ByVal top As FaceList)
        Dim open As New Stack(Of Block)()
        Dim s As String = doc.Text
        Dim lineStart As Integer = 0
        While lineStart < s.Length
            Dim lineEnd As Integer = doc.LineEnd(lineStart)
            While s.Substring(lineStart, lineEnd - lineStart).TrimEnd().EndsWith(" _") And lineEnd < s.Length
                lineEnd = doc.LineEnd(lineEnd + 1)
            End While
            Dim line As String = StripComment(s.Substring(lineStart, lineEnd - lineStart)).Replace("_" + vbLf, " ").Trim()
            Dim first As Integer = lineStart
            While first < lineEnd AndAlso Char.IsWhiteSpace(s(first))
                first += 1
            End While
            Dim owner As Block = If(open.Count > 0, open.Peek(), Nothing)
            Dim rest As String = BasicModifiers.Replace(line, "")
            Dim block As Match = BasicBlock.Match(rest)

            If owner IsNot Nothing AndAlso line.Equals("End " + owner.Word, StringComparison.OrdinalIgnoreCase) Then
                open.Pop()
                If owner.Item IsNot Nothing Then owner.Item.EndPoint = doc.NewPoint(lineEnd).Face
            ElseIf owner IsNot Nothing AndAlso Not owner.Reads Then
                ' inside a method, or a block whose contents are not elements
            ElseIf block.Success AndAlso HasEnd(doc, line, block.Groups(1).Value, lineEnd) Then
                Dim opened As New Block()
                opened.Word = block.Groups(1).Value
                ' Structures, interfaces, enums, properties and operators are tracked as blocks
                ' but never handed out as elements, whereas Visual Studio's code model reports
                ' structures, interfaces, enums and properties as well.
                Dim kind As vsCMElement = vsCMElement.vsCMElementOther
                Select Case opened.Word.ToLower()
                    Case "namespace"
                        kind = vsCMElement.vsCMElementNamespace
                    Case "class", "module"
                        kind = vsCMElement.vsCMElementClass
                    Case "sub", "function"
                        kind = vsCMElement.vsCMElementFunction
                End Select
                If kind <> vsCMElement.vsCMElementOther Then
                    opened.Item = New CodeItem(kind, block.Groups(2).Value, doc.NewPoint(first))
                    opened.Reads = kind <> vsCMElement.vsCMElementFunction
                    If owner Is Nothing Then top.Add(opened.Item.Face) Else owner.Item.Children.Add(opened.Item.Face)
                End If
                open.Push(opened)
            ElseIf owner IsNot Nothing AndAlso owner.Item.Kind = vsCMElement.vsCMElementClass Then
                Dim field As Match = BasicField.Match(rest)
                If rest.StartsWith("Inherits ", StringComparison.OrdinalIgnoreCase) Then
                    owner.Item.BaseName = rest.Substring(9).Trim()
                ElseIf rest <> line And field.Success Then
                    Dim item As New CodeItem(vsCMElement.vsCMElementVariable, field.Groups(1).Value, doc.NewPoint(first))
                    item.TypeName = field.Groups(3).Value
                    item.EndPoint = doc.NewPoint(lineEnd).Face
                    owner.Item.Children.Add(item.Face)
                End If
            End If
            lineStart = lineEnd + 1
        End While
    End Sub

    ''' <summary>
    ''' Whether the declaration opens a block with an End line: not when MustOverride, and a
    ''' Property only when a Get or Set line follows.
    ''' </summary>
    Private Function HasEnd(ByVal doc As Document, ByVal line As String, ByVal word As String, ByVal lineEnd As Integer) As Boolean
        If Regex.IsMatch(line, "\bMustOverride\b", RegexOptions.IgnoreCase) Then Return False
        If Not word.Equals("Property", StringComparison.OrdinalIgnoreCase) Then Return True
        Dim nextLine As String = doc.Text.Substring(Math.Min(lineEnd + 1, doc.Text.Length)).TrimStart()
        Return Regex.IsMatch(BasicModifiers.Replace(nextLine, ""), "^(Get|Set)\b", RegexOptions.IgnoreCase)
    End Function

    Private Function StripComment(ByVal line As String) As String
        Dim inString As Boolean = False
        For i As Integer = 0 To line.Length - 1
            If line(i) = """"c Then inString = Not inString
            If line(i) = "'"c And Not inString Then Return line.Substring(0, i)
        Next
        Return line
    End Function

    Private ReadOnly SharpNamespace As New Regex("\bnamespace\s+([\w.]+)$")
    Private ReadOnly SharpClass As New Regex("\bclass\s+(\w+)\s*(:\s*([\w.]+))?")
    Private ReadOnly SharpMethod As New Regex("(\w+)\s*\([^)]*\)\s*(:\s*(base|this)\s*\(.*\))?$", RegexOptions.Singleline)
    Private ReadOnly SharpField As New Regex("^((public|private|protected|internal|static|readonly|new|volatile|const)\s+)*([\w.]+(<[^;]*>)?(\[\])?)\s+(\w+)\s*(=.*)?$", RegexOptions.Singleline)

    ''' <summary>
    ''' Reads the declarations from i up to the "}" that closes the enclosing block, and returns the
    ''' position after it. s is the text with comments, strings and directives blanked.
    ''' </summary>
    Private Function ReadSharp(ByVal doc As Document, ByVal s As String, ByVal i As Integer, ByVal list As FaceList, ByVal inClass As Boolean) As Integer
        Dim start As Integer = i
        While i < s.Length
            If s(i) = "}"c Then Return i + 1
            If s(i) <> ";"c And s(i) <> "{"c Then
                i += 1
                Continue While
            End If
            Dim header As String = s.Substring(start, i - start).Trim()
            Dim first As Integer = start
            While Char.IsWhiteSpace(s(first))
                first += 1
            End While
            Dim item As CodeItem = Nothing
            If s(i) = ";"c Then
                Dim field As Match = SharpField.Match(header)
                If inClass And field.Success Then
                    item = New CodeItem(vsCMElement.vsCMElementVariable, field.Groups(6).Value, doc.NewPoint(first))
                    item.TypeName = field.Groups(3).Value
                End If
                i += 1
            ElseIf SharpNamespace.IsMatch(header) Then
                item = New CodeItem(vsCMElement.vsCMElementNamespace, SharpNamespace.Match(header).Groups(1).Value, doc.NewPoint(first))
                i = ReadSharp(doc, s, i + 1, item.Children, False)
            ElseIf SharpClass.IsMatch(header) Then
                item = New CodeItem(vsCMElement.vsCMElementClass, SharpClass.Match(header).Groups(1).Value, doc.NewPoint(first))
                ' Only the first name after the colon is kept as the base, so a class listing only
                ' interfaces records one of them as its base; Visual Studio keeps the base class
                ' apart from implemented interfaces.
                item.BaseName = SharpClass.Match(header).Groups(3).Value
                i = ReadSharp(doc, s, i + 1, item.Children, True)
            Else
                If inClass And SharpMethod.IsMatch(header) Then
                    item = New CodeItem(vsCMElement.vsCMElementFunction, SharpMethod.Match(header).Groups(1).Value, doc.NewPoint(first))
                End If
                ' From C#, only namespaces, classes, their fields and their methods are read;
                ' properties, structs, interfaces and enums, with whatever they contain, are
                ' skipped, unlike Visual Studio, which reports them.
                i = ReadSharp(doc, s, i + 1, New FaceList(GetType(CodeElements)), False)
            End If
            If item IsNot Nothing Then
                item.EndPoint = doc.NewPoint(i).Face
                list.Add(item.Face)
            End If
            start = i
        End While
        Return i
    End Function

    ''' <summary>The C# text with comments, strings, characters and directives as spaces.</summary>
    Private Function Blank(ByVal s As String) As String
        Dim b() As Char = s.ToCharArray()
        Dim i As Integer = 0
        While i < b.Length
            Dim e As Integer = i
            If s(i) = "#"c Or String.CompareOrdinal(s, i, "//", 0, 2) = 0 Then
                e = s.IndexOf(vbLf, i)
            ElseIf String.CompareOrdinal(s, i, "/*", 0, 2) = 0 Then
                e = s.IndexOf("*/", i + 2)
                If e >= 0 Then e += 2
            ElseIf s(i) = """"c Or s(i) = "'"c Then
                Dim verbatim As Boolean = i > 0 AndAlso s(i - 1) = "@"c
                e = i + 1
                While e < b.Length AndAlso s(e) <> s(i)
                    If s(e) = "\"c And Not verbatim Then e += 1
                    e += 1
                End While
                e += 1
            End If
            If e < 0 Then e = b.Length
            For k As Integer = i To Math.Min(e, b.Length) - 1
                If b(k) <> vbLf Then b(k) = " "c
            Next
            i = Math.Max(e, i + 1)
        End While
        Return New String(b)
    End Function

End Module

' Part of the Visual Studio stand-in (see Host.vb): the project read from its project file, its
' items and references.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' A project file with its Compile items; items in folders ("Forms\Form2.vb") sit under folder
''' items. FullName is given in the Windows form, with backslashes.
''' </summary>
Public Class Project
    Public ReadOnly Face As Object = Host.Proxy(Me, GetType(EnvDTE.Project))
    Public ReadOnly FullName As String
    Public ReadOnly Kind As String
    Public ReadOnly Documents As New List(Of Document)()
    Private ReadOnly _references As New List(Of String)()
    Private ReadOnly _path As String
    Private ReadOnly _items As New FaceList(GetType(EnvDTE.ProjectItems))

    Public Sub New(ByVal path As String)
        _path = path
        FullName = path.Replace("/", "\")
        If path.EndsWith(".vbproj") Then
            Kind = "{F184B08F-C81C-45F6-A57F-5ABD9991F28F}"
        Else
            Kind = "{FAE04EC0-301F-11D3-BF4B-00C04F79EFBC}"
        End If
        Dim dir As String = IO.Path.GetDirectoryName(path)
        For Each el As XElement In XDocument.Load(path).Descendants()
            If el.Name.LocalName = "Compile" Then
                Dim include As String = el.Attribute("Include").Value
                Dim parts() As String = include.Split("\"c)
                Dim items As FaceList = _items
                For i As Integer = 0 To parts.Length - 2
                    items = ProjectItem.Folder(items, parts(i)).Children
                Next
                Dim doc As Document = Nothing
                If include.EndsWith(".vb") Or include.EndsWith(".cs") Then
                    doc = New Document(IO.Path.Combine(dir, include.Replace("\", "/")), include.EndsWith(".vb"))
                    Documents.Add(doc)
                End If
                items.Add(New ProjectItem(parts(parts.Length - 1), doc).Face)
            End If
        Next
    End Sub

    Public ReadOnly Property ProjectItems() As Object
        Get
            Return _items.Face
        End Get
    End Property

    ''' <summary>The VSProject: its References.Add adds a reference.</summary>
    Public ReadOnly Property [Object]() As Object
        Get
            Return Host.Proxy(Me, GetType(VSLangProj.VSProject))
        End Get
    End Property

    ''' <summary>VSProject.References, whose Add is the one below.</summary>
    Public ReadOnly Property References() As Object
        Get
            Return Host.Proxy(Me, GetType(VSLangProj.References))
        End Get
    End Property

    Public Function Add(ByVal path As String) As Object
        If Not _references.Contains(path) Then _references.Add(path)
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the changed documents, and the added references into the project file as Reference
    ''' items. "" means the project's own file.
    ''' </summary>
    Public Sub Save(ByVal fileName As String)
        For Each doc As Document In Documents
            doc.Save()
        Next
        Dim xml As XDocument = XDocument.Load(_path)
        Dim ns As XNamespace = xml.Root.Name.Namespace
        Dim group As New XElement(ns + "ItemGroup")
        For Each ref As String In _references
            Dim name As String = IO.Path.GetFileNameWithoutExtension(ref)
            If Not xml.Root.Descendants(ns + "Reference").Any(Function(r) r.Attribute("Include").Value = name) Then
                group.Add(New XElement(ns + "Reference", New XAttribute("Include", name), New XElement(ns + "HintPath", ref)))
            End If
        Next
        If group.HasElements Then
            xml.Root.Add(group)
            xml.Save(If(fileName = "", _path, fileName))
        End If
    End Sub
End Class

Public Class ProjectItem
    Public ReadOnly Face As Object = Host.Proxy(Me, GetType(EnvDTE.ProjectItem))
    Public ReadOnly Name As String
    Public ReadOnly Children As New FaceList(GetType(EnvDTE.ProjectItems))
    Private ReadOnly _doc As Document

    Public Sub New(ByVal name As String, ByVal doc As Document)
        Me.Name = name
        _doc = doc
    End Sub

    ''' <summary>The folder item of that name in the list, added when missing.</summary>
    Public Shared Function Folder(ByVal items As FaceList, ByVal name As String) As ProjectItem
        For Each face As Object In items.List
            Dim item As ProjectItem = CType(Host.Unwrap(face), ProjectItem)
            If item.Name = name Then Return item
        Next
        Dim added As New ProjectItem(name, Nothing)
        items.Add(added.Face)
        Return added
    End Function

    Public ReadOnly Property ProjectItems() As Object
        Get
            Return Children.Face
        End Get
    End Property

    ''' <summary>Present for Visual Basic and C# files, Nothing for folders and other files.</summary>
    Public ReadOnly Property FileCodeModel() As Object
        Get
            If _doc Is Nothing Then Return Nothing
            Return _doc.Face
        End Get
    End Property

    ''' <summary>The stand-in opens no designer or editor window.</summary>
    Public Function IsOpen(ByVal viewKind As String) As Boolean
        Return False
    End Function
End Class

''' <summary>An enumerable collection of faces, such as ProjectItems or CodeElements.</summary>
Public Class FaceList
    Public ReadOnly Face As Object
    Public ReadOnly List As New List(Of Object)()

    Public Sub New(ByVal face As Type)
        Me.Face = Host.Proxy(Me, face)
    End Sub

    Public Sub Add(ByVal item As Object)
        List.Add(item)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator
        Return List.GetEnumerator()
    End Function
End Class

' Part of the Visual Studio stand-in (see Host.vb): a code file's live text, read from disk once,
' with the edit points over it; the document is also the file's code model.
Imports System.Collections.Generic
Imports System.IO

''' <summary>
''' The text is held with a line break of one character (vbLf); GetText and Save give it back with
''' the file's own line break.
''' </summary>
Public Class Document
    Public ReadOnly Face As Object = Host.Proxy(Me, GetType(EnvDTE.FileCodeModel))
    Public ReadOnly IsVisualBasic As Boolean
    Public Text As String
    Private ReadOnly _path As String
    Private ReadOnly _newLine As String
    Private ReadOnly _points As New List(Of WeakReference)()
    Private _changed As Boolean

    Public Sub New(ByVal path As String, ByVal isVisualBasic As Boolean)
        _path = path
        Me.IsVisualBasic = isVisualBasic
        Text = File.ReadAllText(path)
        _newLine = If(Text.Contains(vbCrLf), vbCrLf, vbLf)
        Text = Text.Replace(vbCrLf, vbLf)
    End Sub

    ''' <summary>The file's code elements, read from its text as it is now.</summary>
    Public ReadOnly Property CodeElements() As Object
        Get
            Return CodeModel.Read(Me).Face
        End Get
    End Property

    Public Function NewPoint(ByVal offset As Integer) As Point
        Dim p As New Point(Me, offset)
        _points.Add(New WeakReference(p))
        Return p
    End Function

    ''' <summary>Points at or after the insertion move along.</summary>
    Public Sub Insert(ByVal at As Integer, ByVal s As String)
        s = s.Replace(vbCrLf, vbLf)
        Text = Text.Insert(at, s)
        For Each p As Point In LivePoints()
            If p.Offset >= at Then p.Offset += s.Length
        Next
        _changed = True
    End Sub

    ''' <summary>
    ''' Removes the text between two offsets, in either order. Points after it move back; points
    ''' inside it go to its start.
    ''' </summary>
    Public Sub Remove(ByVal a As Integer, ByVal b As Integer)
        Dim from As Integer = Math.Min(a, b)
        Dim upTo As Integer = Math.Max(a, b)
        Text = Text.Remove(from, upTo - from)
        For Each p As Point In LivePoints()
            If p.Offset >= upTo Then
                p.Offset -= upTo - from
            ElseIf p.Offset > from Then
                p.Offset = from
            End If
        Next
        _changed = True
    End Sub

    ''' <summary>Replaces the text between two offsets, in either order.</summary>
    Public Sub Replace(ByVal a As Integer, ByVal b As Integer, ByVal s As String)
        Remove(a, b)
        Insert(Math.Min(a, b), s)
    End Sub

    Private Function LivePoints() As List(Of Point)
        Dim live As New List(Of Point)()
        _points.RemoveAll(Function(w) Not w.IsAlive)
        For Each w As WeakReference In _points
            Dim p As Point = CType(w.Target, Point)
            If p IsNot Nothing Then live.Add(p)
        Next
        Return live
    End Function

    ''' <summary>The text between two offsets, in either order.</summary>
    Public Function GetText(ByVal a As Integer, ByVal b As Integer) As String
        Return Text.Substring(Math.Min(a, b), Math.Abs(b - a)).Replace(vbLf, _newLine)
    End Function

    Public Function LineStart(ByVal offset As Integer) As Integer
        If offset = 0 Then Return 0
        Return Text.LastIndexOf(vbLf, offset - 1) + 1
    End Function

    Public Function LineEnd(ByVal offset As Integer) As Integer
        Dim i As Integer = Text.IndexOf(vbLf, offset)
        Return If(i < 0, Text.Length, i)
    End Function

    ''' <summary>Writes the text back to its file when it changed.</summary>
    Public Sub Save()
        If _changed Then File.WriteAllText(_path, Text.Replace(vbLf, _newLine))
        _changed = False
    End Sub
End Class

''' <summary>A live point of a document, handed out as an EditPoint.</summary>
Public Class Point
    Public ReadOnly Face As Object
    Public Offset As Integer
    Private ReadOnly _doc As Document

    Public Sub New(ByVal doc As Document, ByVal offset As Integer)
        _doc = doc
        Me.Offset = offset
        Face = Host.Proxy(Me, GetType(EnvDTE.EditPoint), GetType(EnvDTE.TextPoint))
    End Sub

    Public Function CreateEditPoint() As Object
        Return _doc.NewPoint(Offset).Face
    End Function

    ''' <summary>The other end of a range: a point, or a count of characters.</summary>
    Private Function Other(ByVal pointOrCount As Object) As Integer
        If TypeOf pointOrCount Is Point Then Return CType(pointOrCount, Point).Offset
        Return Math.Max(0, Math.Min(_doc.Text.Length, Offset + CInt(pointOrCount)))
    End Function

    Public Sub Insert(ByVal text As String)
        _doc.Insert(Offset, text)
    End Sub

    ''' <summary>Puts count indent levels of 4 spaces at the start of this point's line.</summary>
    Public Sub Indent(ByVal point As Object, ByVal count As Integer)
        _doc.Insert(_doc.LineStart(Offset), New String(" "c, 4 * count))
    End Sub

    Public Sub Delete(ByVal pointOrCount As Object)
        _doc.Remove(Offset, Other(pointOrCount))
    End Sub

    Public Function GetText(ByVal pointOrCount As Object) As String
        Return _doc.GetText(Offset, Other(pointOrCount))
    End Function

    Public Sub ReplaceText(ByVal pointOrCount As Object, ByVal text As String, ByVal flags As Integer)
        _doc.Replace(Offset, Other(pointOrCount), text)
    End Sub

    ''' <summary>
    ''' Searches from here to the end of the document, ignoring case unless the options ask for it
    ''' (vsFindOptionsMatchCase). Found: this point moves to the match and endPoint is at its end.
    ''' </summary>
    Public Function FindPattern(ByVal pattern As String, ByVal options As Integer, ByRef endPoint As Object, ByRef tags As Object) As Boolean
        Dim i As Integer = Find(pattern, options, Offset)
        If i < 0 Then Return False
        Offset = i
        endPoint = _doc.NewPoint(i + pattern.Length).Face
        Return True
    End Function

    Private Function Find(ByVal pattern As String, ByVal options As Integer, ByVal from As Integer) As Integer
        Dim cmp As StringComparison = StringComparison.OrdinalIgnoreCase
        If (options And EnvDTE.vsFindOptions.vsFindOptionsMatchCase) <> 0 Then cmp = StringComparison.Ordinal
        Return _doc.Text.IndexOf(pattern, from, cmp)
    End Function

    ''' <summary>Replaces every match between this point and the other.</summary>
    Public Function ReplacePattern(ByVal point As Point, ByVal pattern As String, ByVal replace As String, ByVal options As Integer, ByRef tags As Object) As Boolean
        Dim last As Point = If(point.Offset > Offset, point, Me)
        Dim i As Integer = Find(pattern, options, Math.Min(Offset, point.Offset))
        Dim found As Boolean = False
        While i >= 0 AndAlso i + pattern.Length <= last.Offset
            _doc.Replace(i, i + pattern.Length, replace)
            found = True
            i = Find(pattern, options, i + replace.Length)
        End While
        Return found
    End Function

    Public Sub StartOfLine()
        Offset = _doc.LineStart(Offset)
    End Sub

    ''' <summary>Before the line break.</summary>
    Public Sub EndOfLine()
        Offset = _doc.LineEnd(Offset)
    End Sub

    Public Sub StartOfDocument()
        Offset = 0
    End Sub

    Public Sub EndOfDocument()
        Offset = _doc.Text.Length
    End Sub

    ''' <summary>Keeps the column where the line is long enough; past the last line, goes to its end.</summary>
    Public Sub LineDown(ByVal count As Integer)
        For n As Integer = 1 To count
            Dim column As Integer = Offset - _doc.LineStart(Offset)
            Dim e As Integer = _doc.LineEnd(Offset)
            If e = _doc.Text.Length Then
                Offset = e
            Else
                Offset = Math.Min(e + 1 + column, _doc.LineEnd(e + 1))
            End If
        Next
    End Sub

    ''' <summary>Keeps the column where the line is long enough; before the first line, goes to its start.</summary>
    Public Sub LineUp(ByVal count As Integer)
        For n As Integer = 1 To count
            Dim s As Integer = _doc.LineStart(Offset)
            If s = 0 Then
                Offset = 0
            Else
                Offset = Math.Min(_doc.LineStart(s - 1) + Offset - s, s - 1)
            End If
        Next
    End Sub

    Public Sub CharLeft(ByVal count As Integer)
        Offset = Math.Max(0, Offset - count)
    End Sub

    Public Sub CharRight(ByVal count As Integer)
        Offset = Math.Min(_doc.Text.Length, Offset + count)
    End Sub

    Public Function LessThan(ByVal point As Point) As Boolean
        Return Offset < point.Offset
    End Function
End Class

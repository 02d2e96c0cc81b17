' Part of the Visual Studio stand-in (see Host.vb): the DTE, its commands and command bars, and
' the add-in object.
Imports System.Collections.Generic
Imports Microsoft.Office.Core

''' <summary>The root object handed to the add-in. No project file: no active solution.</summary>
Public Class Dte
    Public ReadOnly Face As Object
    Public ReadOnly CommandBars As New CommandBars()
    Public ReadOnly CommandSet As New CommandSet()
    Private ReadOnly _projects() As Object

    Public Sub New(ByVal projectFile As String)
        Face = Host.Proxy(Me, GetType(EnvDTE._DTE))
        If projectFile Is Nothing Then
            _projects = New Object() {}
        Else
            _projects = New Object() {New Project(projectFile).Face}
        End If
    End Sub

    Public ReadOnly Property ActiveSolutionProjects() As Object
        Get
            Return _projects
        End Get
    End Property

    Public ReadOnly Property Commands() As Object
        Get
            Return CommandSet.Face
        End Get
    End Property
End Class

Public Class AddIn
    Public ReadOnly Face As Object
    Public ReadOnly ProgID As String

    Public Sub New(ByVal progID As String)
        Me.ProgID = progID
        Face = Host.Proxy(Me, GetType(EnvDTE.AddIn))
    End Sub
End Class

Public Class CommandSet
    Public ReadOnly Face As Object = Host.Proxy(Me, GetType(EnvDTE.Commands))
    Public ReadOnly List As New List(Of Command)()

    ''' <summary>The command of that full name; throws when there is none.</summary>
    Public Function Item(ByVal index As Object, ByVal id As Integer) As Object
        For Each cmd As Command In List
            If cmd.Name = CStr(index) Then Return cmd.Face
        Next
        Throw New ArgumentException("There is no command named " + CStr(index))
    End Function

    ''' <summary>
    ''' The command is named ProgID plus "." plus the name and keeps only the button text; the
    ''' tooltip, MSO flag, bitmap, context GUIDs and status are ignored, while Visual Studio uses
    ''' them for the command's tooltip, icon and state.
    ''' </summary>
    Public Function AddNamedCommand(ByVal addIn As AddIn, ByVal name As String, ByVal buttonText As String, ByVal tooltip As String, ByVal msoButton As Boolean, ByVal bitmap As Integer, ByRef contextGUIDs As Object(), ByVal status As Integer) As Object
        Dim cmd As New Command(Me, addIn.ProgID + "." + name, buttonText)
        List.Add(cmd)
        Return cmd.Face
    End Function
End Class

Public Class Command
    Public ReadOnly Face As Object = Host.Proxy(Me, GetType(EnvDTE.Command))
    Public ReadOnly Name As String
    Private ReadOnly _owner As CommandSet
    Private ReadOnly _buttonText As String
    Private ReadOnly _controls As New List(Of ToolControl)()

    Public Sub New(ByVal owner As CommandSet, ByVal name As String, ByVal buttonText As String)
        _owner = owner
        Me.Name = name
        _buttonText = buttonText
    End Sub

    ''' <summary>Removes the command; its controls stay on their bars with an empty caption.</summary>
    Public Sub Delete()
        _owner.List.Remove(Me)
        For Each control As ToolControl In _controls
            control.Caption = ""
        Next
    End Sub

    ''' <summary>A control captioned with the button text at that 1-based position of the bar.</summary>
    Public Function AddControl(ByVal owner As CommandBar, ByVal position As Integer) As Object
        Dim control As New ToolControl(owner, _buttonText, Name)
        owner.Controls.Insert(position - 1, control)
        _controls.Add(control)
        Return control
    End Function
End Class

Public Class CommandBars
    Private ReadOnly _bars As New Dictionary(Of String, CommandBar)()

    Public Sub New()
        ' Only a Tools bar exists, holding two controls; Visual Studio offers many more bars, so
        ' any other name given to Item fails here.
        Dim tools As New CommandBar()
        tools.Controls.Add(New ToolControl(tools, "External Tools...", "Tools.ExternalTools"))
        tools.Controls.Add(New ToolControl(tools, "Options...", "Tools.Options"))
        _bars.Add("Tools", tools)
    End Sub

    Public Function Item(ByVal name As String) As CommandBar
        Return _bars(name)
    End Function
End Class

Public Class CommandBar
    Public ReadOnly Controls As New List(Of CommandBarControl)()
End Class

Public Class ToolControl
    Implements CommandBarControl

    Public ReadOnly CommandName As String
    Private ReadOnly _bar As CommandBar
    Private _caption As String

    Public Sub New(ByVal bar As CommandBar, ByVal caption As String, ByVal commandName As String)
        _bar = bar
        _caption = caption
        Me.CommandName = commandName
    End Sub

    Public Property Caption() As String Implements CommandBarControl.Caption
        Get
            Return _caption
        End Get
        Set(ByVal value As String)
            _caption = value
        End Set
    End Property

    Public Sub Delete() Implements CommandBarControl.Delete
        _bar.Controls.Remove(Me)
    End Sub
End Class

' Stand-in for Microsoft.Office.Core (office.dll), which no registry serves: only the members
' that the add-in calls. The Visual Studio stand-in (stubs/DevEnv) implements it.
Namespace Microsoft.Office.Core

    Public Interface CommandBarControl
        Property Caption() As String
        Sub Delete()
    End Interface

End Namespace

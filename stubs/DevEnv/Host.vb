' Stand-in for Visual Studio, the host that loads the add-in; it is not Visual Studio. It holds,
' over the real EnvDTE interfaces, only the members that the add-in calls. Plain classes do the
' work; each hands out a Face, a DynamicProxy object of the EnvDTE interfaces that forwards each
' call by name to it. Sub Main does the host's part: DevEnv.exe [project file].
Imports System.Reflection
Imports Castle.DynamicProxy
Imports Microsoft.VisualBasic.CompilerServices

Public Module Host

    Private ReadOnly Generator As New ProxyGenerator()

    ''' <summary>An object of the given interfaces whose calls go to the plain target.</summary>
    Public Function Proxy(ByVal target As Object, ByVal ParamArray faces() As Type) As Object
        Dim more(faces.Length - 2) As Type
        Array.Copy(faces, 1, more, 0, more.Length)
        Return Generator.CreateInterfaceProxyWithoutTarget(faces(0), more, New Forwarder(target))
    End Function

    ''' <summary>The plain object behind a face, or the value itself.</summary>
    Public Function Unwrap(ByVal value As Object) As Object
        If TypeOf value Is IProxyTargetAccessor Then
            Return CType(CType(value, IProxyTargetAccessor).GetInterceptors()(0), Forwarder).Target
        End If
        Return value
    End Function

    Private Class Forwarder
        Implements IInterceptor

        Public ReadOnly Target As Object

        Public Sub New(ByVal target As Object)
            Me.Target = target
        End Sub

        ''' <summary>
        ''' "get_X" reads X (with its arguments, if any); anything else is a method call. ByRef
        ''' arguments are set back.
        ''' </summary>
        Public Sub Intercept(ByVal invocation As IInvocation) Implements IInterceptor.Intercept
            Dim m As MethodInfo = invocation.Method
            Dim args() As Object = invocation.Arguments
            Dim i As Integer
            Dim copyBack(args.Length - 1) As Boolean
            For i = 0 To args.Length - 1
                args(i) = Unwrap(args(i))
                copyBack(i) = True
            Next
            If m.Name.StartsWith("get_") Then
                invocation.ReturnValue = NewLateBinding.LateGet(Target, Nothing, m.Name.Substring(4), args, Nothing, Nothing, copyBack)
            Else
                invocation.ReturnValue = NewLateBinding.LateCall(Target, Nothing, m.Name, args, Nothing, Nothing, copyBack, m.ReturnType Is GetType(Void))
            End If
            Dim ps() As ParameterInfo = m.GetParameters()
            For i = 0 To ps.Length - 1
                If ps(i).ParameterType.IsByRef Then invocation.SetArgumentValue(i, args(i))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Opens the project file (if given) as the active solution's project, loads the add-in in the
    ''' UI setup mode, prints the Tools bar, and runs the command behind its first control when it
    ''' is enabled.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        Dim dte As New Dte(If(args.Length > 0, IO.Path.GetFullPath(args(0)), Nothing))
        Dim addIn As Object = CreateObject("C1CommandConverter.Connect")
        Dim ext As Extensibility.IDTExtensibility2 = CType(addIn, Extensibility.IDTExtensibility2)
        Dim target As EnvDTE.IDTCommandTarget = CType(addIn, EnvDTE.IDTCommandTarget)
        ext.OnConnection(dte.Face, Extensibility.ext_ConnectMode.ext_cm_UISetup, New AddIn("C1CommandConverter.Connect").Face, Nothing)

        Dim tools As CommandBar = dte.CommandBars.Item("Tools")
        Console.WriteLine("Tools:")
        For Each control As ToolControl In tools.Controls
            Console.WriteLine("  " + control.Caption)
        Next
        Dim name As String = CType(tools.Controls(0), ToolControl).CommandName
        Dim status As EnvDTE.vsCommandStatus
        target.QueryStatus(name, EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        If (status And EnvDTE.vsCommandStatus.vsCommandStatusEnabled) <> 0 Then
            target.Exec(name, EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, False)
        End If
        ext.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
        ext.OnBeginShutdown(Nothing)
    End Sub

End Module

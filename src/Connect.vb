Imports Extensibility
Imports EnvDTE
Imports System
Imports System.Resources
Imports System.Runtime.InteropServices
Imports Office = Microsoft.Office.Core


#Region "Read me for Add-in installation and setup information."
	' When run, the Add-in wizard prepared the registry for the Add-in.
	' At a later time, if the Add-in becomes unavailable for reasons such as:
	'   1) You moved this project to a computer other than which is was originally created on.
	'   2) You chose 'Yes' when presented with a message asking if you wish to remove the Add-in.
	'   3) Registry corruption.
	' you will need to re-register the Add-in by building the C1CommandConverterSetup project 
	' by right clicking the project in the Solution Explorer, then choosing install.
	' Alternatively, you may register the Add-in manually by directly running the 
	' Register_Add-in.reg file in the projects directory, however this will not allow a newer version
	'  of the project to install pon top of an older version if newer files are added.  However, It will allow
	' you to quickly register addins that you do not have a setup for.
#End Region
	''' <summary>The object for implementing an Add-in.</summary>
	''' <seealso class='IDTExtensibility2' />
<GuidAttribute("551EC238-24B1-441E-B4BB-03FFB8042071"), ProgIdAttribute("C1CommandConverter.Connect")> _
Public Class Connect
		Implements Extensibility.IDTExtensibility2
		Implements EnvDTE.IDTCommandTarget
		Private applicationObject As EnvDTE.DTE
		Private addInInstance As EnvDTE.AddIn

#Region "IDTExtensibility2 Members"

		''' <summary>Implements the OnBeginShutdown method of the IDTExtensibility2 interface. Receives notification that the host application is being unloaded.</summary>
		''' <param term='custom'>Array of parameters that are host application specific.</param>
		''' <seealso class='IDTExtensibility2' />
		Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
		End Sub

		''' <summary>Implements the OnAddInsUpdate method of the IDTExtensibility2 interface. Receives notification that the collection of Add-ins has changed.</summary>
		''' <param term='custom'>Array of parameters that are host application specific.</param>
		''' <seealso class='IDTExtensibility2' />
		Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
		End Sub

		''' <summary>Implements the OnStartupComplete method of the IDTExtensibility2 interface. Receives notification that the host application has completed loading.</summary>
		''' <param term='custom'>Array of parameters that are host application specific.</param>
		''' <seealso class='IDTExtensibility2' />
		Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
		End Sub

		''' <summary>Implements the OnDisconnection method of the IDTExtensibility2 interface. Receives notification that the Add-in is being unloaded.</summary>
		''' <param term='RemoveMode'>Describes how the Add-in is being unloaded.</param>
		''' <param term='custom'>Array of parameters that are host application specific.</param>
		''' <seealso class='IDTExtensibility2' />
		Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
		End Sub

		''' <summary>Implements the OnConnection method of the IDTExtensibility2 interface. Receives notification that the Add-in is being loaded.</summary>
		''' <param term='application'>Root object of the host application.</param>
		''' <param term='connectMode'>Describes how the Add-in is being loaded.</param>
		''' <param term='addInInst'>Object representing this Add-in.</param>
		''' <seealso class='IDTExtensibility2' />
		Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
			applicationObject = CType(application, EnvDTE.DTE)
			addInInstance = CType(addInInst, EnvDTE.AddIn)
			' Commands and toolbar controls are registered only in the UI setup connect mode;
			' other load modes just keep the references.
			If connectMode = Extensibility.ext_ConnectMode.ext_cm_UISetup Then
				' Any failure during registration is swallowed, so the command can end up missing
				' without an error shown.
				Try
					'
					'   Remove the control if it already exists
					'
					Try
						' The full command name is the ProgId plus the name given to
						' AddNamedCommand, e.g. "C1CommandConverter.Connect" + "." +
						' "C1CommandConverter". Item throws when no such command exists, and the
						' inner Catch ignores that.
						Dim oldCmd As EnvDTE.Command = applicationObject.Commands.Item("C1CommandConverter.Connect.C1CommandConverter", -1)
						oldCmd.Delete()
					Catch ex As System.Exception
						'
						'   Do nothing
						'
					End Try

					Dim cb As Microsoft.Office.Core.CommandBarControl
					' Only the first Tools control with an empty caption is deleted, and Exit For
					' stops enumerating right after Delete changes the collection.
					For Each cb In applicationObject.CommandBars.Item("Tools").Controls
						If cb.Caption = "" Then
							cb.Delete()
							Exit For
						End If
					Next
					'
					'   Add a command to the Commands collection:
					'
					Dim cmd As EnvDTE.Command = applicationObject.Commands.AddNamedCommand(addInInstance, "C1CommandConverter", "Convert to C1Command...", "Converter for ComponentOne Menus and Toolbars for .NET", True, 0, Nothing, CType(EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled, Integer))

					' Position 1 puts the control first on the Tools bar.
					cmd.AddControl(applicationObject.CommandBars.Item("Tools"), 1)

				Catch e As System.Exception
					'
					'   If we are here, then the exception is probably because a command with that
					'   name already exists. If so there is no need to recreate the command and we 
					'   can safely ignore the exception.
					'
				End Try

			End If
		End Sub

#End Region


		Public Sub Exec(ByVal cmdName As String, ByVal executeOption As EnvDTE.vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements EnvDTE.IDTCommandTarget.Exec
			' Handled stays False for any other command or execute option, so the host keeps
			' routing them.
			handled = False
			If executeOption = EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault Then
				If cmdName = "C1CommandConverter.Connect.C1CommandConverter" Then
					handled = True
					Dim frm As New FrmConv(applicationObject)
					' ShowDialog blocks until the form closes but does not dispose it, hence the
					' explicit Dispose.
					frm.ShowDialog()
					frm.Dispose()
				End If
			End If
		End Sub

		Public Sub QueryStatus(ByVal cmdName As String, ByVal neededText As EnvDTE.vsCommandStatusTextWanted, ByRef statusOption As EnvDTE.vsCommandStatus, ByRef commandText As Object) Implements EnvDTE.IDTCommandTarget.QueryStatus
			' Status is set only when no text is requested; otherwise statusOption is returned as
			' passed in.
			If neededText = EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
				If cmdName = "C1CommandConverter.Connect.C1CommandConverter" Then
					' Adding the two status flags equals combining them with Or because they are
					' distinct bits.
					statusOption = EnvDTE.vsCommandStatus.vsCommandStatusEnabled + vsCommandStatus.vsCommandStatusSupported
				Else
					statusOption = EnvDTE.vsCommandStatus.vsCommandStatusUnsupported
				End If
			End If
		End Sub

	End Class

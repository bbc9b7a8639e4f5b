Imports System.Runtime.InteropServices
Imports Extensibility
Imports EnvDTE
Imports Microsoft.Office.Core

'''<summary>The object for implementing an Add-in.</summary>
<GuidAttribute("4D193916-194F-47B8-8485-520D7C6618BB"), ProgIdAttribute("ToolBoxLoader.Connect")> _
Public Class Connect

    Implements Extensibility.IDTExtensibility2
    Implements Global.EnvDTE.IDTCommandTarget

    '''<summary>Implements the constructor for the Add-in object. Place your initialization code within this method.</summary>
    Public Sub New()
        ' Make sure you can call this method.  Make sure you retain a reference to this instance or else the garbage collector could
        ' collect your Addin at any point
    End Sub

    Dim applicationObject As EnvDTE.DTE
    Dim addInInstance As EnvDTE.AddIn

    '''<summary>Implements the OnBeginShutdown method of the IDTExtensibility2 interface. Receives notification that the host application is being unloaded.</summary>
    '''<param term='custom'>Array of parameters that are host application specific.</param>
    '''<seealso class='IDTExtensibility2' />
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
    End Sub

    '''<summary>Implements the OnAddInsUpdate method of the IDTExtensibility2 interface. Receives notification that the Add-in collection has changed.</summary>
    '''<param term='custom'>Array of parameters that are host application specific.</param>
    '''<seealso class='IDTExtensibility2' />
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    '''<summary>Implements the OnStartupComplete method of the IDTExtensibility2 interface. Receives notification that the host application has completed loading.</summary>
    '''<param term='custom'>Array of parameters that are host application specific.</param>
    '''<seealso class='IDTExtensibility2' />
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
    End Sub

    '''<summary>Implements the OnDisconnection method of the IDTExtensibility2 interface. Receives notification that the Add-in is being unloaded.</summary>
    '''<param term='RemoveMode'>Describes how the Add-in is being unloaded.</param>
    '''<param term='custom'>Array of parameters that are host application specific.</param>
    '''<seealso class='IDTExtensibility2' />
    Public Sub OnDisconnection( _
     ByVal RemoveMode As Extensibility.ext_DisconnectMode, _
     ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection

    End Sub

    '''<summary>Implements the OnConnection method of the IDTExtensibility2 interface. Receives notification that the Add-in is being loaded.</summary>
    '''<param term='application'>Root object of the host application.</param>
    '''<param term='connectMode'>Describes how the Add-in is being loaded.</param>
    '''<param term='addInInst'>Object representing this Add-in.</param>
    '''<param term='custom'>Array of parameters that are host application specific.</param>
    '''<seealso class='IDTExtensibility2' />
    Public Sub OnConnection( _
     ByVal application As Object, _
     ByVal connectMode As Extensibility.ext_ConnectMode, _
     ByVal addInInst As Object, _
     ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection

        applicationObject = CType(application, EnvDTE.DTE)
        addInInstance = CType(addInInst, EnvDTE.AddIn)
        ' Commands are registered only in the UI setup connect mode. In every other mode the
        ' add-in just keeps the DTE and AddIn references.
        If connectMode = Extensibility.ext_ConnectMode.ext_cm_UISetup Then
            Dim command As EnvDTE.Command

            Try
                ' The host names the command by ProgId plus this name,
                ' "ToolBoxLoader.Connect.ToolBoxLoader". QueryStatus and Exec compare against
                ' that exact string, so renaming the class, namespace or command means
                ' changing both checks. Supported and Enabled are distinct bit flags, so
                ' adding them is the same as combining them with Or.
                command = applicationObject.Commands.AddNamedCommand(addInInstance, "ToolBoxLoader", "ToolBoxLoader", "Executes the command for ToolBoxLoader", True, 59, Nothing, vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled)
                ' The control goes in position 1 of the Tools menu. Any exception from
                ' registering or placing the command is swallowed, so the add-in still
                ' connects, just without the menu entry.
                command.AddControl(applicationObject.CommandBars.Item("Tools"), 1)
            Catch e As System.Exception
            End Try

        End If
    End Sub

    '''<summary>Implements the QueryStatus method of the IDTCommandTarget interface. This is called when the command's availability is updated</summary>
    '''<param term='cmdName'>The name of the command to determine state for.</param>
    '''<param term='neededText'>Text that is needed for the command.</param>
    '''<param term='statusOption'>The state of the command in the user interface.</param>
    '''<param term='commandText'>Text requested by the neededText parameter.</param>
    '''<seealso class='Exec' />
    Public Sub QueryStatus(ByVal cmdName As String, ByVal neededText As EnvDTE.vsCommandStatusTextWanted, ByRef statusOption As EnvDTE.vsCommandStatus, ByRef commandText As Object) Implements IDTCommandTarget.QueryStatus
        ' Only status requests that want no text are answered. For text requests statusOption
        ' is left as the host passed it.
        If neededText = EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
            If cmdName = "ToolBoxLoader.Connect.ToolBoxLoader" Then
                statusOption = CType(vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled, vsCommandStatus)
            Else
                ' Every other command name is reported as unsupported, so this add-in never
                ' claims it.
                statusOption = vsCommandStatus.vsCommandStatusUnsupported
            End If
        End If
    End Sub

    '''<summary>Implements the Exec method of the IDTCommandTarget interface. This is called when the command is invoked.</summary>
    '''<param term='cmdName'>The name of the command to execute.</param>
    '''<param term='executeOption'>Describes how the command should be run.</param>
    '''<param term='varIn'>Parameters passed from the caller to the command handler.</param>
    '''<param term='varOut'>Parameters passed from the command handler to the caller.</param>
    '''<param term='handled'>Informs the caller if the command was handled or not.</param>
    '''<seealso class='Exec' />
    Public Sub Exec(ByVal cmdName As String, ByVal executeOption As EnvDTE.vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements IDTCommandTarget.Exec
        ' handled stays False for other names or exec options, which lets the host route the
        ' command elsewhere.
        handled = False
        If executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault Then
            If cmdName = "ToolBoxLoader.Connect.ToolBoxLoader" Then
                handled = True
                ' Each invocation creates a new modeless form, so several loader windows can
                ' be open at once. The DTE is passed in because the form works on the host's
                ' toolbox.
                Dim loaderForm As New frmToolBoxLoader(applicationObject)
                loaderForm.Show()
            Else

            End If
        Else

        End If
    End Sub

End Class

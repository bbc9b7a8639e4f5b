' Stands in for Visual Studio: does the host's part for the ToolBoxLoader add-in on the in-memory DTE.
Module Program

    Sub Main()
        Dim host As New DevEnv
        Dim connect As New ToolBoxLoader.Connect
        Dim custom As Array = Nothing
        ' Only the UISetup connection is made, whereas Visual Studio connects the add-in again in
        ' a startup mode before running its commands.
        connect.OnConnection(Stand.For(GetType(DTE), host), Extensibility.ext_ConnectMode.ext_cm_UISetup, Stand.For(GetType(AddIn), New AddInEntry With {.ProgID = "ToolBoxLoader.Connect"}), custom)
        For Each command As NamedCommand In host.CommandBars("Tools")
            Console.WriteLine("Tools: " & command.ButtonText & " (" & command.Name & ")")
        Next

        ' A pick of the add-in's entry on the Tools menu.
        If host.CommandBars("Tools").Count > 0 Then
            Dim status As vsCommandStatus
            Dim handled As Boolean
            Dim name As String = host.CommandBars("Tools")(0).Name
            connect.QueryStatus(name, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
            If (status And vsCommandStatus.vsCommandStatusEnabled) <> 0 Then
                connect.Exec(name, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, handled)
            End If
        End If
        Do While Application.OpenForms.Count > 0
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop

        connect.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
        For Each tab As Tab In host.Windows.ToolBox.Tabs
            Console.WriteLine("Toolbox tab " & tab.Name & ": " & String.Join(" | ", tab.Items))
        Next
    End Sub

End Module

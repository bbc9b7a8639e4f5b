' Drives the add-in as the host does, with the in-memory DTE of stubs/VisualStudio as the host.
Public Class ConnectTests
    Implements IDisposable

    Const CommandName As String = "ToolBoxLoader.Connect.ToolBoxLoader"
    ReadOnly host As New DevEnv
    ReadOnly addIn As New ToolBoxLoader.Connect
    ''' <summary>
    ''' Each test gets a new random folder under the temp path, because xUnit builds a fresh
    ''' instance of this class for every test and calls Dispose after it.
    ''' </summary>
    ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())

    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "snippets"))
        ' The info file sits directly in the folder and its SnippetPath names the snippets
        ' subfolder, where the three XML files below are written.
        IO.File.WriteAllText(IO.Path.Combine(folder, "DotNetSeminarinfo.xml"), "<info><SnippetPath path=""" & folder & "/snippets"" /></info>")
        For Each name As String In {"Loops", "GeneralSeminar", "DataCode"}
            ' Each file holds one ToolBoxItem whose name is the file name plus 1, so Loops.xml
            ' yields the item Loops1 with the text "text of Loops".
            IO.File.WriteAllText(IO.Path.Combine(folder, "snippets", name & ".xml"), "<x><ToolBoxItem name=""" & name & "1"">text of " & name & "</ToolBoxItem></x>")
        Next
        ' The text file lies beside the XML files, yet the tests expect only three check boxes, so
        ' anything other than .xml must stay off the list.
        IO.File.WriteAllText(IO.Path.Combine(folder, "snippets", "notes.txt"), "")
        ' windir now names the temp folder, the one holding DotNetSeminarinfo.xml.
        Environment.SetEnvironmentVariable("windir", folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The list is copied first because closing a form removes it from OpenForms while the loop
        ' is running.
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
            form.Close()
        Next
        IO.Directory.Delete(folder, True)
    End Sub

    Private Sub Connect(ByVal mode As Extensibility.ext_ConnectMode)
        ' Stand wraps the in-memory host and add-in entry as the EnvDTE DTE and AddIn interfaces,
        ' so the add-in's calls reach DevEnv and AddInEntry.
        addIn.OnConnection(Stand.For(GetType(DTE), host), mode, Stand.For(GetType(AddIn), New AddInEntry With {.ProgID = "ToolBoxLoader.Connect"}), Nothing)
    End Sub

    Private Function OpenLoader() As ToolBoxLoader.frmToolBoxLoader
        Dim handled As Boolean
        ' Startup mode registers no command (see the first test), yet Exec must still open the
        ' loader.
        Connect(Extensibility.ext_ConnectMode.ext_cm_Startup)
        addIn.Exec(CommandName, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, handled)
        Assert.True(handled)
        ' Single fails when no loader form is open, or more than one.
        Return Application.OpenForms.OfType(Of ToolBoxLoader.frmToolBoxLoader)().Single()
    End Function

    Private Shared Function Boxes(ByVal form As Form) As List(Of CheckBox)
        ' The check boxes come in the form's Controls order, and the assertions rely on that order
        ' being alphabetical by file name.
        Return form.Controls.OfType(Of CheckBox)().ToList()
    End Function

    <Fact>
    Public Sub UISetupPlacesTheCommandFirstOnToolsAndOtherModesRegisterNothing()
        Connect(Extensibility.ext_ConnectMode.ext_cm_Startup)
        ' Neither startup mode may add a named command.
        Connect(Extensibility.ext_ConnectMode.ext_cm_AfterStartup)
        Assert.Empty(host.Commands.Named)
        ' With "Other" already on the Tools bar, the check below shows that UISetup inserts at
        ' position 1, which is list index 0, ahead of it.
        host.CommandBars("Tools").Add(New NamedCommand With {.Name = "Other"})
        Connect(Extensibility.ext_ConnectMode.ext_cm_UISetup)
        Assert.Equal(CommandName, host.Commands.Named.Single().Name)
        Assert.Equal({CommandName, "Other"}, host.CommandBars("Tools").Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub QueryStatusAnswersOnlyItsOwnCommandAndOnlyWithoutText()
        Dim status As vsCommandStatus
        addIn.QueryStatus(CommandName, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled, status)
        addIn.QueryStatus("Other.Command", vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusUnsupported, status)
        ' Latched is preset so the next call, which asks for a name text, is shown to leave status
        ' untouched.
        status = vsCommandStatus.vsCommandStatusLatched
        addIn.QueryStatus(CommandName, vsCommandStatusTextWanted.vsCommandStatusTextWantedName, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusLatched, status)
    End Sub

    <Fact>
    Public Sub ExecListsTheSnippetFilesSortedWithTheSeminarFilesLockedAndLeavesOtherNames()
        ' handled starts as True so the assertion proves Exec resets it to False for a command
        ' that is not its own.
        Dim handled As Boolean = True
        addIn.Exec("Other.Command", vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, handled)
        Assert.False(handled)
        Dim form = OpenLoader()
        Assert.Equal({"DataCode", "GeneralSeminar", "Loops"}, Boxes(form).Select(Function(b) b.Text))
        ' DataCode and GeneralSeminar come already checked and cannot be changed; only Loops is
        ' left for the user.
        Assert.Equal({True, True, False}, Boxes(form).Select(Function(b) b.Checked))
        Assert.Equal({False, False, True}, Boxes(form).Select(Function(b) b.Enabled))
        Assert.True(form.Controls("cmdLoad").Visible)
    End Sub

    <Fact>
    Public Sub LoadReplacesTheTabsOfCheckedFilesAndRemovesTheOthers()
        ' tabs is the stub's live list, so it shows every later change the add-in makes.
        Dim tabs = host.Windows.ToolBox.Tabs
        ' A Loops tab exists beforehand, and the first load must delete it because Loops is
        ' unchecked.
        host.Windows.ToolBox.Add("Loops")
        Dim form = OpenLoader()
        CType(form.Controls("cmdLoad"), Button).PerformClick()
        Assert.Equal({"DataCode", "GeneralSeminar"}, tabs.Select(Function(t) t.Name))
        ' The stub records each item as "name: text", taken from the name attribute and inner text
        ' of ToolBoxItem.
        Assert.Equal({"DataCode1: text of DataCode"}, tabs(0).Items)
        Boxes(form)(2).Checked = True
        CType(form.Controls("cmdLoad"), Button).PerformClick()
        ' Loops is checked now, and sorting is needed because the order of the re-added tabs is
        ' not asserted.
        Assert.Equal({"DataCode", "GeneralSeminar", "Loops"}, tabs.Select(Function(t) t.Name).OrderBy(Function(n) n))
        ' Loading again replaces the Loops tab rather than duplicating it or its item.
        Assert.Equal({"Loops1: text of Loops"}, tabs.Single(Function(t) t.Name = "Loops").Items)
        Assert.Equal("Done", form.Controls("lblStatus").Text)
        ' The truncated XML makes the next load fail, which must show up in the status label.
        IO.File.WriteAllText(IO.Path.Combine(folder, "snippets", "Loops.xml"), "<x><ToolBoxItem name=""Loops1"">")
        CType(form.Controls("cmdLoad"), Button).PerformClick()
        Assert.StartsWith("An error occurred in loading toolbox", form.Controls("lblStatus").Text)
    End Sub

    <Fact>
    Public Sub CloseClosesTheLoader()
        Dim form = OpenLoader()
        CType(form.Controls("cmdClose"), Button).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

End Class

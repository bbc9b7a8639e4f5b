' Lists the XML snippet files in a configured folder as check boxes and, on the load button,
' rebuilds a Visual Studio Toolbox tab for each checked file. The constructor keeps the DTE object
' and calls LoadSnippets. LoadSnippets reads the folder through GetFilePath, stores it in sPath
' and passes it to GetFiles, which lays out the boxes. On click, LoadSnippetsForSelectedTabs walks
' the form's controls. It deletes each same-named tab through DeleteTab, then calls SetupSnippets
' for the checked ones. SetupSnippets adds that file's items from sPath.
Imports EnvDTE
Imports System.Xml
Imports System.IO

Partial Public Class frmToolBoxLoader
    Inherits System.Windows.Forms.Form

    Public Sub New(ByVal CurrentDTE As EnvDTE.DTE)
        MyBase.New()
        System.Windows.Forms.Cursor.Current = Cursors.Arrow

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        applicationObject = CurrentDTE
        ' Runs after InitializeComponent because GetFiles sets cmdLoad.Visible and adds controls
        ' to the form.
        LoadSnippets()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Root automation object from the add-in; DeleteTab and SetupSnippets reach the Toolbox window
    ''' through it.
    ''' </summary>
    Dim applicationObject As EnvDTE.DTE
    ''' <summary>
    ''' Set once in LoadSnippets; SetupSnippets joins it with each file name to load the file.
    ''' </summary>
    Dim sPath As String

    ''' <summary>
    ''' Reads DotNetSeminarinfo.xml from the folder in the windir environment variable and returns
    ''' an attribute of an element named sPathType at any depth. With no match the loop never runs
    ''' and the result is Nothing.
    ''' </summary>
    Function GetFilePath(ByVal sPathType As String) As String
        'Pulling Seminar settings from XML file
        Dim doc As New XmlDocument()
        Dim nodeList As XmlNodeList
        Dim node As XmlNode

        Dim sFilePath, sWinDir As String
        Dim sFileName As String = "DotNetSeminarinfo.xml"
        sWinDir = CStr(Environment.GetEnvironmentVariables()("windir"))
        sFileName = sWinDir + "\" + sFileName
        doc.Load(sFileName)

        nodeList = doc.SelectNodes("//" + sPathType)
        For Each node In nodeList
            ' Attributes(0) takes the first attribute whatever its name, and each match overwrites
            ' the last, so the final element wins.
            sFilePath = node.Attributes(0).Value
        Next
        Return sFilePath
    End Function

    Sub LoadSnippets()
        sPath = GetFilePath("SnippetPath")
        Dim di As IO.DirectoryInfo
        ' In Visual Basic, Nothing compares equal to "", so a missing setting also skips the scan.
        If sPath = "" Then
        Else
            Try
                di = New IO.DirectoryInfo(sPath)
                GetFiles(di)
            Catch ex As Exception
                MessageBox.Show(("An error occurred in searching for files in " + sPath))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Works in two passes. The first collects matching file names into aryFiles, growing it one
    ''' slot per match. The second sorts those names and creates one positioned check box per name.
    ''' </summary>
    Sub GetFiles(ByVal dir As DirectoryInfo)
        Cursor.Current = Cursors.WaitCursor
        Dim aryFiles() As String = {}
        Dim item As Object
        Dim fi As FileInfo
        Dim sTabName, sFile As String
        Dim iGeneralSeminar, iExtension As Integer
        Dim iCount As Integer = 0
        Dim iDataCode As Integer
        Dim iIndex As Integer = 0
        Dim iLeft As Integer = 64
        Dim iTop As Integer = 120
        Dim iRowHeight As Integer = 20
        Dim mycheck As CheckBox
        Dim fsiItems As FileSystemInfo()
        fsiItems = dir.GetFileSystemInfos()
        For Each item In fsiItems
            Try
                ' Directories are skipped; cmdLoad shows as soon as any file is seen, XML or not.
                If TypeOf (item) Is FileInfo Then
                    cmdLoad.Visible = True
                    fi = CType(item, FileInfo)
                    sTabName = fi.Name
                    iExtension = sTabName.IndexOf(".xml")
                    ' Requiring an index above 0 ignores a name that starts with ".xml". Because
                    ' the match can be anywhere, "a.xml.bak" also qualifies.
                    If iExtension > 0 Then
                        ReDim Preserve aryFiles(iIndex)
                        aryFiles(iIndex) = sTabName
                        iCount = iCount + 1
                        iIndex = iIndex + 1
                    End If
                End If

            Catch ex As Exception
                MsgBox(("An error occured in processing XML snippet files -- " + ex.Message))
            End Try
        Next item

        Array.Sort(aryFiles)
        iCount = 0
        iIndex = 0
        ' For an empty array UBound is -1, so no boxes are made.
        Do While iIndex <= UBound(aryFiles)
            Try
                sTabName = aryFiles(iIndex)
                If sTabName <> "" Then
                    mycheck = New CheckBox
                    ' Columns hold 15 boxes. Before the 16th, 31st and 46th box, iLeft moves 170
                    ' pixels and iTop resets, so box 16 sits at (234,120). Boxes past 60 keep
                    ' running down the fourth column.
                    If (iCount = 15 Or iCount = 30 Or iCount = 45) Then
                        iLeft = iLeft + 170
                        iTop = 120
                    End If
                    iExtension = sTabName.IndexOf(".xml")
                    If iExtension > 0 Then
                        sFile = sTabName.Substring(0, iExtension)
                        iCount = iCount + 1
                        ' The "CodeSnippet" prefix is how LoadSnippetsForSelectedTabs finds these
                        ' boxes among the other controls.
                        mycheck.Name = ("CodeSnippet" & iCount)
                        mycheck.Text = sFile
                        ' Tag keeps the full file name for SetupSnippets, while Text holds the
                        ' name before ".xml", which DeleteTab matches against tab names.
                        mycheck.Tag = sTabName
                        mycheck.Size = New Size(150, 24)
                        mycheck.ForeColor = Color.Red
                        iGeneralSeminar = InStr(sTabName, "GeneralSeminar")
                        iDataCode = InStr(sTabName, "DataCode")
                        ' Names containing "GeneralSeminar" or "DataCode" are checked and locked,
                        ' so they load on every click.
                        If (iGeneralSeminar <> 0 Or iDataCode <> 0) Then
                            mycheck.Checked = True
                            mycheck.Enabled = False
                        Else
                            mycheck.Checked = False
                        End If
                        mycheck.Location = New Point(iLeft, iTop)
                        iTop = iTop + iRowHeight
                        Me.Controls.Add(mycheck)
                    End If
                End If
            Catch ex As Exception
                MsgBox(("An error occured in processing the array of files -- " + ex.Message))
            End Try
            iIndex = iIndex + 1
        Loop
        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Deletes the matching tab for every prefixed box, checked or not. This drops tabs for
    ''' unchecked files and rebuilds checked ones instead of adding duplicates.
    ''' </summary>
    Sub LoadSnippetsForSelectedTabs()
        Dim iControl As Integer
        For Each objControl As Control In Me.Controls
            ' Index 0 means the name must start with the prefix.
            iControl = objControl.Name.IndexOf("CodeSnippet")
            If iControl = 0 Then
                Dim currentCheckBox As CheckBox
                ' The conversion from Control to CheckBox happens at run time, so a non-CheckBox
                ' control named with this prefix would throw.
                currentCheckBox = objControl
                Call Me.DeleteTab(currentCheckBox.Text)
                If (currentCheckBox.Checked = True) Then
                    ' Tag serves as both file name and tab name; SetupSnippets strips the
                    ' extension from the second.
                    SetupSnippets(currentCheckBox.Tag, currentCheckBox.Tag)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does a single pass in directory order, without sorting. It makes one column break, 160
    ''' pixels right, once 15 boxes exist, and it drops errors silently.
    ''' </summary>
    Sub GetFilesOrigWorkingCode(ByVal dir As DirectoryInfo)
        Dim item As Object
        Dim fi As FileInfo
        Dim sTabName, sFile As String
        Dim iGeneralSeminar, iExtension As Integer
        Dim iCount As Integer = 0
        Dim iDataCode As Integer
        Dim iLeft As Integer = 64
        Dim iTop As Integer = 120
        Dim iRowHeight As Integer = 20
        Dim mycheck As CheckBox
        Dim fsiItems As FileSystemInfo()
        fsiItems = dir.GetFileSystemInfos()
        For Each item In fsiItems

            Try
                If TypeOf (item) Is FileInfo Then
                    cmdLoad.Visible = True
                    fi = CType(item, FileInfo)
                    sTabName = fi.Name
                    iExtension = sTabName.IndexOf(".xml")
                    If iCount = 15 Then
                        iLeft = iLeft + 160
                        iTop = 120
                    End If
                    If iExtension > 0 Then
                        sFile = sTabName.Substring(0, iExtension)
                        mycheck = New CheckBox
                        iCount = iCount + 1
                        mycheck.Name = ("CodeSnippet" & iCount)
                        mycheck.Text = sFile
                        mycheck.Tag = sTabName
                        mycheck.Size = New Size(134, 24)
                        mycheck.ForeColor = Color.Red
                        iGeneralSeminar = InStr("GeneralSeminar", sTabName)
                        iDataCode = InStr("DataCode", sTabName)
                        If (iGeneralSeminar <> 0 Or iDataCode <> 0) Then
                            mycheck.Checked = True
                            mycheck.Enabled = False
                        Else
                            mycheck.Checked = False
                        End If
                        mycheck.Location = New Point(iLeft, iTop)
                        iTop = iTop + iRowHeight
                        Me.Controls.Add(mycheck)
                    End If
                End If
            Catch ex As Exception
            End Try

        Next item

    End Sub

    ''' <summary>
    ''' Loads the file from sPath and creates a tab named without ".xml". It adds one text item per
    ''' ToolBoxItem element, using the first attribute as the item name and the inner text as the
    ''' data, then activates the tab.
    ''' </summary>
    Sub SetupSnippets(ByVal sFileName As String, ByVal sTabName As String)

        Dim doc As New XmlDocument()
        Cursor.Current = Cursors.WaitCursor
        Dim nodeList As XmlNodeList
        Dim node As XmlNode
        Dim index As Short

        Try
            sFileName = sPath + "\" + sFileName
            doc.Load(sFileName)
            ' InStr is 1-based: for "Data.xml" it returns 5, and Substring(0, 4) gives "Data".
            index = InStr(sTabName, ".xml")
            If index > 0 Then
                sTabName = sTabName.Substring(0, index - 1)
            End If

            nodeList = doc.SelectNodes("//ToolBoxItem")

            Dim oToolBox As EnvDTE.ToolBox

            oToolBox = applicationObject.Windows.Item("ToolBox").Object

            Dim oToolBoxTab As ToolBoxTab
            ' Adds without checking for an existing tab; LoadSnippetsForSelectedTabs deletes the
            ' old one beforehand.
            oToolBoxTab = oToolBox.ToolBoxTabs.Add(sTabName)
            For Each node In nodeList
                oToolBoxTab.ToolBoxItems.Add(node.Attributes(0).Value, node.InnerText, EnvDTE.vsToolBoxItemFormat.vsToolBoxItemFormatText)
            Next node
            oToolBoxTab.Activate()
        Catch
            ' Overwriting lblStatus here stops cmdLoad_Click from replacing the message with
            ' "Done".
            lblStatus.Text = "An error occurred in loading toolbox " + Err.Description
        End Try
        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Scans tabs by 1-based index and deletes the first exact name match. It exits at once, since
    ''' the collection has just shrunk. Per-tab errors are appended to lblErrors and the scan
    ''' continues.
    ''' </summary>
    Public Sub DeleteTab(ByVal sTabName As String)
        Dim I As Integer
        Dim sTemp As String
        Dim oToolBox As EnvDTE.ToolBox

        oToolBox = applicationObject.Windows.Item("ToolBox").Object
        For I = 1 To oToolBox.ToolBoxTabs.Count
            Try
                sTemp = oToolBox.ToolBoxTabs.Item(I).Name
                If sTemp = sTabName Then
                    oToolBox.ToolBoxTabs.Item(I).Delete()
                    Exit For
                End If
            Catch
                lblErrors.Text = lblErrors.Text + " ; " + sTabName + " - " + Err.Description
            End Try
        Next I
    End Sub

    Private Sub cmdLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLoad.Click
        lblStatus.Text = "Loading Code Now"
        LoadSnippetsForSelectedTabs()
        ' "Done" appears only if no SetupSnippets failure changed the status text.
        If lblStatus.Text = "Loading Code Now" Then lblStatus.Text = "Done"
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Close()
    End Sub

End Class

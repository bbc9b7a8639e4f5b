' Stands in for Visual Studio: the DTE members that the ToolBoxLoader add-in calls, held in memory.
' Stand hands each call on an EnvDTE interface to the plain object behind it, member by member name.

Public Class Stand
    Inherits DispatchProxy

    Public Target As Object

    Public Shared Function [For](ByVal type As Type, ByVal target As Object) As Object
        Dim proxy As Stand = GetType(DispatchProxy).GetMethod("Create").MakeGenericMethod(type, GetType(Stand)).Invoke(Nothing, Nothing)
        proxy.Target = target
        Return proxy
    End Function

    Protected Overrides Function Invoke(ByVal method As MethodInfo, ByVal args As Object()) As Object
        Dim result As Object = Target.GetType().GetMethod(method.Name).Invoke(Target, args)
        If result Is Nothing OrElse Not method.ReturnType.IsInterface OrElse method.ReturnType.IsInstanceOfType(result) Then Return result
        Return [For](method.ReturnType, result)
    End Function
End Class

Public Class DevEnv
    Public ReadOnly Property Commands As New CommandTable
    ' Each command bar is the list of the commands placed on it.
    Public ReadOnly Property CommandBars As New Dictionary(Of String, List(Of NamedCommand)) From {{"Tools", New List(Of NamedCommand)}}
    Public ReadOnly Property Windows As New WindowList
End Class

Public Class AddInEntry
    Public Property ProgID As String
End Class

Public Class CommandTable
    Public ReadOnly Named As New List(Of NamedCommand)

    ''' <summary>
    ''' Ignores the tooltip, bitmap, UI context and disabled flags, and adds a second entry for a
    ''' name already held, where Visual Studio raises an error.
    ''' </summary>
    Public Function AddNamedCommand(ByVal addIn As AddIn, ByVal name As String, ByVal buttonText As String, ByVal tooltip As String, ByVal msoButton As Boolean, ByVal bitmap As Integer, ByRef contextUIGUIDs As Object(), ByVal disabledFlags As Integer) As NamedCommand
        Dim command As New NamedCommand With {.Name = addIn.ProgID & "." & name, .ButtonText = buttonText}
        Named.Add(command)
        Return command
    End Function
End Class

Public Class NamedCommand
    Public Property Name As String
    Public Property ButtonText As String

    ' Positions on a command bar count from 1.
    Public Function AddControl(ByVal owner As Object, ByVal position As Integer) As Object
        CType(owner, List(Of NamedCommand)).Insert(position - 1, Me)
        ' Returns Nothing, where the real AddControl returns the new command bar control.
        Return Nothing
    End Function
End Class

Public Class WindowList
    Public ReadOnly Property ToolBox As New ToolBox

    Public Function Item(ByVal index As Object) As ToolWindow
        If CStr(index) <> "ToolBox" Then Throw New ArgumentException("No window " & CStr(index))
        Return New ToolWindow With {.Object = Stand.For(GetType(EnvDTE.ToolBox), ToolBox)}
    End Function
End Class

Public Class ToolWindow
    Public Property [Object] As Object
End Class

Public Class ToolBox
    Public ReadOnly Tabs As New List(Of Tab)

    Public ReadOnly Property ToolBoxTabs As ToolBox
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Tabs.Count
        End Get
    End Property

    ' Tabs count from 1.
    Public Function Item(ByVal index As Object) As Tab
        Return Tabs(CInt(index) - 1)
    End Function

    Public Function Add(ByVal name As String) As Tab
        Dim tab As New Tab With {.Name = name, .Owner = Me}
        Tabs.Add(tab)
        Console.WriteLine("Tab added: " & name)
        Return tab
    End Function
End Class

Public Class Tab
    Public Property Name As String
    Public Owner As ToolBox
    ' Each item as "name: text".
    Public ReadOnly Items As New List(Of String)

    Public ReadOnly Property ToolBoxItems As Tab
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' The format argument is ignored; every item is stored as text.
    ''' </summary>
    Public Function Add(ByVal name As String, ByVal data As Object, ByVal format As vsToolBoxItemFormat) As Object
        Items.Add(name & ": " & CStr(data))
        Console.WriteLine("Item added to " & Me.Name & ": " & name & ": " & CStr(data))
        Return Nothing
    End Function

    Public Sub Delete()
        Owner.Tabs.Remove(Me)
        Console.WriteLine("Tab deleted: " & Name)
    End Sub

    Public Sub Activate()
        Console.WriteLine("Tab activated: " & Name)
    End Sub
End Class

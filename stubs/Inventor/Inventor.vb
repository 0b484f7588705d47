' Stand-in for the host program's object model (the CAD host can't be had here): only the
' types and members that the add-in calls, on plain lists. A build for the real host
' references the host's interop assembly instead.

Public Interface ApplicationAddInServer
    Sub Activate(AddInSiteObject As ApplicationAddInSite, FirstTime As Boolean)
    Sub Deactivate()
    ReadOnly Property Automation As Object
    Sub ExecuteCommand(CommandID As Integer)
End Interface

Public Class ApplicationAddInSite
    Public Application As Application
End Class

Public Class Application
    Public ReadOnly UserInterfaceManager As New UserInterfaceManager
    Public ReadOnly CommandManager As New CommandManager
    Public ReadOnly ApplicationAddIns As New ApplicationAddIns

    Public Sub New()
        ' Only the ZeroDoc ribbon exists in this stub, while the host also has ribbons for parts,
        ' assemblies, drawings and other document kinds.
        UserInterfaceManager.Ribbons.Keep(New Ribbon With {.RibbonTabs = New RibbonTabs With {.Application = Me}}, "ZeroDoc", "ZeroDoc")
    End Sub
End Class

Public Class UserInterfaceManager
    Public ReadOnly Ribbons As New NamedObjects(Of Ribbon)
End Class

Public Class UserInterfaceEvents
End Class

Public Class CommandManager
    Public ReadOnly ControlDefinitions As New ControlDefinitions
End Class

''' <summary>An object that its collection finds by internal name.</summary>
Public Class NamedObject
    Public DisplayName, InternalName As String
    Friend Owner As IList

    Public Overridable Sub Delete()
        Owner.Remove(Me)
    End Sub
End Class

Public Class NamedObjects(Of T As NamedObject)
    Inherits List(Of T)

    Public Overloads ReadOnly Property Item(InternalName As String) As T
        Get
            ' A name that no object has gives Nothing in this stub, unlike the host's collections,
            ' which throw.
            Return Find(Function(o) o.InternalName = InternalName)
        End Get
    End Property

    Friend Function Keep(o As T, DisplayName As String, InternalName As String) As T
        o.DisplayName = DisplayName
        o.InternalName = InternalName
        o.Owner = Me
        Add(o)
        Return o
    End Function
End Class

Public Class Ribbon
    Inherits NamedObject
    Public RibbonTabs As RibbonTabs
End Class

Public Class RibbonTabs
    Inherits NamedObjects(Of RibbonTab)
    Friend Application As Application

    Public Overloads Function Add(DisplayName As String, InternalName As String, ClientId As String) As RibbonTab
        Return Keep(New RibbonTab With {.Application = Application}, DisplayName, InternalName)
    End Function
End Class

Public Class RibbonTab
    Inherits NamedObject
    Public Application As Application
    Public ReadOnly RibbonPanels As New RibbonPanels
End Class

Public Class RibbonPanels
    Inherits NamedObjects(Of RibbonPanel)

    Public Overloads Function Add(DisplayName As String, InternalName As String, ClientId As String) As RibbonPanel
        Return Keep(New RibbonPanel, DisplayName, InternalName)
    End Function
End Class

Public Class RibbonPanel
    Inherits NamedObject
    Public ReadOnly CommandControls As New CommandControls
End Class

''' <summary>The buttons that a panel shows.</summary>
Public Class CommandControls
    Inherits List(Of ButtonDefinition)

    Public Sub AddButton(ButtonDefinition As ButtonDefinition, UseLargeIcon As Boolean, ShowText As Boolean)
        Add(ButtonDefinition)
        ButtonDefinition.ShownIn.Add(Me)
    End Sub
End Class

Public Class ControlDefinitions
    Inherits NamedObjects(Of ButtonDefinition)

    Public Function AddButtonDefinition(DisplayName As String, InternalName As String, Classification As CommandTypesEnum,
                                        ClientId As String, DescriptionText As String, ToolTipText As String,
                                        StandardIcon As Object, LargeIcon As Object) As ButtonDefinition
        Return Keep(New ButtonDefinition, DisplayName, InternalName)
    End Function
End Class

Public Enum CommandTypesEnum
    kNonShapeEditCmdType
End Enum

Public Class ButtonDefinition
    Inherits NamedObject
    Public Event OnExecute(Context As NameValueMap)
    Friend ReadOnly ShownIn As New List(Of CommandControls)

    ''' <summary>Raises OnExecute, as a click on the button does.</summary>
    Public Sub Execute()
        RaiseEvent OnExecute(New NameValueMap)
    End Sub

    ''' <summary>Takes the definition out, and the buttons that show it.</summary>
    Public Overrides Sub Delete()
        MyBase.Delete()
        For Each controls In ShownIn
            controls.Remove(Me)
        Next
    End Sub
End Class

Public Class NameValueMap
End Class

Public Class ApplicationAddIns
    Inherits List(Of ApplicationAddIn)
End Class

Public Class ApplicationAddIn
    Public DisplayName As String
    Public Activated As Boolean

    Public Sub Activate()
        ' Only the flag changes in this stub, while the host's Activate also loads the add-in.
        Activated = True
    End Sub

    Public Sub Deactivate()
        Activated = False
    End Sub
End Class

' Stand-in for the external command and application interfaces of Autodesk.Revit.UI and
' Autodesk.Revit.Attributes (Revit API, not available here).
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI

    Public Enum Result
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    Public Interface IExternalApplication
        Function OnStartup(application As UIControlledApplication) As Result
        Function OnShutdown(application As UIControlledApplication) As Result
    End Interface

    Partial Public Class ExternalCommandData
        Private ReadOnly _application As UIApplication

        Friend Sub New(application As UIApplication)
            _application = application
        End Sub

        Public ReadOnly Property Application As UIApplication
            Get
                Return _application
            End Get
        End Property

        Public ReadOnly Property JournalData As IDictionary(Of String, String) = New Dictionary(Of String, String)
    End Class

    Partial Public Class UIControlledApplication
        Private ReadOnly _application As UIApplication
        Friend ReadOnly Panels As New List(Of RibbonPanel)

        Friend Sub New(application As UIApplication)
            _application = application
        End Sub

        Public Function CreateRibbonPanel(panelName As String) As RibbonPanel
            Dim panel As New RibbonPanel(panelName)
            Panels.Add(panel)
            Return panel
        End Function

        Public Function GetRibbonPanels() As List(Of RibbonPanel)
            Return New List(Of RibbonPanel)(Panels)
        End Function
    End Class

    Partial Public Class RibbonPanel
        Private ReadOnly _name As String
        Friend ReadOnly Items As New List(Of RibbonItem)

        Friend Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public Function AddItem(itemData As RibbonItemData) As RibbonItem
            Dim item As New PushButton(DirectCast(itemData, PushButtonData))
            Items.Add(item)
            Return item
        End Function
    End Class

    Public MustInherit Class RibbonItemData
        Private ReadOnly _name As String

        Protected Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public Property ToolTip As String
    End Class

    Public Class ButtonData
        Inherits RibbonItemData

        Protected Sub New(name As String, text As String)
            MyBase.New(name)
            Me.Text = text
        End Sub

        Public Property Text As String
    End Class

    Public Class PushButtonData
        Inherits ButtonData

        Public Sub New(name As String, text As String, assemblyName As String, className As String)
            MyBase.New(name, text)
            Me.AssemblyName = assemblyName
            Me.ClassName = className
        End Sub

        Public Property AssemblyName As String
        Public Property ClassName As String
    End Class

    Public MustInherit Class RibbonItem
        Public MustOverride ReadOnly Property Name As String
    End Class

    Public Class PushButton
        Inherits RibbonItem

        Friend ReadOnly Data As PushButtonData

        Friend Sub New(data As PushButtonData)
            Me.Data = data
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return Data.Name
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.Revit.Attributes

    Public Enum TransactionMode
        Automatic = 0
        Manual = 1
        [ReadOnly] = 2
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute

        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub

        Public ReadOnly Property Mode As TransactionMode
    End Class

End Namespace

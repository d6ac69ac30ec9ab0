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
    End Class

    Partial Public Class UIControlledApplication
        Friend ReadOnly Panels As New List(Of RibbonPanel)

        Friend Sub New()
        End Sub

        Public Function CreateRibbonPanel(panelName As String) As RibbonPanel
            ' panelName is ignored here, so the panel carries no name; in Revit the new panel gets
            ' that name.
            Dim panel As New RibbonPanel()
            Panels.Add(panel)
            Return panel
        End Function
    End Class

    Partial Public Class RibbonPanel
        Friend ReadOnly Items As New List(Of RibbonItem)

        Friend Sub New()
        End Sub

        Public Function AddItem(itemData As PushButtonData) As RibbonItem
            Dim item As New RibbonItem(itemData)
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class PushButtonData
        Public Sub New(name As String, text As String, assemblyName As String, className As String)
            Me.Name = name
            Me.Text = text
            Me.AssemblyName = assemblyName
            Me.ClassName = className
        End Sub

        Public ReadOnly Property Name As String
        Public Property Text As String
        Public Property AssemblyName As String
        Public Property ClassName As String
    End Class

    ''' <summary>A push button on a panel (Revit's PushButton); the host reads its data.</summary>
    Public Class RibbonItem
        Friend ReadOnly Data As PushButtonData

        Friend Sub New(data As PushButtonData)
            Me.Data = data
        End Sub
    End Class

End Namespace

Namespace Autodesk.Revit.Attributes

    Public Enum TransactionMode
        Manual = 1
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute

        ''' <summary>
        ''' The mode is dropped and the attribute has no Mode property, unlike Revit's, which
        ''' reports the mode it was given.
        ''' </summary>
        Public Sub New(mode As TransactionMode)
        End Sub
    End Class

End Namespace

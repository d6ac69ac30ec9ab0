' Stand-in for Autodesk.Revit.DB.InstanceVoidCutUtils and the work-plane flip of FamilyInstance
' (Revit API, not available here). An element keeps the ids of the instances whose voids cut it in
' its "VoidCuts" property (ids separated by spaces); walls, floors, ceilings, roofs and structural
' framing and columns can be cut. A flipped work plane is the instance's "WorkPlaneFlipped" property.
Imports System.Globalization
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Public NotInheritable Class InstanceVoidCutUtils

        Private Sub New()
        End Sub

        Public Shared Function CanBeCutWithVoid(element As Element) As Boolean
            If element Is Nothing OrElse element.Category Is Nothing Then Return False
            Select Case CType(element.Category.Id.IntegerValue, BuiltInCategory)
                Case BuiltInCategory.OST_Walls, BuiltInCategory.OST_Floors, BuiltInCategory.OST_Ceilings, BuiltInCategory.OST_Roofs,
                     BuiltInCategory.OST_StructuralFraming, BuiltInCategory.OST_StructuralColumns
                    Return True
            End Select
            Return False
        End Function

        Public Shared Function InstanceVoidCutExists(element As Element, cuttingInstance As Element) As Boolean
            Return Cuts(element).Contains(cuttingInstance.Id.ToString())
        End Function

        Public Shared Sub AddInstanceVoidCut(document As Document, element As Element, cuttingInstance As Element)
            document.AssertModifiable()
            If Not CanBeCutWithVoid(element) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The element cannot be cut with a void instance.")
            If InstanceVoidCutExists(element, cuttingInstance) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The instance already cuts the element.")
            Dim ids = Cuts(element)
            ids.Add(cuttingInstance.Id.ToString())
            element.SetProperty("VoidCuts", String.Join(" ", ids))
        End Sub

        Private Shared Function Cuts(element As Element) As List(Of String)
            Dim text = element.GetProperty("VoidCuts")
            Return If(String.IsNullOrEmpty(text), New List(Of String), New List(Of String)(text.Split(" "c)))
        End Function
    End Class

    Partial Public Class FamilyInstance

        ''' <summary>Work-plane based instances (those with a host or a point location) can flip their work plane.</summary>
        Public ReadOnly Property CanFlipWorkPlane As Boolean
            Get
                Return Record.Location IsNot Nothing AndAlso Not Record.Location.IsCurve
            End Get
        End Property

        Public Property IsWorkPlaneFlipped As Boolean
            Get
                Return GetProperty("WorkPlaneFlipped") = "True"
            End Get
            Set(value As Boolean)
                If Not CanFlipWorkPlane Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The instance's work plane cannot be flipped.")
                Document.AssertModifiable()
                SetProperty("WorkPlaneFlipped", value.ToString(CultureInfo.InvariantCulture))
            End Set
        End Property
    End Class

End Namespace

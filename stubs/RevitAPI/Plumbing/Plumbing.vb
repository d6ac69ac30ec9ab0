' Stand-in for Autodesk.Revit.DB.Plumbing (Pipe, PipeType, PlumbingUtils) (Revit API, not
' available here).
Namespace Autodesk.Revit.DB.Plumbing

    Partial Public Class Pipe
        Inherits MEPCurve

        Friend Overrides ReadOnly Property ConnectorDomain As Domain
            Get
                Return Domain.DomainPiping
            End Get
        End Property
    End Class

    Partial Public Class PipeType
        Inherits MEPCurveType
    End Class

    Public NotInheritable Class PlumbingUtils
        Private Sub New()
        End Sub

        ''' <summary>Splits the pipe at the point; the new pipe runs from the point to the old end.</summary>
        Public Shared Function BreakCurve(document As Document, pipeId As ElementId, ptBreak As XYZ) As ElementId
            Dim pipe = TryCast(document.GetElement(pipeId), Pipe)
            If pipe Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The element is not a pipe.")
            Return pipe.BreakAt(ptBreak)
        End Function
    End Class

End Namespace

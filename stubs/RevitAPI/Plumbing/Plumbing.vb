' Stand-in for Autodesk.Revit.DB.Plumbing (Pipe, PipeType) (Revit API, not available here).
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

End Namespace

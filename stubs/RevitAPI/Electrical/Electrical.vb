' Stand-in for Autodesk.Revit.DB.Electrical (CableTray, Conduit and their base) (Revit API, not
' available here).
Namespace Autodesk.Revit.DB.Electrical

    Partial Public MustInherit Class CableTrayConduitBase
        Inherits MEPCurve

        Friend Overrides ReadOnly Property ConnectorDomain As Domain
            Get
                Return Domain.DomainCableTrayConduit
            End Get
        End Property
    End Class

    Partial Public Class CableTray
        Inherits CableTrayConduitBase
    End Class

    Partial Public Class Conduit
        Inherits CableTrayConduitBase
    End Class

End Namespace

' Stand-in for Autodesk.Revit.ApplicationServices.Application.ShortCurveTolerance (Revit API, not
' available here): the shortest curve the model takes, in feet.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.ApplicationServices

    Partial Public Class Application

        Public ReadOnly Property ShortCurveTolerance As Double
            Get
                Return Curve.ShortCurveTolerance
            End Get
        End Property
    End Class

End Namespace

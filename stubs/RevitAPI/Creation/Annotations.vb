' Stand-in for Revit's view annotations (Revit API, not available here): Document.Create.NewTextNote
' and NewDetailCurve, TextAlignFlags with Revit's values, TextNote.Coord and View.Scale. A note or detail line
' belongs to its view ("OwnerViewId"); a note keeps its origin ("Coord") and text.
Imports Autodesk.Revit.DB
Imports RevitStandIn

Namespace Autodesk.Revit.DB

    Public Enum TextAlignFlags
        TEF_ALIGN_LEFT = 64
        TEF_ALIGN_CENTER = 128
        TEF_ALIGN_RIGHT = 256
        TEF_ALIGN_TOP = 512
        TEF_ALIGN_MIDDLE = 1024
        TEF_ALIGN_BOTTOM = 2048
    End Enum

    Partial Public Class View
        ''' <summary>The view's scale ("Scale" property), 100 when not set.</summary>
        Public ReadOnly Property Scale As Integer
            Get
                Dim text = GetProperty("Scale")
                Return If(text Is Nothing, 100, Integer.Parse(text, Globalization.CultureInfo.InvariantCulture))
            End Get
        End Property
    End Class

    Partial Public Class TextNote
        Public ReadOnly Property Coord As XYZ
            Get
                Return LocationRecord.Parse(GetProperty("Coord"))
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.Revit.Creation

    Partial Public Class Document

        Public Function NewTextNote(view As View, origin As XYZ, baseVec As XYZ, upVec As XYZ, lineWidth As Double, textAlign As TextAlignFlags, text As String) As TextNote
            If view Is Nothing Then Throw New ArgumentNullException(NameOf(view))
            Dim note = DirectCast(_document.CreateElement("TextNote", BuiltInCategory.OST_TextNotes, "Text"), TextNote)
            note.SetProperty("OwnerViewId", view.Id.ToString())
            note.SetProperty("Coord", LocationRecord.Format(origin))
            note.Text = text
            Return note
        End Function

        Public Function NewDetailCurve(view As View, geometryCurve As Curve) As DetailCurve
            If view Is Nothing Then Throw New ArgumentNullException(NameOf(view))
            Dim line = DirectCast(_document.CreateElement("DetailLine", BuiltInCategory.OST_Lines, "Detail Line"), DetailCurve)
            line.SetProperty("OwnerViewId", view.Id.ToString())
            line.GeometryCurve = geometryCurve
            Return line
        End Function

    End Class

End Namespace

' Picks a distance parameter from a family instance according to the "ConnectionType" rule value,
' and defines small containers that pair elements with geometry. WidthDtata holds an index with a
' width and a coefficient. BeamData pairs a beam instance with its curve. InsertedElementInfo
' records an inserted element together with its host, location line, projected point and rotation
' face.
Imports Autodesk.Revit.DB
Imports TelveTor.ElementUtils
Imports ZenneNia.Extentions.MEP.Common
Imports ZenneNia.Extentions.Common.Serializations

Partial Public Class ElementInserRules
    Inherits Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRules

    ''' <summary>
    ''' "H" reads the wall-distance parameter and "V" reads the deck-distance parameter. Any other
    ''' value, a missing rule parameter or any exception during the lookup returns Nothing, so
    ''' callers must check the result.
    ''' </summary>
    Private Function GetDistanceToParameter(ByVal oFamilyInstance As FamilyInstance) As Parameter
        Try
            Dim ruleParameter As RuleParameters.RuleParameter = Me._ruleParameterSet.GetRuleParameter("ConnectionType")
            Select Case ruleParameter.ValueString
                Case "H"
                    Return ParameterUtils.GetParameter(oFamilyInstance, HangersManager.DistanceToWall_ParameterName)
                Case "V"
                    Return ParameterUtils.GetParameter(oFamilyInstance, HangersManager.DistanceToDeck_ParameterName)
            End Select
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Class WidthDtata
        Public Index As Integer
        Public Width As Double
        Public WidthCoeficient As Double

        ''' <summary>
        ''' WidthCoeficient is not set here and stays 0.0 until a caller assigns it.
        ''' </summary>
        Friend Sub New(ByVal idx As Integer, ByVal widthValue As Double)
            Index = idx
            Width = widthValue
        End Sub
    End Class

    Friend Class BeamData
        Public Beam As FamilyInstance
        Public Curve As Curve

        Public Sub New()
        End Sub

        Public Sub New(ByVal Beam As FamilyInstance, ByVal Curve As Curve)
            Me.Beam = Beam
            Me.Curve = Curve
        End Sub
    End Class

    Friend Class InsertedElementInfo
        Friend Inserted As Element
        Friend Host As Element
        Friend locationLine As Curve
        Friend pointProject As XYZ
        Friend oRotateFace As PlanarFace

        Public Sub New(ByVal Inserted As Element, ByVal Host As Element, ByVal locationLine As Curve, ByVal pointProject As XYZ, ByVal oRotateFace As PlanarFace)
            Me.Inserted = Inserted
            Me.Host = Host
            Me.locationLine = locationLine
            Me.pointProject = pointProject
            Me.oRotateFace = oRotateFace
        End Sub
    End Class

End Class

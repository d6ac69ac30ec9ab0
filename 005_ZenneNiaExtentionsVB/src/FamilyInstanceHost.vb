' Works out how a Revit family is hosted and supplies host-type choices for display. GetHostTypes
' builds a two-column table of Id and localized Name for five host types, taking each label from
' TranslateHostTypesBased. GetFamilyHostType classifies a symbol first from its category and
' parameters, then from the family's hosting behavior, and falls back to point-based on any
' failure. GetFamilyHostType_120323 opens the family for editing and inspects its contents in a
' fixed order: a parameter, then walls, floors, roofs, line elements and ceilings. It closes the
' family document without saving before each return.
Imports Autodesk.Revit.DB
Imports Tallenex.Mui
Imports TelveTor.ElementUtils
Imports ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration

Public Class FamilyInstanceHost

    ''' <summary>
    ''' Each row stores the enum value as Id, so a list bound to this table can map a selection
    ''' straight back to a HostType. Rows appear in the order point, line, face, ceiling, wall.
    ''' </summary>
    Friend Shared Function GetHostTypes() As DataTable
        Dim dt As New DataTable("HostTypes")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")
        dt.Rows.Add(HostType.PointBased, TranslateHostTypesBased(HostType.PointBased))
        dt.Rows.Add(HostType.LineBased, TranslateHostTypesBased(HostType.LineBased))
        dt.Rows.Add(HostType.FaceBased, TranslateHostTypesBased(HostType.FaceBased))
        dt.Rows.Add(HostType.CeilingBased, TranslateHostTypesBased(HostType.CeilingBased))
        dt.Rows.Add(HostType.WallBased, TranslateHostTypesBased(HostType.WallBased))
        Return dt
    End Function

    ''' <summary>
    ''' A host type with no case here, such as FloorBased or RoofBased, yields an empty string.
    ''' </summary>
    Friend Shared Function TranslateHostTypesBased(ByVal oFamilyInstanceHost As HostType) As String
        Select Case oFamilyInstanceHost
            Case HostType.PointBased
                Return Localization.GetString("labelPointBased")
            Case HostType.CeilingBased
                Return Localization.GetString("labelCeilingBased")
            Case HostType.FaceBased
                Return Localization.GetString("labelFaceBased")
            Case HostType.LineBased
                Return Localization.GetString("labelLineBased")
            Case HostType.WallBased
                Return Localization.GetString("labelWallBased")
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' The line-based check applies only to two specific category ids. Finding either of two
    ''' built-in parameters on the symbol returns LineBased before the hosting behavior is
    ''' consulted. The inner Try swallows errors from this check so that classification can
    ''' continue.
    ''' </summary>
    Public Shared Function GetFamilyHostType(ByVal oDocument As Document, ByVal oFamilySymbol As FamilySymbol) As HostType
        Try
            Try
                If oFamilySymbol.Category.Id.IntegerValue = -2001320 Or oFamilySymbol.Category.Id.IntegerValue = -2000151 Then
                    Dim oParameter As Parameter = ParameterUtils.GetParameter(oFamilySymbol, CType(-1001306, BuiltInParameter))
                    If oParameter IsNot Nothing Then
                        Return HostType.LineBased
                    End If
                    oParameter = ParameterUtils.GetParameter(oFamilySymbol, CType(-1001375, BuiltInParameter))
                    If oParameter IsNot Nothing Then
                        Return HostType.LineBased
                    End If
                End If
            Catch exParameter As Exception
            End Try
            ' Each listed hosting behavior maps to one host type. A behavior without a case, or an
            ' exception here, falls through to the final PointBased return.
            Select Case HostUtils.GetFamilyHostingBehavior(oFamilySymbol.Family)
                Case FamilyHostingBehavior.Ceiling
                    Return HostType.CeilingBased
                Case FamilyHostingBehavior.Face
                    Return HostType.FaceBased
                Case FamilyHostingBehavior.Floor
                    Return HostType.FloorBased
                Case FamilyHostingBehavior.Roof
                    Return HostType.RoofBased
                Case FamilyHostingBehavior.Wall
                    Return HostType.WallBased
                Case FamilyHostingBehavior.None
                    Return HostType.PointBased
            End Select
        Catch ex As Exception
        End Try
        Return HostType.PointBased
    End Function

    ''' <summary>
    ''' Checks return as soon as one matches, so their order sets the priority. For example, a
    ''' family containing both a wall and a floor is reported as wall-based. Closing with False
    ''' discards the family document without saving it.
    ''' </summary>
    Public Shared Function GetFamilyHostType_120323(ByVal oDocument As Document, ByVal oFamily As Family) As HostType
        Dim oCollector As FilteredElementCollector
        Dim oElements As List(Of Element)
        Dim oCategoryFilter As ElementCategoryFilter
        Dim oClassFilter As ElementClassFilter
        Dim oFamilyDocument As Document = oDocument.EditFamily(oFamily)
        Dim oFamilyManager As FamilyManager = oFamilyDocument.FamilyManager
        ' A non-null family parameter for this built-in id is taken to mean the family is
        ' face-based.
        Dim oFamilyParameter As FamilyParameter = oFamilyManager.Parameter(CType(-1001320, BuiltInParameter))
        If oFamilyParameter IsNot Nothing Then
            oFamilyDocument.Close(False)
            Return HostType.FaceBased
        End If

        ' A new collector is created for each query because WherePasses narrows the collector it
        ' is called on. Reusing the same collector would stack the earlier filters onto the next
        ' query.
        oCollector = New FilteredElementCollector(oFamilyDocument)
        oClassFilter = New ElementClassFilter(GetType(Wall))
        oElements = CType(oCollector.WherePasses(oClassFilter).ToElements(), List(Of Element))
        If oElements.Count > 0 Then
            oFamilyDocument.Close(False)
            Return HostType.WallBased
        End If

        oCollector = New FilteredElementCollector(oFamilyDocument)
        oElements = Nothing
        oClassFilter = New ElementClassFilter(GetType(Floor))
        oElements = CType(oCollector.WherePasses(oClassFilter).ToElements(), List(Of Element))
        If oElements.Count > 0 Then
            oFamilyDocument.Close(False)
            Return HostType.FloorBased
        End If

        oCollector = New FilteredElementCollector(oFamilyDocument)
        oElements = Nothing
        oClassFilter = New ElementClassFilter(GetType(RoofBase))
        oElements = CType(oCollector.WherePasses(oClassFilter).ToElements(), List(Of Element))
        If oElements.Count > 0 Then
            oFamilyDocument.Close(False)
            Return HostType.RoofBased
        End If

        oCollector = New FilteredElementCollector(oFamilyDocument)
        oElements = Nothing
        oCategoryFilter = New ElementCategoryFilter(CType(-2000083, BuiltInCategory))
        oElements = CType(oCollector.WherePasses(oCategoryFilter).ToElements(), List(Of Element))
        If oElements.Count > 0 Then
            ' A line element qualifies only if it is a ModelLine with the filtered category id and
            ' the family also exposes the length parameter. A matching line without that parameter
            ' is skipped. Errors while reading the parameter are ignored, and the loop continues.
            For Each oElement As Element In oElements
                If TypeOf oElement Is ModelLine Then
                    Dim oLine As Element = oElement
                    If oLine.Category IsNot Nothing AndAlso oLine.Category.Id.IntegerValue = -2000083 Then
                        Try
                            Dim oLengthParameter As FamilyParameter = oFamilyManager.Parameter(CType(-1001306, BuiltInParameter))
                            If oLengthParameter IsNot Nothing Then
                                oFamilyDocument.Close(False)
                                Return HostType.LineBased
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
        End If

        oCollector = New FilteredElementCollector(oFamilyDocument)
        oElements = Nothing
        oCategoryFilter = New ElementCategoryFilter(CType(-2000038, BuiltInCategory))
        oElements = CType(oCollector.WherePasses(oCategoryFilter).ToElements(), List(Of Element))
        If oElements.Count > 0 Then
            For Each oElement As Element In oElements
                ' The first CeilingAndFloor element in this category decides CeilingBased.
                If TypeOf oElement Is CeilingAndFloor Then
                    oFamilyDocument.Close(False)
                    Return HostType.CeilingBased
                End If
            Next
        End If

        ' With no earlier match, the family is treated as point-based.
        oFamilyDocument.Close(False)
        Return HostType.PointBased
    End Function

End Class

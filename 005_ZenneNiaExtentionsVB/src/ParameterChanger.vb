' Copies parameter values from one Revit element to another and builds a table of element
' insertion rule types. ParameterChanger loads its default list of parameter names from AppDomain
' data when it is constructed. The public Change overloads take names from that list, from an
' explicit array, or from the target's parameters in one group; the Boolean and group overloads
' send each name through the private Change, which checks storage and parameter types before
' writing. Every public overload swallows errors per parameter, so one failing parameter does not
' stop the rest, and then regenerates the target's document. Rule.GetElementInserRulesTypes
' supplies Id/Name rows from the library's rules list, or a fixed fallback set.
Imports TelveTor.ElementUtils
Imports ZenneNia.Extentions.Common.Controls

Public Class ParameterChanger

    ''' <summary>
    ''' Names copied by the Boolean overload of Change. The field stays Nothing if the AppDomain
    ''' slot is empty or the cast fails, and that overload then copies nothing.
    ''' </summary>
    Private _paramNames As List(Of String) = Nothing

    Public Sub New(ByVal dataGridView As System.Data.DataTable)
        If _paramNames Is Nothing Then
            Try
                ' Reads the list stored in the current AppDomain under a global key. A cast
                ' failure is swallowed and leaves the field Nothing.
                _paramNames = CType(AppDomain.CurrentDomain.GetData(GlobalConstantsBid.InsertElementsSelectedFields_Global), List(Of String))
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies each stored name through the type-checked private Change, then optionally writes the
    ''' source element's integer id into the target's "HostID" parameter. Nothing is copied, HostID
    ''' included, when no name list was loaded.
    ''' </summary>
    Public Sub Change(ByVal elementFrom As Autodesk.Revit.DB.Element, ByVal ElementTo As Autodesk.Revit.DB.Element, ByVal addHostId As Boolean)
        Try

            If _paramNames IsNot Nothing Then
                For Each n As String In _paramNames
                    Change(elementFrom, ElementTo, n)
                Next
                Try
                    If addHostId Then
                        Dim hostID As Int32 = elementFrom.Id.IntegerValue
                        ParameterUtils.SetParameterValue(ElementTo, "HostID", hostID)
                    End If
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try

        Try
            ' Regeneration runs even when copying failed, so the model reflects whatever values
            ' were written before the caller reads them.
            ElementTo.Document.Regenerate()
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Copies the given names directly through ParameterUtils, without the storage-type and
    ''' parameter-type checks of the private Change. SetParameterValue decides whether a mismatched
    ''' value is accepted.
    ''' </summary>
    Public Sub Change(ByVal elementFrom As Autodesk.Revit.DB.Element, ByVal ElementTo As Autodesk.Revit.DB.Element, ByVal names As String())
        Try

            For Each n In names

                Try
                    Dim val As Object = ParameterUtils.GetParameterValueInstaceOrType(elementFrom, n)

                    ' A missing parameter or a Nothing value on the source leaves the target
                    ' untouched.
                    If val IsNot Nothing Then

                        ParameterUtils.SetParameterValue(ElementTo, n, val)
                    End If

                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception

        End Try

        Try
            ElementTo.Document.Regenerate()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies, by display name, every parameter of the target that belongs to the given group and
    ''' has a value on the source. Does nothing when either element is Nothing.
    ''' </summary>
    Public Sub Change(ByVal elementFrom As Autodesk.Revit.DB.Element, ByVal elementTo As Autodesk.Revit.DB.Element, ByVal group As Autodesk.Revit.DB.BuiltInParameterGroup)


        If elementTo IsNot Nothing AndAlso elementFrom IsNot Nothing Then
            Try
                ' Two names are never copied: the localized label of this built-in parameter and
                ' the literal "Slope". Comparing against the label makes the first exclusion match
                ' whatever the UI language is.
                Dim excludedName As String = Autodesk.Revit.DB.LabelUtils.GetLabelFor(CType(-1140224, Autodesk.Revit.DB.BuiltInParameter))
                Dim slopeName As String = "Slope"

                For Each p As Autodesk.Revit.DB.Parameter In ParameterUtils.ParametersSet(elementTo)
                    Try

                        If p.Definition.ParameterGroup = group Then

                            If p.Definition.Name = excludedName Then
                                Continue For
                            End If
                            If p.Definition.Name = slopeName Then
                                Continue For
                            End If

                            ' This read only filters out names with no source value. The private
                            ' Change reads the value again, together with its Parameter.
                            Dim val As Object = ParameterUtils.GetParameterValueInstaceOrType(elementFrom, p.Definition.Name)

                            If val IsNot Nothing Then

                                Change(elementFrom, elementTo, p.Definition.Name)
                            End If
                        End If

                    Catch ex As Exception

                    End Try
                Next

            Catch ex As Exception

            End Try
            Try
                elementTo.Document.Regenerate()
            Catch ex As Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Maps source names to target names by a '#' suffix. For example, a target parameter "Width#2"
    ''' in the group receives the source's "Width" value, and "A#B#C" reads "A". Names without '#',
    ''' or starting with '#' (empty prefix), are skipped. Values are written without type checks.
    ''' </summary>
    Public Sub Change_(ByVal elementFrom As Autodesk.Revit.DB.Element, ByVal elementTo As Autodesk.Revit.DB.Element, ByVal group As Autodesk.Revit.DB.BuiltInParameterGroup)
        Try

            For Each p As Autodesk.Revit.DB.Parameter In ParameterUtils.ParametersSet(elementTo)
                Try

                    If p.Definition.ParameterGroup = group Then

                        Dim pn As String() = p.Definition.Name.Split("#"c)
                        If pn.Length > 1 AndAlso Not String.IsNullOrEmpty(pn(0)) Then
                            Dim pNameFrom As String = pn(0)
                            Dim val As Object = ParameterUtils.GetParameterValueInstaceOrType(elementFrom, pNameFrom)
                            If val IsNot Nothing Then
                                ParameterUtils.SetParameterValue(elementTo, p.Definition.Name, val)
                            End If
                        End If
                    End If

                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception

        End Try

        Try
            elementTo.Document.Regenerate()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the field itself, possibly Nothing, so changes the caller makes to the list affect
    ''' later Change calls.
    ''' </summary>
    Public Function GetParametersNames() As List(Of String)
        Return _paramNames
    End Function


    ''' <summary>
    ''' Writes one named value only when all of these hold: the source parameter exists and has a
    ''' value, the target has a parameter with the same name, and both share storage type and
    ''' parameter type. For example, a Double length is not written into a Double area parameter.
    ''' </summary>
    Private Sub Change(ByVal elementFrom As Autodesk.Revit.DB.Element, ByVal elementTo As Autodesk.Revit.DB.Element, ByVal name As String)

        Try

            Dim paramFrom As Autodesk.Revit.DB.Parameter = Nothing
            ' This overload also hands back the source Parameter, which is needed below for its
            ' storage type and definition.
            Dim val As Object = ParameterUtils.GetParameterValueInstaceOrType(elementFrom, name, paramFrom)

            If val IsNot Nothing AndAlso paramFrom IsNot Nothing Then


                Dim paramTo As Autodesk.Revit.DB.Parameter = ParameterUtils.GetParameter(elementTo, name)

                ' When DocumentUtils.IsActiveUIDocument returns False for the two documents,
                ' ElementId-stored values are not copied, because an ElementId identifies an
                ' element only within its own document.
                If Not DocumentUtils.IsActiveUIDocument(elementFrom.Document, elementTo.Document) Then


                    If paramFrom.StorageType = Autodesk.Revit.DB.StorageType.ElementId Or paramTo.StorageType = Autodesk.Revit.DB.StorageType.ElementId Then

                        Return

                    End If

                End If

                If paramTo IsNot Nothing Then

                    If paramFrom.StorageType = paramTo.StorageType AndAlso paramFrom.Definition.ParameterType = paramTo.Definition.ParameterType Then

                        ParameterUtils.SetParameterValue(elementTo, name, val)


                    End If
                End If

            End If

        Catch ex As Exception

        End Try


    End Sub

End Class

''' <summary>
''' Pairs an insertion rule type with its list of rule parameters. The shared function lists the
''' available rule types as a table.
''' </summary>
Public Class Rule

    Public RulesType As ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType
    Public RuleParameters As List(Of ZenneNia.Extentions.Common.Serializations.RuleParameters.RuleParameter)

    ''' <summary>
    ''' Builds a two-column table, integer Id and string Name. Rules come from the list found at the
    ''' library location; when that list is Nothing, a fixed set of enum values with localized
    ''' labels is used instead.
    ''' </summary>
    Public Shared Function GetElementInserRulesTypes(ByVal _libraryLocation As String) As System.Data.DataTable

        Dim dt As New System.Data.DataTable("ElementInserRulesTypes")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name")

        Dim rulesList = Global.ZenneNia.Extentions.InsertElements.InsertElements.InsertElementsControler.GetRulesList(_libraryLocation)

        If rulesList IsNot Nothing Then

            For Each r In rulesList.Rules

                ' Each name is resolved through Mui.Localization from the rule's code, so the
                ' displayed text follows the current language.
                dt.Rows.Add(r.Rule, Mui.Localization.GetString(r.mlCode))

            Next
        Else

            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_LocationPoint, Mui.Localization.GetString("labelLocationPoint"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_Plinth, Mui.Localization.GetString("labelPlinth"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_Ceiling, Mui.Localization.GetString("labelCeiling"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_NearDoor, Mui.Localization.GetString("labelNearDoors"))

            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_FaceCurveIntersection, Mui.Localization.GetString("labelFaceCurveIntersection"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_LocationPointBottom, Mui.Localization.GetString("labelLocationPointBottom"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_LocationPointTop, Mui.Localization.GetString("labelLocationPointTop"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_ColumnBeamConnection, Mui.Localization.GetString("labelColumnBeamConnection"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_Lintel, Mui.Localization.GetString("labelLintel"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_LocationLineBottomFace, Mui.Localization.GetString("labelLocationLineBottomFace"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_LocationLineTopFace, Mui.Localization.GetString("labelLocationLineTopFace"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_LocationLine, Mui.Localization.GetString("labelLocationLine"))

            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_UnderWindowsPower, Mui.Localization.GetString("labelUnderWindowsPower"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_UnderWindowsPower1, Mui.Localization.GetString("labelUnderWindowsPower1"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_UnderWindowsPower3, Mui.Localization.GetString("labelUnderWindowsPower3"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_LocationLineVertical, Mui.Localization.GetString("labelLocationLineVertical"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_QuoinerstoneSplitterCurves, Mui.Localization.GetString("labelSplitMEPcurves"))
            dt.Rows.Add(Global.ZenneNia.Extentions.InsertElements.InsertElements.ElementInserRulesType.En_ElementInWalls, Mui.Localization.GetString("labelElementsInWall"))
        End If

        ' Sorting applies to DefaultView only. The rows in dt keep the order they were added in,
        ' so callers must bind to the view to see names in alphabetical order.
        dt.DefaultView.Sort = "Name"
        Return dt


    End Function


End Class

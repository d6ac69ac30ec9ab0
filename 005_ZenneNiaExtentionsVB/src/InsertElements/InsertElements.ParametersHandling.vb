' Reads parameter definitions of the chosen elements into parameter tables of _dsData, offers
' category selection across all open documents, and runs the grouping and parameter dialogs.
' InitParameters creates empty InstanceParameters and TypeParameters tables, and
' GetParametersElement fills them with one row per parameter name. ProceedParametersTables then
' derives ParametersList, ParametersGroups and an empty SelectedParameters table for the dialogs.
' These steps expect a fresh _dsData, because a DataSet rejects a second table with the same name.
' ChooseCategory, ConfigureGrouping and RunConfig read or replace categoriesAndGroups.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports TelveTor.ElementUtils
Imports TelveTor.Utilities

Imports Tallenex.Mui
Imports ZenneNia.Extentions.Common
Imports ZenneNia.Extentions.Common.Controls.Modify2.Controllers
Imports ZenneNia.Extentions.Utilities

Namespace InsertElements
Partial Public Class InsertElements
    ''' <summary>
    ''' One layout serves instance and type parameters. ParameterGroupEnum is typed so distinct
    ''' groups can later be taken from it and cast back to BuiltInParameterGroup.
    ''' </summary>
    Private Sub InitParameters(ByVal TableName As String)
        'Manage instance parameters
        Dim dt As New DataTable(TableName)
        dt.Columns.Add("Name")
        dt.Columns.Add("ParameterGroup")
        ' new values
        dt.Columns.Add("ParameterGroupEnum", GetType(BuiltInParameterGroup))
        dt.Columns.Add("DisplayUnitType")
        dt.Columns.Add("StorageType")
        dt.Columns.Add("IsReadOnly", GetType(Boolean))

        _dsData.Tables.Add(dt)
    End Sub

    '----------------------------------------------------------------------------------------------
    Private Function GetParameters(oElement As Element, oCategory As Category, dtSelectedElements As DataTable) As Boolean
        Try
            GetParametersElement(dtSelectedElements)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Expects both parameter tables to exist and each row to hold an Element in ElementObject.
    ''' Instance parameters and those of the element's type go to separate tables, de-duplicated by
    ''' name across all elements, so each table lists the union of names.
    ''' </summary>
    Private Sub GetParametersElement(dtSelectedElements As DataTable)
        Dim dtInstance As DataTable = _dsData.Tables("InstanceParameters")
        Dim dtType As DataTable = _dsData.Tables("TypeParameters")

        ' Get element's parameters
        Dim currentElement As Element = Nothing
        For Each drSelectedElement As DataRow In dtSelectedElements.Rows
            currentElement = CType(drSelectedElement("ElementObject"), Element)
            For Each p As Parameter In ParameterUtils.ParametersSet(currentElement)
                ProceedParameterRow(p, dtInstance)
            Next

            Dim elementType As Element = ElementInfoUtils.GetObjectTypeAsElement(currentElement, Nothing)
            If elementType IsNot Nothing Then
                For Each p As Parameter In ParameterUtils.ParametersSet(elementType)
                    ProceedParameterRow(p, dtType)
                Next
            End If
            ' Adds a "Type" pseudo-row for each FamilyInstance without checking for an existing
            ' one; such rows have no StorageType and later become "System".
            AddPropertiesToParameters(dtType, currentElement)
        Next
        ProceedParametersTables()
    End Sub

    ''' <summary>
    ''' The view is filtered on the SqlEncode'd name, and a row is added only when none matches. The
    ''' first element seen therefore decides the stored group, units and read-only state. The
    ''' RowFilter stays set afterwards until ProceedParametersTables clears it.
    ''' </summary>
    Private Sub ProceedParameterRow(oParameter As Parameter, ByRef oDataTable As DataTable)
        If oParameter.Definition Is Nothing Then
            Return
        End If
        oDataTable.DefaultView.RowFilter = "Name='" & DataSetUtilities.SqlEncode(oParameter.Definition.Name) & "'"
        If oDataTable.DefaultView.Count = 0 Then
            Dim dr As DataRow = oDataTable.NewRow
            dr.Item("Name") = oParameter.Definition.Name
            dr.Item("ParameterGroup") = oParameter.Definition.ParameterGroup
            dr.Item("ParameterGroupEnum") = oParameter.Definition.ParameterGroup
            ' Double parameters store their display unit; if reading it throws, no row is added
            ' for the parameter. Integer parameters store the definition's parameter type in the
            ' same column, and other storage types leave it empty.
            If oParameter.StorageType = StorageType.Double Then
                Try
                    dr.Item("DisplayUnitType") = oParameter.DisplayUnitType.ToString
                Catch ex As Exception
                    Return
                End Try
            End If
            If oParameter.StorageType = StorageType.Integer Then
                dr.Item("DisplayUnitType") = oParameter.Definition.ParameterType.ToString
            End If
            dr.Item("IsReadOnly") = oParameter.IsReadOnly

            dr.Item("StorageType") = oParameter.StorageType.ToString
            oDataTable.Rows.Add(dr)
        End If
    End Sub
    '----------------------------------------------------------------------------------------------
    Private Sub ProceedParametersTables()
        Dim dtInstance As DataTable = _dsData.Tables("InstanceParameters")
        Dim dtType As DataTable = _dsData.Tables("TypeParameters")
        dtInstance.DefaultView.RowFilter = ""
        dtType.DefaultView.RowFilter = ""

        'This table will contain the values for "Parameter : Definition.ParameterGroup"
        Dim dtTypeInstance As DataTable =
            dtInstance.DefaultView.ToTable(True, "ParameterGroupEnum")
        ' ToTable with distinct set gives one row per group value; three instance parameters in
        ' two groups give two rows.
        dtTypeInstance.TableName = "InstanceParametersGroups"
        Me._dsData.Tables.Add(dtTypeInstance)

        'This table will contain the values for "Parameter : Definition.ParameterGroup"
        Dim dtTypeType As DataTable =
            dtType.DefaultView.ToTable(True, "ParameterGroupEnum")
        dtTypeType.TableName = "TypeParametersGroups"
        Me._dsData.Tables.Add(dtTypeType)

        dtTypeInstance.Columns.Add("ParameterGroup")
        dtTypeType.Columns.Add("ParameterGroup")
        dtTypeInstance.Columns.Add("Description")
        dtTypeType.Columns.Add("Description")
        dtTypeInstance.Columns.Add("ParameterType")
        dtTypeType.Columns.Add("ParameterType")

        ' Each group row gets its LabelUtils label, its enum name, and whether it came from
        ' instance or type parameters.
        For Each dr As DataRow In dtTypeInstance.Rows
            Dim ParameterGroupEnum As BuiltInParameterGroup = CType(dr.Item("ParameterGroupEnum"), BuiltInParameterGroup)
            dr.Item("Description") = LabelUtils.GetLabelFor(ParameterGroupEnum)
            dr.Item("ParameterGroup") = ParameterGroupEnum.ToString
            dr.Item("ParameterType") = "Instance"
        Next
        For Each dr As DataRow In dtTypeType.Rows
            Dim ParameterGroupEnum As BuiltInParameterGroup = CType(dr.Item("ParameterGroupEnum"), BuiltInParameterGroup)
            dr.Item("Description") = LabelUtils.GetLabelFor(ParameterGroupEnum)
            dr.Item("ParameterGroup") = ParameterGroupEnum.ToString
            dr.Item("ParameterType") = "Type"
        Next


        dtInstance.Columns.Add("Description")
        dtType.Columns.Add("Description")
        dtInstance.Columns.Add("ParameterType")
        dtType.Columns.Add("ParameterType")

        For Each dr As DataRow In dtInstance.Rows
            Dim ParameterGroupEnum As BuiltInParameterGroup = CType(dr.Item("ParameterGroupEnum"), BuiltInParameterGroup)
            dr.Item("Description") = LabelUtils.GetLabelFor(ParameterGroupEnum)
            dr.Item("ParameterType") = "Instance"
        Next
        For Each dr As DataRow In dtType.Rows
            Dim ParameterGroupEnum As BuiltInParameterGroup = CType(dr.Item("ParameterGroupEnum"), BuiltInParameterGroup)
            dr.Item("Description") = LabelUtils.GetLabelFor(ParameterGroupEnum)

            ' Rows without a StorageType are the pseudo-rows from AddPropertiesToParameters, so
            ' they are marked "System" rather than "Type".
            If dr.Item("StorageType") Is DBNull.Value Then
                dr.Item("ParameterType") = "System"

            Else
                dr.Item("ParameterType") = "Type"
            End If
        Next

        ' ParametersList copies the instance table keyed on Name, and the type rows are merged in.
        ' A type row whose Name is already present merges into that row instead of being added, so
        ' each name appears once. Instance "Mark" and type "Mark" give one row with the type row's
        ' values, and duplicate "Type" pseudo-rows collapse the same way.
        Dim dt As DataTable
        dt = dtInstance.Copy
        dt.PrimaryKey = New DataColumn() {dt.Columns("Name")}
        dt.TableName = "ParametersList"
        dt.Merge(dtType)
        Me._dsData.Tables.Add(dt)
        dt.DefaultView.Sort = "ParameterType, Description, Name"

        ' ParametersGroups has no key, so the merge appends. A group used by both instance and
        ' type parameters appears twice, once per ParameterType.
        Dim dt1 As DataTable
        dt1 = dtTypeInstance.Copy
        dt1.TableName = "ParametersGroups"
        dt1.Merge(dtTypeType)
        dt1.DefaultView.Sort = "ParameterType, Description"
        Me._dsData.Tables.Add(dt1)

        'to create structure
        Dim dt2 As DataTable
        ' Clone copies columns and the Name key but no rows, giving the empty SelectedParameters
        ' table the dialog fills.
        dt2 = dt.Clone
        dt2.TableName = "SelectedParameters"
        Me._dsData.Tables.Add(dt2)

        'We do not need the Type - Type Parameters table anymore
        _dsData.Tables.Remove(dtType)
        'We do not need the old groups table anymore
        _dsData.Tables.Remove(dtTypeInstance)
        ' Of the source tables only InstanceParameters stays in _dsData.
        _dsData.Tables.Remove(dtTypeType)

        ' Marks every row unchanged, so later dialog edits register as changes.
        _dsData.AcceptChanges()
    End Sub

    ''' <summary>
    ''' The pseudo-row uses BuiltInParameterGroup.INVALID and is read-only.
    ''' </summary>
    Private Sub AddPropertiesToParameters(parameterTable As DataTable, sourceElement As Element)
        If TypeOf (sourceElement) Is FamilyInstance Then
            Dim dr As DataRow
            dr = parameterTable.NewRow
            dr.Item("Name") = "Type"
            dr.Item("ParameterGroup") = "Type"
            dr.Item("ParameterGroupEnum") = BuiltInParameterGroup.INVALID

            dr.Item("IsReadOnly") = True

            parameterTable.Rows.Add(dr)
        End If
    End Sub

    ''' <summary>
    ''' Scans each document from DocumentUtils.GetAllDocuments, recording per category the first
    ''' element that passes the model-category check. It then asks the user for a category and
    ''' returns the recorded element. The local oElement and oCategory shadow the class fields, so
    ''' callers assign the result themselves. The result is Nothing when openForm is False, the
    ''' dialog is cancelled, or nothing was recorded for the choice.
    ''' </summary>
    Public Function ChooseCategory(Optional formText As String = Nothing,
                                    Optional ByRef listCatDic As Dictionary(Of String, Object) = Nothing,
                                    Optional openForm As Boolean = True,
                                    Optional multiSelect As Boolean = False,
                                    Optional caption As String = Nothing) As Element
        Dim oElement As Element = Nothing
        Dim eDocumentList As List(Of Document) = _
            TelveTor.ElementUtils.DocumentUtils.GetAllDocuments(_uiApp.ActiveUIDocument.Document)

        ' Rebuilt on each call and keyed by category name, so a category found in several
        ' documents keeps the first document's entry.
        listCatDic = New Dictionary(Of String, Object)
        Dim elementsByCategory As New Dictionary(Of Integer, Object) 'categoryId, element
        For Each docLoop As Document In eDocumentList
            Dim cats As Categories = docLoop.Settings.Categories
            For Each node As Category In cats
                Dim filteredCollector As FilteredElementCollector
                Dim enumerator As IEnumerator(Of Element)

                filteredCollector = New FilteredElementCollector(docLoop)
                enumerator = filteredCollector.WherePasses(New ElementCategoryFilter(node.Id)).GetEnumerator

                Dim filteredElementsIEnumerable = From elementX In filteredCollector Select elementX
                Dim typedCollectors = New TypedEnumerable(Of Element)(enumerator)

                ' One element per category is enough, so the loop exits after recording it.
                ' Elements without a category or outside model categories are passed over.
                For Each foundElement As Element In typedCollectors
                    If foundElement Is Nothing Then
                        Continue For
                    End If
                    Dim validElementFound As Boolean
                    validElementFound = False
                    If foundElement.Category Is Nothing Then
                        Continue For
                    End If
                    If Not foundElement Is Nothing AndAlso
                        Not CategoryUtils.IsElementOfModelCategory(foundElement, foundElement.Document.Settings.Categories) Then

                        ' go to the next model category
                        Continue For
                    End If

                    ' In both energy work modes every element is skipped, so nothing is recorded
                    ' and any choice yields Nothing.
                    If modifyParametersMode = FormElementsBid.WorkMode.FromAnalyseEnergy Then Continue For
                    If modifyParametersMode = FormElementsBid.WorkMode.ModifyEnergy Then Continue For

                    If Not listCatDic.ContainsKey(foundElement.Category.Name) Then
                        listCatDic.Add(foundElement.Category.Name, foundElement.Category)
                        elementsByCategory.Add(foundElement.Category.Id.IntegerValue, foundElement)
                    End If
                    validElementFound = True
                    If validElementFound Then
                        Exit For
                    End If
                Next
            Next
        Next


        If openForm = False Then Return Nothing

        Dim frmCaption As String
        frmCaption = Localization.GetString("buttonSelectCategory")
        If formText IsNot Nothing Then frmCaption = formText
        Dim oCategory As Category
        Dim listCategories As New List(Of Category)

        Dim frmSelectCategory As New BID.ModifyElementsCategories(_uiApp.ActiveUIDocument.Document)

        frmSelectCategory.preselectedCategories = GetPreselectedCategories()
        frmSelectCategory.multiSelect = multiSelect
        Dim categorySelected As Boolean = frmSelectCategory.PromptSelectCategory
        listCategories = frmSelectCategory.selectedCategories

        If categorySelected = True Then
            ' A confirmed choice replaces the category list. Single-select needs exactly one
            ' category, while multi-select records every chosen category and returns the first
            ' one's element. SelectedElements is cleared so PrepareElements does not reuse the old
            ' selection.
            If Me.categoriesAndGroups Is Nothing Then
                Me.categoriesAndGroups = New PelreLiaSerialization.zaltezaChoosedCategories
            End If

            If Not multiSelect Then
                If listCategories IsNot Nothing AndAlso listCategories.Count = 1 Then

                    oCategory = listCategories(0)
                    SelectedElements = Nothing
                    ' The chosen category should be one the scan recorded. An id that is not in
                    ' elementsByCategory gives Nothing.
                    oElement = If(elementsByCategory.ContainsKey(oCategory.Id.IntegerValue), CType(elementsByCategory.Item(oCategory.Id.IntegerValue), Element), Nothing)

                    categoriesAndGroups.Categories = Nothing
                    categoriesAndGroups.AddCategory(oCategory.Id.IntegerValue, oCategory.Name)

                End If
            Else
                If listCategories IsNot Nothing AndAlso listCategories.Count > 0 Then
                    oCategory = listCategories(0)

                    SelectedElements = Nothing
                    oElement = If(elementsByCategory.ContainsKey(oCategory.Id.IntegerValue), CType(elementsByCategory.Item(oCategory.Id.IntegerValue), Element), Nothing)

                    categoriesAndGroups.Categories = Nothing
                    For Each chosenCategory In listCategories
                        categoriesAndGroups.AddCategory(chosenCategory.Id.IntegerValue, chosenCategory.Name)
                    Next
                End If
            End If
        End If
        Return oElement
    End Function

    ''' <summary>
    ''' Reading Id throws when the element is no longer valid. In that case it is replaced by the
    ''' first non-type element of oCategory in the active document, or by Nothing when there is none
    ''' or oCategory is Nothing.
    ''' </summary>
    Private Sub Check4BrokenElement(ByRef oElement As Element, ByRef oCategory As Category)
        ' if element loaded after reloating the latest version workspace can be destroyed
        ' this routine corrects the elementSelected
        Try
            Dim i As Integer
            If oElement IsNot Nothing Then
                i = oElement.Id.IntegerValue
            End If
        Catch ex As Exception
            oElement = Nothing
            If oCategory IsNot Nothing Then
                Dim cf = New ElementCategoryFilter(oCategory.Id)
                Dim collector As New FilteredElementCollector(_uiApp.ActiveUIDocument.Document)
                Dim iter As System.Collections.IEnumerator = collector.WherePasses(cf).GetEnumerator()
                Do While iter.MoveNext
                    Dim candidate As Element = iter.Current
                    If TypeOf (candidate) Is ElementType Then
                        Continue Do
                    End If
                    oElement = candidate
                    Exit Do
                Loop
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows the grouping dialog seeded with the current field names in order. On OK the fields are
    ''' replaced by FilterData, the grouping tree gets a new root, and categoriesAndGroups is
    ''' serialized, to saveFileName when given. Returns True only on OK; cancel or an exception
    ''' gives False.
    ''' </summary>
    Friend Function ConfigureGrouping(Optional centerX As Integer = 0,
                                      Optional centerY As Integer = 0,
                                      Optional saveFileName As String = "",
                                      Optional hiddenCategories As IEnumerable(Of String) = Nothing) As Boolean
        Try
            ' Table field
            If hiddenCategories Is Nothing Then
                hiddenCategories = New List(Of String)
            End If
            Dim order As New List(Of String)
            If categoriesAndGroups IsNot Nothing AndAlso categoriesAndGroups.GroupingFields IsNot Nothing Then
                For Each field As PelreLiaSerialization.zaltezaChoosedCategoryGroupingField In categoriesAndGroups.GroupingFields
                    order.Add(field.FieldName)
                Next
            Else
                If categoriesAndGroups Is Nothing Then
                    categoriesAndGroups = New PelreLiaSerialization.zaltezaChoosedCategories()
                End If
            End If

            Using formConfirm As New FormConfgirueFilter(order, hiddenCategories, Nothing)

                ' Positioning applies only when both values are positive. The first time, the left
                ' edge goes to centerX and the form is centred on centerY: centerY 500 and height
                ' 300 put the top at 350. Later calls reuse the location the user left it at.
                If centerX > 0 AndAlso centerY > 0 Then
                    If Me.groupingFormLocation = System.Drawing.Point.Empty Then
                        formConfirm.Location = New System.Drawing.Point(centerX, CInt(centerY - formConfirm.Height / 2))
                    Else
                        formConfirm.Location = Me.groupingFormLocation
                    End If
                End If

                formConfirm.ShowDialog()
                Me.groupingFormLocation = formConfirm.Location
                If formConfirm.DialogResult = DialogResult.OK Then
                    If categoriesAndGroups.GroupingFields IsNot Nothing Then categoriesAndGroups.GroupingFields.Clear()
                    For Each field As String In formConfirm.FilterData
                        categoriesAndGroups.AddGroupingField(field)
                    Next
                    groupingTreeRoot = New TreeNode("All elements")
                    If String.IsNullOrEmpty(saveFileName) Then
                        categoriesAndGroups.Serialize()

                    Else
                        categoriesAndGroups.Serialize(saveFileName)

                    End If

                    Return True
                End If
                Return False
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves dtSelectedElements into a new _dsData, reads its parameters and shows
    ''' FormElementParameters. On OK the viewer loaded from fileName prepares its data. A DataTable
    ''' can belong to only one DataSet, hence the removal first. With ShowDialog False the form
    ''' closes with OK at once, so the OK path runs without the user.
    ''' </summary>
    Public Function RunConfig( _
                           oSelectedElement As Element,
                           dtSelectedElements As DataTable,
                           Optional mlCode As String = "", Optional ShowDialog As Boolean = True,
                           Optional ByVal FormCaption As String = "", Optional ByVal fileName As String = Nothing) As Boolean

        _dsData = New DataSet("Data")
        If dtSelectedElements.DataSet IsNot Nothing Then
            dtSelectedElements.DataSet.Tables.Remove(dtSelectedElements)
        End If
        _dsData.Tables.Add(dtSelectedElements)

        InitParameters("InstanceParameters")
        InitParameters("TypeParameters")

        Dim bDeleteRow As Boolean = False
        ' A placeholder row for oSelectedElement allows parameters to be read, then it is removed,
        ' so the caller's table stays empty.
        If dtSelectedElements.Rows.Count = 0 Then
            bDeleteRow = True
            dtSelectedElements.Rows.Add(oSelectedElement.Id.IntegerValue, oSelectedElement)
        End If

        GetParametersElement(dtSelectedElements)

        If bDeleteRow Then
            dtSelectedElements.Rows.Clear()
        End If

        ' Defaults to the category name plus ".xml", for example "Walls.xml".
        If String.IsNullOrEmpty(fileName) Then
            fileName = oSelectedElement.Category.Name & ".xml"
        End If

        Dim m_elementViewer As PelreLiaSerialization.zaltezaElementViewer = PelreLiaSerialization.zaltezaElementViewer.init(fileName)
        Using frm As FormElementParameters = New FormElementParameters(_dsData, m_elementViewer, oSelectedElement)
            frm.Text = FormCaption
            Dim gridUtils As DgvUtils = New DgvUtils
            gridUtils.KeyFieldName = "Name"
            ' Typing in the available-parameters grid moves the current cell through DgvUtils,
            ' keyed on Name.
            AddHandler frm.dgAvailableParameters.KeyPress, AddressOf gridUtils.DataGridView_SetCurrentCell
            If ShowDialog Then
                frm.ShowDialog()
            Else
                frm.DialogResult = DialogResult.OK
                frm.Close()
            End If

            If frm.DialogResult = DialogResult.OK Then
                m_elementViewer.PrepareDataElement(_dsData, oSelectedElement, PelreLiaSerialization.CollectElementsType.None, fileName)
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Maps saved category names to categories of the active document, skipping names it lacks. If
    ''' categoriesAndGroups or its list is Nothing, the result is Nothing.
    ''' </summary>
    Private Function GetPreselectedCategories() As List(Of Category)
        Try
            Dim categoriesOfDocument As Categories = _uiApp.ActiveUIDocument.Document.Settings.Categories
            Dim preselectedCategories As New List(Of Category)

            For Each choosedCategory As PelreLiaSerialization.zaltezaChoosedCategory In categoriesAndGroups.Categories
                Try
                    Dim vCategory As Category = categoriesOfDocument(choosedCategory.Name)
                    preselectedCategories.Add(vCategory)
                Catch ex As Exception
                End Try

            Next
            Return preselectedCategories
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
End Class
End Namespace

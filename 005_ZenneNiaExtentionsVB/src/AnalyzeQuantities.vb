' Builds per-group quantity tables for Revit elements and writes them into a drafting legend by
' arraying legend elements the user picks. InformationDetailing gets categories from the current
' selection or from a category prompt. InformationDetailing1 then loads the elements, builds a
' grouping tree, and runs CountElements and FillGlobalDataSet to fill the shared _dsData with an
' "ElementCounts" table, showing the analysis form in a loop driven by its exit code. The
' "ArrayTable" code leads to ProcessArrayTableCommand, which copies the visible grid and arrays
' header, grouping and quantity rows inside one sub-transaction. CountElements must run before
' FillGlobalDataSet, because the latter reads familyTypeNames and familyTypeCountInGroups.
Imports System
Imports System.IO
Imports System.Linq
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports System.Text
Imports System.Windows.Forms

Imports Tallenex.Mui
Imports ZenneNia.Extentions.Utilities
Imports ZenneNia.Extentions.VB.PelreLiaSerialization

Imports TelveTor.ElementExtentions
Imports TelveTor.ElementUtils
Imports TelveTor.Geometry

Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.DB.Electrical

Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Parameter = Autodesk.Revit.DB.Parameter

''' <summary>Functionality for quantity analysis</summary>
Public Class AnalyzeQuantities
    Inherits InsertElements.InsertElements

    ''' <summary>
    ''' Prefix of the legend text annotation family name, set from the document's unit system by
    ''' SetDefaultNames. It is shared, so constructing any instance overwrites it for all of them.
    ''' It is matched as a name prefix in GetLegendElements and CheckLegendElements.
    ''' </summary>
    Public Shared LegendFamilyNameShort As String
    ''' <summary>
    ''' Prefix of the legend detail item family name, set by SetDefaultNames together with
    ''' LegendFamilyNameShort and matched as a family name prefix in the same two places.
    ''' </summary>
    Public Shared LegendDetailItemName As String

    ''' <summary>
    ''' When True, the form loop recounts the elements, rebuilds _dsData and creates a new form.
    ''' InformationDetailing1 sets it to True on entry, and the first pass clears it, so later
    ''' passes reuse the same form.
    ''' </summary>
    Dim recreateForm As Boolean = True

    ''' <summary>
    ''' Keys are KeyValuePair(leaf FullPath, family type name) and values are boxed Integer counts.
    ''' KeyValuePair compares its two strings by value, so a freshly built pair finds the existing
    ''' entry. Written by CountElements, read by FillGlobalDataSet.
    ''' </summary>
    Dim familyTypeCountInGroups As Hashtable
    ''' <summary>
    ''' Distinct family type names that matched at least one leaf, in first-seen order until
    ''' FillGlobalDataSet sorts them; each becomes one count column.
    ''' </summary>
    Dim familyTypeNames As List(Of String)
    ''' <summary>
    ''' Element data loaded by LoadElementsFromModel. It stays Nothing until then, and
    ''' InformationDetailing1 cancels the command while it is Nothing or empty.
    ''' </summary>
    Dim elementSetCS As HashSet(Of ElementInfoCS) = Nothing 'elements in Data

    Friend Shared BidLegendBlock As String = "BID_LegendBlock"

    ''' <exclude />
    Public Sub New(uiApp As UIApplication, TransactionGroupName As String)
        MyBase.New(uiApp, TransactionGroupName, "")

        ' Sets the shared legend name prefixes before any legend lookup can use them.
        SetDefaultNames(uiApp.ActiveUIDocument.Document)
    End Sub
    ''' <summary>
    ''' Chooses the categories to analyse. With elements selected, their distinct categories replace
    ''' categoriesAndGroups, and the grouping fields come from the stored settings or, if there are
    ''' none, from the defaults. With nothing selected, the user picks categories; every element of
    ''' those categories is selected and the loop repeats, so the next pass takes the selection
    ''' branch. A cancelled prompt returns Cancelled. If the prompt is confirmed with no categories,
    ''' the loop ends with no id table.
    ''' </summary>
    Public Function InformationDetailing() As Result

        Dim DataTableSelectedElementIds As DataTable

        Do
            ' Reset on each pass so that only the selection branch leaves an id table.
            DataTableSelectedElementIds = Nothing

            'check selected elements
            Dim oSelElementsSet As SelElementSet = _uiApp.ActiveUIDocument.Selection.Elements
            If oSelElementsSet.Size > 0 Then
                Dim dtSelectedElements As New DataTable
                dtSelectedElements.Columns.Add("Id")
                dtSelectedElements.Columns.Add("CategoryId")
                dtSelectedElements.Columns.Add("CategoryName")

                ' An element without a category throws at oElement.Category.Id; the Catch skips
                ' it, so such elements contribute neither an id nor a category.
                For Each oElement As Element In oSelElementsSet
                    Try
                        Dim dr As DataRow = dtSelectedElements.NewRow()
                        dr("Id") = oElement.Id.IntegerValue
                        dr("CategoryId") = oElement.Category.Id.IntegerValue
                        dr("CategoryName") = oElement.Category.Name

                        dtSelectedElements.Rows.Add(dr)
                    Catch ex As Exception
                        Continue For
                    End Try
                Next

                ' The columns are added without a type, so they are strings and the sort is
                ' textual; for example, ids 12 and 9 come out as "12" then "9".
                dtSelectedElements.DefaultView.Sort = ("Id")
                ' ToTable(True, ...) drops duplicates, so ids 7, 3, 7 give the rows "12"-style
                ' text order of 3 then 7 with no repeat.
                DataTableSelectedElementIds = dtSelectedElements.DefaultView.ToTable(True, "Id")
                DataTableSelectedElementIds.TableName = "SelectedElementIds"

                dtSelectedElements.DefaultView.Sort = ("CategoryName")
                ' One row for each distinct (name, id) pair, that is, one row per category,
                ' ordered by category name.
                Dim DataTableSelectedElementCategories As DataTable = dtSelectedElements.DefaultView.ToTable(True, "CategoryName", "CategoryId")

                categoriesAndGroups = New zaltezaChoosedCategories

                For Each dr As DataRow In DataTableSelectedElementCategories.Rows
                    ' The stored Id is text, so CType parses it back to an Integer here.
                    categoriesAndGroups.AddCategory(CType(dr("CategoryId"), Integer), CType(dr("CategoryName"), String))
                Next dr

                ' The stored settings supply only grouping fields here; the categories always come
                ' from the selection.
                Dim tmp As zaltezaChoosedCategories = zaltezaChoosedCategories.init
                If tmp Is Nothing Then
                    SetDefault4AnalyzeQuantities()
                Else
                    If tmp.GroupingFields Is Nothing Then
                        SetDefault4AnalyzeQuantities()
                    Else
                        For Each currGroupingField As zaltezaChoosedCategoryGroupingField In tmp.GroupingFields
                            categoriesAndGroups.AddGroupingField(currGroupingField.FieldName)
                        Next
                    End If
                End If

                ' The selection branch is the only path that leaves the loop with an id table.
                Exit Do
            Else
                Dim categoriesSelected As New List(Of Category)
                Dim elementSelection As New BID.ModifyElementsCategories(Me._uiApp.ActiveUIDocument.Document)
                elementSelection.multiSelect = True
                Dim bRes As Boolean = elementSelection.PromptSelectCategory()
                categoriesSelected = elementSelection.selectedCategories

                If (bRes) Then
                    If categoriesSelected IsNot Nothing AndAlso categoriesSelected.Count > 0 Then
                        ' The selection is cleared first so that the next pass sees only elements
                        ' of the chosen categories; if none exist, the selection stays empty and
                        ' the prompt appears again.
                        _uiApp.ActiveUIDocument.Selection.Elements.Clear()
                        For Each oCategory As Category In categoriesSelected
                            SelectionUtils.SelectElementsByCategory(_uiApp.ActiveUIDocument, oCategory, False)
                        Next
                    Else
                        ' The prompt was confirmed with no categories, so the loop ends with no id
                        ' table and categoriesAndGroups keeps its earlier value.
                        Exit Do
                    End If
                Else
                    Return Result.Cancelled
                End If
            End If
        Loop


        categoriesAndGroups.Translate()

        ' bFunctionality is False, so the analysis form is created and shown.
        Return InformationDetailing1(DataTableSelectedElementIds, categoriesAndGroups, False, "")
    End Function


    ''' <exclude />
    Public Function InformationDetailing1(Optional dtSelectedElementIds As DataTable = Nothing, Optional oChoosedCategories As zaltezaChoosedCategories = Nothing, Optional bFunctionality As Boolean = False, Optional Filter As String = "") As Result
        ' Forces the first pass of the form loop to count elements and build the form.
        recreateForm = True

        ' When categories are given without filtering fields, "Category" becomes the filtering
        ' field and each category gets one filter. Without this, the branch at the grouping check
        ' would skip LoadElementsFromModel, because that branch requires filtering fields.
        If oChoosedCategories IsNot Nothing AndAlso oChoosedCategories.FilteringFields.Count = 0 Then     ' setting default filtering
            oChoosedCategories.FilteringFields.Add(New zaltezaChoosedCategoryGroupingField("Category"))
            For Each oCategory As zaltezaChoosedCategory In oChoosedCategories.Categories
                oChoosedCategories.dataFilters.Add(New ElementFilterInfo With {.Category = oCategory.Name})
            Next
        End If

        Dim MyFormData As zaltezaFormData = Nothing
        ' Overwrites the shared value even when Nothing is passed; Init then fills it from stored
        ' settings or from defaults.
        categoriesAndGroups = oChoosedCategories

        Dim legendBlock As jalleTiaLegendBlock = jalleTiaLegendBlock.init(Me._uiApp)

        Init()

        ' Without grouping fields, the user must configure grouping first, and cancelling ends the
        ' command; the elements are loaded once it is configured.
        If categoriesAndGroups Is Nothing OrElse categoriesAndGroups.GroupingFields Is Nothing OrElse categoriesAndGroups.GroupingFields.Count = 0 Then
            ' With no grouping fields, the user must configure grouping; cancelling ends the
            ' command, and elements load only after it is configured.
            If Not ConfigureGrouping(0, 0, "", Nothing) Then Return Result.Cancelled
            LoadElementsFromModel()
        Else
            If categoriesAndGroups.Categories IsNot Nothing AndAlso categoriesAndGroups.Categories.Count <> 0 Then
                ' With no filtering fields nothing is loaded, elementSetCS stays as it was, and
                ' the check below cancels with a message.
                If categoriesAndGroups.FilteringFields Is Nothing OrElse categoriesAndGroups.FilteringFields.Count = 0 Then
                Else
                    LoadElementsFromModel()
                End If
            End If
        End If

        If elementSetCS Is Nothing OrElse elementSetCS.Count = 0 Then
            ' The message receives all category names joined with ", ", for example "Doors,
            ' Windows".
            UtilitiesVB.ShowMessage("messageNoElementsOfCategoryFound", New String() {String.Join(", ", categoriesAndGroups.Categories.Select(Function(c) c.Name))})
            Return Result.Cancelled
        End If

        Dim form As Extentions.VB.FormAnalyseQuantity = Nothing


        ' Each pass shows the form and acts on its exit code; the loop ends only when
        ' ProcessExitCode returns False or one of the two caught exception types is raised.
        While True


            If recreateForm Then

                recreateForm = False
                CountElements()
                FillGlobalDataSet()

                oChoosedCategories = categoriesAndGroups


                If Not bFunctionality Then
                    form = New FormAnalyseQuantity(Me, oChoosedCategories, _transactionGroupName, dtSelectedElementIds, Filter, MyFormData, legendBlock)
                End If
            End If
            ' form is assigned only while bFunctionality is False; the first pass assigns it
            ' because recreateForm starts as True.
            form.ShowDialog()


            Try
                If Not ProcessExitCode(form, _
                                 categoriesAndGroups, _
                                 legendBlock) Then Exit While
            Catch ex As InvalidProgramException
                Return Result.Cancelled
            Catch ex1 As InvalidOperationException
                Return Result.Cancelled
            End Try

            ' The exit code is cleared so that a code handled in this pass cannot be acted on
            ' again after the next ShowDialog.
            form.ExitCode = String.Empty
        End While

        ' The section box is reset once the form loop has finished.
        DynamicSectionBox.ResetSectionBox(_uiApp.ActiveUIDocument)

        Return Result.Succeeded
    End Function

    ''' <exclude />
    Private Sub SetDefaultNames(doc As Document)
        ' Picks the "M_" or "I_" prefixes from the document's display unit system; any other value
        ' leaves the shared names unchanged.
        Select Case doc.DisplayUnitSystem
            Case DisplayUnit.METRIC
                LegendFamilyNameShort = "M_SM_Legend Parameter Text"
                LegendDetailItemName = "M_SM_Legend Component Dimension"
            Case DisplayUnit.IMPERIAL
                LegendFamilyNameShort = "I_SM_Legend Parameter Text"
                LegendDetailItemName = "I_SM_Legend Component Dimension"
        End Select
    End Sub

    ''' <exclude />
    Public Shared Sub SetLegendAnnotationParameters(ByRef TextList As Dictionary(Of Integer, Element), ByRef textObjectNum As Integer, value As String)
        ' Writes value into the text parameter of the element stored under key textObjectNum. If
        ' the element reports exactly one parameter, that parameter is used whatever its name;
        ' otherwise the parameter named "Text" is used. Nothing is written when the parameter is
        ' missing or does not store a string. A key that is not in the dictionary throws.
        Dim parameter As Parameter = Nothing
        Dim countParameters As Integer = ParameterUtils.ParametersSet(TextList(textObjectNum)).Size
        If countParameters <> 1 Then      'parameters count >1 - must be only one parameter
            ' Text Note => must check parameter "Text"
            parameter = TextList(textObjectNum).Parameter("Text")
            If parameter Is Nothing OrElse parameter.StorageType <> StorageType.String Then
                'exclude error exit code
            End If
        Else
            ' Because the loop reuses the existing variable, it keeps the last item after the
            ' loop; with a single parameter, that is the one to write.
            For Each parameter In ParameterUtils.ParametersSet(TextList(textObjectNum))
            Next
        End If

        If parameter IsNot Nothing AndAlso parameter.StorageType = StorageType.String Then
            parameter.Set(value)
        End If
    End Sub

    ''' <exclude />
    Public Shared Function GetLegendElements(uiApp As UIApplication, _
                                   oElementSet As ElementSet, _
                                   ByRef ComponentList As Dictionary(Of Integer, Element), _
                                   ByRef TextList As Dictionary(Of Integer, Element), _
                                   ByRef DetailItems As Dictionary(Of Integer, Element)) As Boolean
        ' Sorts elements into three dictionaries keyed 1, 2, 3 and so on, in enumeration order, by
        ' using Count + 1. The dictionaries are appended to and never cleared. Components are
        ' elements whose LEGEND_COMPONENT resolves to an element. Text entries are generic
        ' annotation symbols that are not components and whose family name starts with
        ' LegendFamilyNameShort. Detail items are detail-component family instances matched by
        ' CompareByLeft against LegendDetailItemName. Always returns True.
        Dim AnnotationSymbol_CategoryId As Integer = uiApp.ActiveUIDocument.Document.Settings.Categories(BuiltInCategory.OST_GenericAnnotation).Id.IntegerValue

        Dim DetailItem_CategoryId As Integer = uiApp.ActiveUIDocument.Document.Settings.Categories(BuiltInCategory.OST_DetailComponents).Id.IntegerValue

        For Each oElement As Element In oElementSet
            Dim bIsComponentOrRevitLinks As Boolean = False
            Dim parameter As Parameter = oElement.Parameter(BuiltInParameter.LEGEND_COMPONENT)
            If parameter IsNot Nothing Then
                Dim oLegendComponent As Element = CollectorUtils.GetElement(uiApp.ActiveUIDocument.Document, parameter.AsElementId())
                If oLegendComponent IsNot Nothing Then
                    ComponentList.Add(ComponentList.Count + 1, oElement)
                    bIsComponentOrRevitLinks = True
                End If
            End If

            ' A legend component is excluded from the text list here, but the detail item test
            ' below is not gated by that flag.
            If Not bIsComponentOrRevitLinks AndAlso oElement.Category IsNot Nothing AndAlso oElement.Category.Id.IntegerValue = AnnotationSymbol_CategoryId Then
                ' annotation symbols
                If TypeOf oElement Is AnnotationSymbol Then
                    Dim symbolFamilyTypeParameter As Parameter = oElement.Parameter(BuiltInParameter.ELEM_TYPE_PARAM)
                    If symbolFamilyTypeParameter IsNot Nothing Then
                        Dim elementType As Element = CollectorUtils.GetElement(uiApp.ActiveUIDocument.Document, symbolFamilyTypeParameter.AsElementId())
                        Dim elementFamilyParameter As Parameter = elementType.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME)
                        If elementFamilyParameter IsNot Nothing Then
                            ' Padding before cutting makes Substring safe for names shorter than
                            ' the prefix. With a 26-character prefix, the name "M_SM_Legend" is
                            ' padded with spaces, compares unequal and does not throw.
                            Dim sFamilyName As String = elementFamilyParameter.AsString().PadRight(LegendFamilyNameShort.Length + 1).Substring(0, LegendFamilyNameShort.Length)
                            If sFamilyName = LegendFamilyNameShort Then
                                TextList.Add(TextList.Count + 1, oElement)
                            End If
                        End If
                    End If
                End If
            End If

            If oElement.Category IsNot Nothing AndAlso oElement.Category.Id.IntegerValue = DetailItem_CategoryId Then
                ' detail items
                If TypeOf oElement Is FamilyInstance Then
                    Dim symbolFamilyTypeParameter As Parameter = oElement.Parameter(BuiltInParameter.ELEM_TYPE_PARAM)
                    If symbolFamilyTypeParameter IsNot Nothing Then
                        Dim elementType As Element = CollectorUtils.GetElement(uiApp.ActiveUIDocument.Document, symbolFamilyTypeParameter.AsElementId())
                        Dim elementFamilyNameParameter As Parameter = elementType.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME)
                        If elementFamilyNameParameter IsNot Nothing AndAlso elementFamilyNameParameter.StorageType = StorageType.String AndAlso TelveTor.Utilities.StringUtils.CompareByLeft(elementFamilyNameParameter.AsString(), LegendDetailItemName) Then
                            DetailItems.Add(DetailItems.Count + 1, oElement)
                        End If
                    End If
                End If
            End If
        Next
        Return True
    End Function

    ''' <exclude />
    Private Sub SetDefault4AnalyzeQuantities()
        ' These are the defaults in order. The first one, "Level", becomes the first data column
        ' and the field used for subtotals in the Vertical legend step.
        categoriesAndGroups.AddGroupingField("Level")
        categoriesAndGroups.AddGroupingField("Department")
        categoriesAndGroups.AddGroupingField("RoomName")

    End Sub

    ''' <summary>
    ''' Counts each element once, in the first leaf whose filter it matches, under the key (leaf
    ''' FullPath, family type name). Elements without a family type name are never counted. For
    ''' example, two elements of type "W1" that match leaf "All elements\L1\Sales" give that key a
    ''' count of 2. Elements that match no leaf are dropped.
    ''' </summary>
    Friend Sub CountElements()
        Dim stopWatch As DateTime = DateTime.Now


        ' TreeNode.FullPath throws while the node is not in a TreeView, so the root is attached to
        ' a throwaway TreeView before paths are read.
        If groupingTreeRoot.TreeView Is Nothing Then
            Dim tree As New TreeView()
            tree.Nodes.Add(groupingTreeRoot)
        End If
        ' Counts and names are rebuilt from scratch on every call.
        familyTypeCountInGroups = New Hashtable

        Dim getLeafNodes = TreeNodeExtensions.GetLeafNodes(groupingTreeRoot)

        ' Deferred query; the inner loop enumerates it again for each element.
        Dim lstNodes = getLeafNodes.Select(Function(g) New KeyValuePair(Of String, ElementFilterInfo)(g.FullPath, g.Tag))

        familyTypeNames = New List(Of String)

        For Each cs As ElementInfoCS In elementSetCS
            For Each xx As KeyValuePair(Of String, ElementFilterInfo) In lstNodes
                If cs.FamilyTypeName Is Nothing Then Continue For
                If ElementFilter.MatchElement(cs, xx.Value) Then
                    Dim idx As New KeyValuePair(Of String, String)(xx.Key, cs.FamilyTypeName)
                    If familyTypeCountInGroups.Contains(idx) Then
                        familyTypeCountInGroups(idx) = CInt(familyTypeCountInGroups(idx)) + 1
                    Else
                        If Not familyTypeNames.Contains(idx.Value) Then familyTypeNames.Add(idx.Value)
                        familyTypeCountInGroups.Add(idx, 1)
                    End If
                    ' Stops at the first matching leaf so that an element matching several leaves
                    ' is counted only once.
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills categoriesAndGroups only when it is Nothing: first from stored settings, otherwise
    ''' from defaults plus every model category allowed for analysis, with one category filter per
    ''' category.
    ''' </summary>
    Private Sub Init()
        If categoriesAndGroups Is Nothing Then          ' from PelreLia xml file
            categoriesAndGroups = zaltezaChoosedCategories.init
            If categoriesAndGroups Is Nothing Then      ' default from case
                categoriesAndGroups = zaltezaChoosedCategories.DefaultValue
                Dim modelCategories As Dictionary(Of Integer, String) = MyCategories.GetModelCategories(_uiApp.ActiveUIDocument.Document.Settings.Categories, MyCategories.CategorySetType.Categories4AnalyseData)
                For Each oCategory As KeyValuePair(Of Integer, String) In modelCategories
                    categoriesAndGroups.AddCategory(oCategory.Key, oCategory.Value)
                    categoriesAndGroups.dataFilters.Add(New ElementFilterInfo With {.Category = oCategory.Value})
                Next

            End If
        End If
    End Sub

    Public Sub LoadElementsFromModel()
        ' Reloads the elements and rebuilds the grouping tree from the grouping field names in
        ' order; the tree's leaves later become the rows of ElementCounts.
        elementSetCS = MyBid.GetElements(_uiApp, categoriesAndGroups)
        ' The root text becomes the first segment of every FullPath, which FillGlobalDataSet
        ' skips.
        groupingTreeRoot = New TreeNode("All elements")
        ElementFilter.FormFilterTree(groupingTreeRoot, _
                                     ElementFilter.FormFilterList(categoriesAndGroups.GroupingFields.Select(Function(group) group.FieldName)), _
                                     elementSetCS, _
                                     Nothing)
    End Sub

    ''' <summary>
    ''' result - continue processing
    ''' </summary>
    Private Function ProcessExitCode(ByRef form As Extentions.VB.FormAnalyseQuantity, ByRef categories As zaltezaChoosedCategories, legendBlock As jalleTiaLegendBlock) As Boolean
        ' Returns True to keep the form loop running. Only "AdjustView" and "ArrayTable" keep it
        ' running; "InsertComponents" and any other code end it.
        ProcessExitCode = True

        If form.ExitCode = "AdjustView" Then
            SelectionUtils.PickOne(_uiApp.ActiveUIDocument)

        ElseIf form.ExitCode = "InsertComponents" Then
            Dim selectedElements = form.InsertComponents
            ProcessExitCode = False

        ElseIf form.ExitCode = "ArrayTable" Then
            ' The legend block and categories are passed through; the category changes made in the
            ' command affect only its own clone.
            ProcessArrayTableCommand(legendBlock, categories, form)
        Else
            ProcessExitCode = False
        End If
    End Function

    ''' <exclude />
    Friend Sub FillGlobalDataSet()

        Dim stopWatch As DateTime = DateTime.Now

        ' _dsData is replaced, so tables or relations added by an earlier array command are
        ' discarded.
        _dsData = New DataSet
        _dsData.Tables.Add(ElementInfoCS.ElementInfoList2DataTable(elementSetCS))

        ' ElementCounts has one text column per grouping field, then one Integer column per family
        ' type name, and one row per leaf of the grouping tree.
        Dim dtResult As New DataTable("ElementCounts")

        For Each oGroupInfo As zaltezaChoosedCategoryGroupingField In categoriesAndGroups.GroupingFields
            dtResult.Columns.Add(oGroupInfo.FieldName)
        Next

        ' The "Columns" table lists the count column names; ProcessArrayTableCommand uses it to
        ' find the columns to drop.
        Dim dtColumns As New DataTable("Columns")
        Dim dr1 As DataRow
        dtColumns.Columns.Add("Name")

        ' Sorting makes the count columns alphabetical in both tables.
        familyTypeNames.Sort()

        For Each name As String In familyTypeNames
            dtResult.Columns.Add(name, GetType(Integer))

            dr1 = dtColumns.NewRow()
            dr1("Name") = name
            dtColumns.Rows.Add(dr1)
        Next

        _dsData.Tables.Add(dtColumns)

        Dim getLeafNodes = TreeNodeExtensions.GetLeafNodes(groupingTreeRoot)

        Dim groups = getLeafNodes.OrderBy(Function(group) group.FullPath).Select(Function(group) group.FullPath)

        For Each curNodeName As String In groups
            ' FullPath uses the default "\" separator, so "All elements\L1\Sales" splits into
            ' root, level and department; index 0 is the root, which is why field k reads segment
            ' k. This relies on the tree depth matching the number of grouping fields and on
            ' values containing no "\".
            Dim curNodePath As String() = curNodeName.Split("\"c)

            Dim dr As DataRow = dtResult.NewRow
            For dim_index As Integer = 1 To categoriesAndGroups.GroupingFields.Count
                ' The "<Empty>" tree label is turned back into DBNull in the data.
                dr(dim_index - 1) = IIf(curNodePath(dim_index) = "<Empty>", DBNull.Value, curNodePath(dim_index))
            Next

            For Each family As String In familyTypeNames
                Dim idx As KeyValuePair(Of String, String) = New KeyValuePair(Of String, String)(curNodeName, family)
                ' A missing key yields Nothing, which CInt turns into 0, and that is stored as
                ' DBNull, so empty cells stay blank instead of showing 0.
                Dim count As Integer = CInt(familyTypeCountInGroups.Item(idx))
                dr(family) = IIf(count = 0, DBNull.Value, count)
            Next
            dtResult.Rows.Add(dr)
        Next
        _dsData.Tables.Add(dtResult)
    End Sub

    ''' <summary>
    ''' Works on copies of the categories, of Columns and of ElementCounts, so the form's data stays
    ''' intact. Categories not allowed for the BID set are removed together with their count column,
    ''' and rows left with no counts are dropped. An already complete legend is then rebuilt, or
    ''' else the array dialog loop runs, where each exit code adds one part of the legend inside one
    ''' shared sub-transaction.
    ''' </summary>
    Private Sub ProcessArrayTableCommand(ByRef oLegendBlock As jalleTiaLegendBlock, ByRef oChoosedCategories As zaltezaChoosedCategories, ByRef sd As FormAnalyseQuantity)


        Dim oCategories As zaltezaChoosedCategories = oChoosedCategories.Clone()
        Dim dtColumns As DataTable = _dsData.Tables("Columns").Copy
        Dim dtData As DataTable = _dsData.Tables("ElementCounts").Copy

        Dim TemporaryArrayTable As DataTable
        Dim sCategoryName As String
        Dim deleteCategories As New List(Of String)

        Dim column_index As Integer = 0

        ' The index advances only when a category is kept, because RemoveCategory shrinks the list
        ' in place.
        While column_index < oCategories.Categories.Count

            If Not ElementsFilter.MyCategories.IsCategoryAllowed(oCategories.Categories(column_index).Id, ElementsFilter.MyCategories.CategorySetType.BID) Then
                sCategoryName = oCategories.Categories(column_index).Name
                deleteCategories.Add(sCategoryName)


                For Each dr As DataRow In dtColumns.Rows
                    ' Only the first column whose name contains the category name as a substring
                    ' is removed.
                    If dr("Name").ToString.Contains(sCategoryName) Then
                        dtData.Columns.Remove(dr("Name"))
                        dtColumns.Rows.Remove(dr)
                        ' Leaving right after removing the row avoids continuing to enumerate a
                        ' collection that has just changed.
                        Exit For
                    End If
                Next

                oCategories.RemoveCategory(oCategories.Categories(column_index).Id, oCategories.Categories(column_index).Name)


            Else
                column_index += 1
            End If
        End While

        ' Only when something was removed can rows have lost all of their counts.
        If deleteCategories.Count > 0 Then
            '   remove empty lines to dtData
            Dim grpCounter As Integer = oCategories.GroupingFields.Count

            Dim rowIndex As Integer = 0

            While rowIndex < dtData.Rows.Count
                Dim blnDeleteRow As Boolean = True
                Dim dataRow As DataRow = dtData.Rows(rowIndex)
                ' Count columns start after the grouping columns. A row is kept as soon as one
                ' count is not DBNull; for example, with 3 grouping fields, columns 3 onward are
                ' tested.
                For xx As Integer = grpCounter To dtData.Columns.Count - 1
                    If Not (TypeOf dataRow(xx) Is DBNull) Then
                        blnDeleteRow = False
                        Exit For
                    End If
                Next xx

                If blnDeleteRow Then
                    dtData.Rows.Remove(dataRow)
                Else
                    ' The index advances only for kept rows, because Remove shifts the later rows
                    ' down.
                    rowIndex += 1
                End If

            End While

            ' If every category was unsupported, there is nothing to array, so the command stops
            ' after a message.
            If oCategories.Categories.Count = 0 Then
                Utilities.MessageBoxUtilities.ShowMessage("messageNotSupprtedCategories", MessageBoxIcon.Exclamation)
                Exit Sub
            End If

        End If

        RefreshLegendBlock(oLegendBlock, dtData, oCategories, sd.dgData)
        ' When all three parts are already arrayed, RefreshLegendBlock has just rebuilt them, so
        ' no dialog is shown.
        If oLegendBlock.Grouping.Arrayed.Count > 0 AndAlso _
            oLegendBlock.Family.Arrayed.Count > 0 AndAlso _
            oLegendBlock.Quantity.Arrayed.Count > 0 Then
            Exit Sub
        End If

        ' Takes only the visible columns and the rows as shown in the grid, in the grid's order.
        TemporaryArrayTable = CreateDataTable4Array(dtData, sd.dgData)

        Dim dtSymbol As DataTable = GetFamilySymbolsData()

        If _dsData.Tables.Contains("ElementCountsFiltered") Then
            ' A DataSet refuses to remove a table that takes part in a relation or constraint, so
            ' these are dropped before the table is removed.
            If _dsData.Relations.Contains("LevelsData") Then _dsData.Relations.Remove("LevelsData")
            If _dsData.Tables("ElementCountsFiltered").Constraints.Contains("LevelsData") Then _dsData.Tables("ElementCountsFiltered").Constraints.Remove("LevelsData")
            _dsData.Tables.Remove("ElementCountsFiltered")
        End If
        _dsData.Tables.Add(TemporaryArrayTable)
        If _dsData.Tables.Contains("Symbols") Then _dsData.Tables.Remove("Symbols")
        _dsData.Tables.Add(dtSymbol)

        Dim formTitle As String = Localization.GetString("buttonUpdateLegend")
        Dim fl As New FormArrayLevelDataTable(Me, _
                                              formTitle, _
                                              oLegendBlock, _
                                              oCategories.Categories.Count, _
                                              dtColumns.Rows.Count, _
                                              _dsData.Tables("Elements").Rows.Count)


        ' Started lazily after the first dialog and reused on later passes, so OK commits every
        ' step at once and Cancel rolls all of them back.
        Dim subTran As SubTransaction = Nothing

        While True
            fl.ShowDialog()


            '------------------------------ All options with SubTransaction must be included in an IF statement -------------------------------
            If subTran Is Nothing Then
                subTran = New SubTransaction(_uiApp.ActiveUIDocument.Document)
                subTran.Start()
            End If

            Try
                If fl.ExitCode = "OK" Then
                    ' Commits before saving; if none of the three parts has a selection, the
                    ' method leaves without saving the legend data.
                    If Not subTran Is Nothing And subTran.GetStatus = TransactionStatus.Started Then subTran.Commit()

                    ' save data in model
                    If oLegendBlock.Family.Selected.Count = 0 AndAlso _
                        oLegendBlock.Grouping.Selected.Count = 0 AndAlso _
                        oLegendBlock.Quantity.Selected.Count = 0 Then
                        Exit Sub
                    End If

                    If oLegendBlock.Family.Selected.Count > 0 AndAlso _
                        oLegendBlock.Grouping.Selected.Count > 0 AndAlso _
                        oLegendBlock.Quantity.Selected.Count <= 0 Then
                    End If

                    oLegendBlock.SaveData(Me._uiApp.ActiveUIDocument.Document.ActiveView)
                End If

                If fl.ExitCode = "Cancel" Then
                    If Not subTran Is Nothing And subTran.GetStatus = TransactionStatus.Started Then subTran.RollBack()
                End If

                ' Picks one element and shows the dialog again without touching the
                ' sub-transaction.
                If fl.ExitCode = "AdjustView" Then
                    SelectionUtils.PickOne(_uiApp.ActiveUIDocument)

                    fl.ExitCode = ""
                    Continue While
                End If

                ' Arrays the selected header cell horizontally, once per count column. The
                ' selection must contain a legend text annotation and horizontal detail lines of
                ' equal length, whose length becomes the spacing.
                If fl.ExitCode = "Horizontal" Then

                    _uiApp.ActiveUIDocument.Selection.Elements.Clear()
                    ' select Elements
                    If SelectionUtils.WindowSelect(_uiApp.ActiveUIDocument, "") Then

                        '       test TextList
                        If Not CheckLegendTextList() Then
                            fl.ExitCode = ""
                            Continue While
                        End If

                        oLegendBlock.Family.AddSelected(_uiApp.ActiveUIDocument.Selection.Elements)

                        '       get distance in Unit
                        Dim HDistance As Double = GetDirectiondistance("H")
                        ' -1 means no horizontal line was selected or the line lengths differ; the
                        ' exception is caught below, which rolls everything back.
                        If HDistance < 0 Then Throw New InvalidProgramException

                        '       check grouping elements count
                        Dim lowerRowsCount4Grouping As Integer = oCategories.GroupingFields.Count
                        ' For example, 3 grouping columns and 205 table columns give 202 type
                        ' columns, which exceeds 200 and cancels the step.
                        If TemporaryArrayTable.Columns.Count - lowerRowsCount4Grouping > 200 Then
                            Utilities.MessageBoxUtilities.ShowMessage("messageNoMoreThan200Rows", MessageBoxIcon.Asterisk)
                            If Not subTran Is Nothing And subTran.GetStatus = TransactionStatus.Started Then subTran.RollBack()
                            Exit While
                        End If

                        '       array group elements without association

                        Utilities.ProgressUtilities.ShowProgressByMlCode("messageUpdatingLegend", True, False)
                        Dim oAddedSet As ElementSet = ArrayWithoutAssociate("H", HDistance, TemporaryArrayTable.Columns.Count - lowerRowsCount4Grouping)
                        Utilities.ProgressUtilities.Hide(True)
                        oLegendBlock.Family.AddArrayed(oAddedSet)

                        '       put Element info data to elements text
                        SetTextNoteFromDataTable(oAddedSet, TemporaryArrayTable, lowerRowsCount4Grouping)

                        ' write to element components text values
                        SetLegendComponentsFromDataTable(oAddedSet, TemporaryArrayTable, _dsData.Tables("Elements"), lowerRowsCount4Grouping)
                    End If

                    fl.ExitCode = ""
                    Continue While
                End If

                ' Arrays the selected cell to the left, once per grouping field.
                If fl.ExitCode = "HorizontalGrouping" Then

                    _uiApp.ActiveUIDocument.Selection.Elements.Clear()
                    ' select Elements
                    If SelectionUtils.WindowSelect(_uiApp.ActiveUIDocument, "") Then

                        '       test TextList
                        If Not CheckLegendTextList() Then
                            fl.ExitCode = ""
                            Continue While
                        End If

                        oLegendBlock.Grouping.AddSelected(_uiApp.ActiveUIDocument.Selection.Elements)


                        '       get distance in Unit
                        Dim HDistance As Double = GetDirectiondistance("H") * -1
                        If HDistance > 0 Then Throw New InvalidProgramException

                        '       check grouping elements count
                        If oCategories.GroupingFields.Count > 200 Then
                            Utilities.MessageBoxUtilities.ShowMessage("messageNoMoreThan200Parameters", MessageBoxIcon.Asterisk)
                            If Not subTran Is Nothing And subTran.GetStatus = TransactionStatus.Started Then subTran.RollBack()
                            Exit While
                        End If


                        '       array legend grouping elements without association
                        Dim lowerRowsCount4Grouping As Integer = oCategories.GroupingFields.Count
                        Utilities.ProgressUtilities.ShowProgressByMlCode("messageUpdatingLegend", True, False)
                        Dim oAddedSet As ElementSet = ArrayWithoutAssociate("H", HDistance, oCategories.GroupingFields.Count)
                        Utilities.ProgressUtilities.Hide(True)
                        oLegendBlock.Grouping.AddArrayed(oAddedSet)

                        ' write to grouping field captions
                        oCategories.SetCaptions4GroupingFieldsField(sd.dgData)

                        '       put Element info data to elements text
                        SetTextNoteFromGroupingFields(oAddedSet, oCategories)
                    End If
                    fl.ExitCode = ""
                    Continue While
                End If

                ' Builds the per-level subtotal and grand-total tables, then arrays the selected
                ' row downward once for each data, spacer, subtotal and total row, and fills each
                ' row's texts.
                If fl.ExitCode = "Vertical" Then

                    _uiApp.ActiveUIDocument.Selection.Elements.Clear()
                    ' select Elements
                    If SelectionUtils.WindowSelect(_uiApp.ActiveUIDocument, "") Then
                        oLegendBlock.Quantity.AddSelected(_uiApp.ActiveUIDocument.Selection.Elements)
                        Dim VDistance As Double = GetDirectiondistance("V")
                        If VDistance < 0 Then Throw New InvalidProgramException

                        Dim dvRes As DataView = TemporaryArrayTable.DefaultView
                        dvRes.RowFilter = ""
                        ' Sorting by all grouping fields keeps the rows of one first-field value
                        ' together, which the subtotal walk below relies on.
                        dvRes.Sort = oCategories.GetGroupingFieldsSortString()

                        ' One row for each distinct value of the first grouping field; GrandTotal
                        ' holds the same "T" in every row so that all levels relate to one
                        ' grand-total row.
                        Dim dtLevels As DataTable = dvRes.ToTable(True, oCategories.GroupingFields(0).FieldName)
                        dtLevels.TableName = "LevelsData"
                        dtLevels.Columns.Add("GrandTotal")
                        For Each dr As DataRow In dtLevels.Rows
                            dr("GrandTotal") = "T"
                        Next dr

                        ' Relations are removed before the tables they link, since the DataSet
                        ' will not remove tables that are still related.
                        If _dsData.Relations.Contains("LevelsData") Then _dsData.Relations.Remove("LevelsData")
                        If _dsData.Relations.Contains("GrandTotal") Then _dsData.Relations.Remove("GrandTotal")
                        If _dsData.Tables.Contains("LevelsData") Then
                            _dsData.Tables("LevelsData").Constraints.Clear()
                            _dsData.Tables.Remove("LevelsData")
                        End If

                        _dsData.Tables.Add(dtLevels)

                        ' Yields a single row, because every level carries the same "T".
                        Dim dtGrandTotal As DataTable = dtLevels.DefaultView.ToTable(True, "GrandTotal")
                        dtGrandTotal.TableName = "GrandTotal"
                        If _dsData.Tables.Contains("GrandTotal") Then
                            _dsData.Tables("GrandTotal").Constraints.Clear()
                            _dsData.Tables.Remove("GrandTotal")
                        End If

                        _dsData.Tables.Add(dtGrandTotal)

                        DataSetUtilities.AddRelation(_dsData, "LevelsData", "LevelsData", oCategories.GroupingFields(0).FieldName, "ElementCountsFiltered", oCategories.GroupingFields(0).FieldName)
                        DataSetUtilities.AddRelation(_dsData, "GrandTotal", "GrandTotal", "GrandTotal", "LevelsData", "GrandTotal")

                        ' The Sum(Child.[...]) expression adds up a column over the LevelsData
                        ' rows that are children of the grand-total row; this needs the relation
                        ' added above.
                        For cIdx As Integer = oCategories.GroupingFields.Count To TemporaryArrayTable.Columns.Count - 1
                            Dim sName As String = TemporaryArrayTable.Columns(cIdx).ColumnName
                            dtLevels.Columns.Add(sName, GetType(Integer))
                            dtGrandTotal.Columns.Add(sName, GetType(Integer), "Sum(Child.[" & sName & "])")
                        Next cIdx

                        For Each drLevel As DataRow In dtLevels.Rows

                            Dim sTColumnName As String = ""
                            Dim sColumnName As String = dtLevels.Columns(0).ColumnName
                            ' Per-level totals are summed by hand over a filtered view. DBNull
                            ' counts as 0, so counts 2, blank and 3 give 5.
                            Dim stFilter As String = MyDataSet.GetString4RowFilter(sColumnName, drLevel(sColumnName))
                            Dim dv As New System.Data.DataView(TemporaryArrayTable, _
                                                                stFilter, _
                                                                "", _
                                                                System.Data.DataViewRowState.CurrentRows)

                            For cIdx As Integer = oCategories.GroupingFields.Count To TemporaryArrayTable.Columns.Count - 1
                                sTColumnName = TemporaryArrayTable.Columns(cIdx).ColumnName
                                Dim totalAmount As Integer = 0      '   кол-во эл-тов данного типа данного уровня

                                For Each dr As DataRowView In dv
                                    totalAmount += MyDataSet.GetIntegerValue(dr.Row(sTColumnName), 0)
                                Next

                                drLevel(sTColumnName) = totalAmount
                            Next
                        Next

                        ' One row for each data row, plus 5 per level (two blanks, the subtotal,
                        ' two blanks), plus 5 for the total. For example, 10 rows over 2 levels
                        ' give 25.
                        Dim stopWatch As Integer = TemporaryArrayTable.Rows.Count() + (dtLevels.Rows.Count() * 5) + 5
                        Dim oAddedSet As ElementSet = Nothing

                        If stopWatch > 200 Then
                            Utilities.MessageBoxUtilities.ShowMessage("messageNoMoreThan200Rows", MessageBoxIcon.Asterisk)
                            If Not subTran Is Nothing And subTran.GetStatus = TransactionStatus.Started Then subTran.RollBack()
                            Exit While
                        End If
                        Try
                            Utilities.ProgressUtilities.ShowProgressByMlCode("messageUpdatingLegend", True, False)
                            oAddedSet = ArrayWithoutAssociate("V", VDistance, stopWatch)
                            Utilities.ProgressUtilities.Hide(True)
                            oLegendBlock.Quantity.AddArrayed(oAddedSet)
                        Catch ex As Exception
                            If Not subTran Is Nothing And subTran.GetStatus = TransactionStatus.Started Then subTran.RollBack()
                            Utilities.ProgressUtilities.Hide(True)
                            Utilities.MessageBoxUtilities.ShowMessage1(ex.Message, MessageBoxIcon.Error, True, False)
                            If Not (fl Is Nothing) Then fl.Close()
                            Exit Sub
                        End Try

                        If Not (oAddedSet Is Nothing) Then
                            Dim oLegendComponentsList As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)
                            Dim oLegendDetailItemsList As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)
                            Dim oLegendTextsList As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)
                            ' The dictionaries are filled in parameter order: components, legend
                            ' text annotations, then detail items; only the second is used
                            ' afterwards.
                            Call GetLegendElements(oAddedSet, oLegendComponentsList, oLegendDetailItemsList, oLegendTextsList)

                            ' GetRowElements(n) later returns the text elements of legend row n as
                            ' a view with an Id column; the second argument is half the row
                            ' spacing.
                            Dim oLocationPoints As zaltezaElementsLocationPoints = New zaltezaElementsLocationPoints(oLegendDetailItemsList, Math.Abs(VDistance) / 2)
                            Dim GroupingField As String = oCategories.GroupingFields(0).FieldName

                            ' The walk starts with the first sorted row's level; an empty table
                            ' throws here, and the outer Catch handles it.
                            Dim CurrentGroupingFieldValue As String = DataSetUtilities.GetStringValue(dvRes(0)(GroupingField), "")
                            Dim RowCounter As Integer = 0                       ' for index
                            Dim LevelCounter As Integer = -1                        ' for locationPoints
                            Dim TextRowCounter As Integer = -1                 ' for textLists
                            '       add Level data and other stuff
                            For Each drvCounter As DataRowView In dvRes
                                Dim dr As DataRow = drvCounter.Row
                                ' Text indexes restart at 0 for each row: grouping values first,
                                ' then counts.
                                TextRowCounter = -1                                                      'select first textlist for textes in new row
                                LevelCounter += 1
                                Dim drvRowTextLists As DataView = oLocationPoints.GetRowElements(LevelCounter) ' get textLists for new row

                                ' A new level value means the previous level is finished. The
                                ' counter steps back because it was already advanced for this row,
                                ' so the subtotal block starts right after the last data row. For
                                ' example, with rows 0 and 1 on level A, row 2 writes the subtotal
                                ' block into rows 2 to 6 and its own data into row 7.
                                If DataSetUtilities.GetStringValue(dr(GroupingField), "") <> CurrentGroupingFieldValue Then

                                    LevelCounter -= 1


                                    SetLevelSubtotal(oLocationPoints, LevelCounter, dtLevels, CurrentGroupingFieldValue, oCategories, TemporaryArrayTable, GroupingField)

                                    CurrentGroupingFieldValue = dr(GroupingField)

                                    LevelCounter += 1

                                    drvRowTextLists = oLocationPoints.GetRowElements(LevelCounter)
                                End If


                                For Each oGroupInfo As zaltezaChoosedCategoryGroupingField In oCategories.GroupingFields
                                    TextRowCounter += 1
                                    ' write to label grouping field values
                                    SetLegendAnnotationParameters(drvRowTextLists, TextRowCounter, DataSetUtilities.GetStringValue(dr(oGroupInfo.FieldName), ""))
                                Next 'oGroupInfo


                                For cIdx As Integer = oCategories.GroupingFields.Count To TemporaryArrayTable.Columns.Count - 1
                                    TextRowCounter += 1
                                    ' write to label grouping field values
                                    SetLegendAnnotationParameters(drvRowTextLists, TextRowCounter, DataSetUtilities.GetStringValue(dr(cIdx), ""))
                                Next 'cIdx

                            Next

                            ' write current subtotal
                            SetLevelSubtotal(oLocationPoints, LevelCounter, dtLevels, CurrentGroupingFieldValue, oCategories, TemporaryArrayTable, GroupingField)

                            ' write total
                            SetTotal(oLocationPoints, LevelCounter, dtGrandTotal, oCategories, TemporaryArrayTable)
                        End If
                    End If

                    fl.ExitCode = ""
                    Continue While
                End If

            Catch ex As Exception
                ' Every error, including the distance checks, rolls back the whole
                ' sub-transaction, hides the progress display and ends the command.
                If Not subTran Is Nothing And subTran.GetStatus = TransactionStatus.Started Then subTran.RollBack()
                Utilities.ProgressUtilities.Hide(True)
                Utilities.MessageBoxUtilities.ShowMessage1(ex.Message, MessageBoxIcon.Error, True, False)
                Exit Sub
            End Try
            ' Reached for OK, Cancel and any code not handled above.
            Exit While
        End While
        ' Rolls back only if the sub-transaction is still started, as after the 200-row limits; OK
        ' and Cancel have already finished it.
        If Not subTran Is Nothing And subTran.GetStatus = TransactionStatus.Started Then subTran.RollBack()
        Utilities.ProgressUtilities.Hide(True)
    End Sub

    Private Sub RemoveArrayedElements(oLegendBlock As jalleTiaLegendBlock)
        Try
            If Not oLegendBlock Is Nothing Then
                Try
                    If Not oLegendBlock.Family Is Nothing And Not oLegendBlock.Family.Arrayed Is Nothing Then
                        If oLegendBlock.Family.Arrayed.Count > 0 Then
                            DocumentUtils.DeleteElements(_uiApp.ActiveUIDocument.Document, _
                                             (From uid As euid In oLegendBlock.Family.Arrayed _
                                             Where Not oLegendBlock.Family.Selected.Any(Function(x) x.UID = uid.UID)).Select(Function(uid) uid.UID).ToList())
                        End If
                    End If
                Catch ex As Exception
                End Try

                Try
                    If Not oLegendBlock.Grouping Is Nothing And Not oLegendBlock.Grouping.Arrayed Is Nothing Then
                        If oLegendBlock.Grouping.Arrayed.Count > 0 Then
                            DocumentUtils.DeleteElements(_uiApp.ActiveUIDocument.Document, _
                                             (From uid As euid In oLegendBlock.Grouping.Arrayed _
                                             Where Not oLegendBlock.Grouping.Selected.Any(Function(x) x.UID = uid.UID)).Select(Function(uid) uid.UID).ToList())
                        End If
                    End If
                Catch ex As Exception
                End Try

                Try
                    If Not oLegendBlock.Quantity Is Nothing And Not oLegendBlock.Quantity.Arrayed Is Nothing Then
                        If oLegendBlock.Quantity.Arrayed.Count > 0 Then
                            DocumentUtils.DeleteElements(_uiApp.ActiveUIDocument.Document, _
                                             (From uid As euid In oLegendBlock.Quantity.Arrayed _
                                             Where Not oLegendBlock.Quantity.Selected.Any(Function(x) x.UID = uid.UID)).Select(Function(uid) uid.UID).ToList())
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <exclude />
    Private Function CheckLegendTextList() As Boolean

        Dim legendComponents As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)
        Dim legendTexts As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)
        Dim legendDetailItems As Dictionary(Of Integer, Element) = New Dictionary(Of Integer, Element)
        Call GetLegendElements(_uiApp.ActiveUIDocument.Selection.Elements, legendComponents, legendTexts, legendDetailItems)

        Try
            If legendTexts.Count = 0 Then
                Utilities.MessageBoxUtilities.ShowMessage1(Localization.GetString("messgeNoGA", LegendFamilyNameShort), MessageBoxIcon.Exclamation, True, False)
                Return False
            End If

            Return True

        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <exclude />
    Private Function GetDirectiondistance(direction As String) As Double
        Dim firstLineLengthByDirection As Double = -1
        For Each oElement As Element In _uiApp.ActiveUIDocument.Selection.Elements
            If TypeOf oElement Is DetailLine Then
                Dim oLine As DetailLine = oElement
                If Not oLine.GeometryCurve Is Nothing AndAlso TypeOf oLine.GeometryCurve Is Line Then
                    Dim oCurrentLine As Line = oLine.GeometryCurve
                    Dim firstEndPoint As XYZ = CurveUtils.GetEndPoint(oCurrentLine, 0)
                    Dim secondEndPoint As XYZ = CurveUtils.GetEndPoint(oCurrentLine, 1)

                    Select Case direction
                        Case "H"
                            ' check Y
                            If Math.Abs(firstEndPoint.Y - secondEndPoint.Y) < 0.001 Then
                                If firstLineLengthByDirection < 0 Then
                                    firstLineLengthByDirection = oCurrentLine.Length()
                                Else
                                    If Math.Abs(firstLineLengthByDirection - oCurrentLine.Length()) > 0.001 Then
                                        Return -1
                                    End If
                                End If
                            End If
                        Case "V"
                            ' check X 
                            If Math.Abs(firstEndPoint.X - secondEndPoint.X) < 0.001 Then
                                If firstLineLengthByDirection < 0 Then
                                    firstLineLengthByDirection = oCurrentLine.Length()
                                Else
                                    If Math.Abs(firstLineLengthByDirection - oCurrentLine.Length()) > 0.001 Then
                                        Return -1
                                    End If
                                End If
                            End If
                    End Select
                End If
            End If
        Next

        Return firstLineLengthByDirection
    End Function

    ''' <exclude />
    Private Sub SetLevelSubtotal(oLocationPoints As zaltezaElementsLocationPoints, ByRef textListRowNum As Integer, ByRef dtLevels As DataTable, ByRef oldLevel As String, ByRef oChoosedCategories As zaltezaChoosedCategories, ByRef dtData As DataTable, ByRef LevelFieldName As String)
        ClearRow(oLocationPoints, textListRowNum, oChoosedCategories, dtData)
        ClearRow(oLocationPoints, textListRowNum, oChoosedCategories, dtData)

        textListRowNum += 1
        Dim drvRowTextLists As DataView = oLocationPoints.GetRowElements(textListRowNum)

        Dim TextRowCounter As Integer = -1
        ' write to label grouping field values
        TextRowCounter += 1
        SetLegendAnnotationParameters(drvRowTextLists, TextRowCounter, "Subtotal")
        For index As Integer = 1 To oChoosedCategories.GroupingFields.Count - 1
            TextRowCounter += 1
            ' write to label grouping field values
            SetLegendAnnotationParameters(drvRowTextLists, TextRowCounter, "")
        Next

        Dim dvLevelsData As DataView
        'filter for sql-injection "'"
        If oldLevel = "" Then
            dvLevelsData = New DataView(dtLevels, "[" & LevelFieldName & "] is NULL", "", DataViewRowState.CurrentRows)
        Else
            dvLevelsData = New DataView(dtLevels, "[" & LevelFieldName & "]='" & DataSetUtilities.SqlEncode(oldLevel) & "'", "", DataViewRowState.CurrentRows)
        End If


        If dvLevelsData.Count = 1 Then
            For cIdx As Integer = oChoosedCategories.GroupingFields.Count To dtData.Columns.Count - 1
                TextRowCounter += 1
                Dim stColumn As String = dtData.Columns(cIdx).ColumnName
                ' write to label grouping field values
                SetLegendAnnotationParameters(drvRowTextLists, TextRowCounter, DataSetUtilities.GetStringValue(dvLevelsData(0)(stColumn), "0"))
            Next cIdx
        End If

        ClearRow(oLocationPoints, textListRowNum, oChoosedCategories, dtData)
        ClearRow(oLocationPoints, textListRowNum, oChoosedCategories, dtData)
    End Sub

    ''' <summary>
    ''' Advances the ByRef row counter first, then blanks every text in that row, so successive
    ''' calls clear successive rows.
    ''' </summary>
    Private Sub ClearRow(oLocationPoints As zaltezaElementsLocationPoints, _
                         ByRef textListRowNum As Integer, _
                         ByRef oChoosedCategories As zaltezaChoosedCategories, _
                         ByRef dtData As DataTable)
        textListRowNum += 1
        Dim drvRowTextLists As DataView
        drvRowTextLists = oLocationPoints.GetRowElements(textListRowNum)

        For TextRowCounter As Integer = 0 To drvRowTextLists.Count - 1
            ' write to label grouping field values
            SetLegendAnnotationParameters(drvRowTextLists, TextRowCounter, "")
        Next TextRowCounter
    End Sub

    ''' <exclude />
    Private Sub SetLegendAnnotationParameters(dvRowTextLists As DataView, ByRef textListColumnNum As Integer, value As String)
        Dim parameter As Parameter = Nothing
        Dim oTextelement As Element = CollectorUtils.GetElement(_uiApp.ActiveUIDocument, CType(dvRowTextLists(textListColumnNum)("Id"), Integer))


        If oTextelement IsNot Nothing Then
            Dim countParameters As Integer = ParameterUtils.ParametersSet(oTextelement).Size
            If countParameters <> 1 Then      'parameters count >1 - must be only one parameter
                ' Text Note => must check parameter "Text"
                parameter = oTextelement.Parameter("Text")
                If parameter Is Nothing OrElse parameter.StorageType <> StorageType.String Then
                    'exclude error exit code
                End If
            Else
                For Each parameter In ParameterUtils.ParametersSet(oTextelement)
                Next
            End If

            If parameter IsNot Nothing AndAlso parameter.StorageType = StorageType.String Then
                parameter.Set(value)
            End If
        End If

    End Sub

    ''' <exclude />
    Private Sub SetTextNoteFromDataTable(oElementSet As ElementSet, ByRef dtData As DataTable, iStarFromColumn As Integer)
        Dim RowCounter As Integer = iStarFromColumn
        For Each oElement As Element In oElementSet
            Try
                If TypeOf oElement Is TextNote Then
                    Dim oTextNote As TextNote = CType(oElement, TextNote)
                    oTextNote.Text = dtData.Columns(RowCounter).ColumnName
                    RowCounter += 1
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <exclude />
    Private Sub SetTextNoteFromGroupingFields(oElementSet As ElementSet, oChoosedCategories As zaltezaChoosedCategories)
        Dim RowCounter As Integer = 0
        Dim GrpCounter As Integer = oChoosedCategories.GroupingFields.Count
        For Each oElement As Element In oElementSet
            Try
                If TypeOf oElement Is TextNote Then
                    Dim oTextNote As TextNote = CType(oElement, TextNote)
                    oTextNote.Text = oChoosedCategories.GroupingFields(GrpCounter - 1 - RowCounter).Caption
                    RowCounter += 1
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <exclude />
    Private Sub SetLegendComponentsFromDataTable(oElementSet As ElementSet, ByRef dtData As DataTable, ByRef dtElements As DataTable, iStarFromColumn As Integer)
        ' A built-in category's id integer equals its enum value, so the enum can be compared
        ' directly.
        Dim LegendComponentsCategoryId As Integer = BuiltInCategory.OST_LegendComponents
        Dim HasLegendComponentsCounter As Integer = 0
        Dim columnCounter As Integer = iStarFromColumn

        For Each oElement As Element In oElementSet
            Try

                If oElement.Category IsNot Nothing AndAlso oElement.Category.Id.IntegerValue = LegendComponentsCategoryId Then
                    HasLegendComponentsCounter += 1
                    Dim parameter As Parameter = oElement.Parameter(BuiltInParameter.LEGEND_COMPONENT)
                    If Not parameter Is Nothing Then

                        Dim stTypeName As String = dtData.Columns(columnCounter).ColumnName

                        Dim dvSymbol As New System.Data.DataView(dtElements, "[Name] = '" & _
                                                                 DataSetUtilities.SqlEncode(stTypeName) & "'", "", DataViewRowState.CurrentRows)
                        For Each drv As DataRowView In dvSymbol
                            Dim oSourceElement As Element = CType(drv("Element"), Element)
                            Dim targeAsElementType As Element = ElementInfoUtils.GetObjectTypeAsElement(oSourceElement, Nothing)

                            ' Within the active document, the type can be used directly; a missing
                            ' type removes the legend component.
                            If DocumentUtils.IsActiveUIDocument(_uiApp, oSourceElement.Document) Then
                                ' It is Symbol's element

                                If targeAsElementType IsNot Nothing Then
                                    parameter.Set(targeAsElementType.Id)
                                Else
                                    DocumentUtils.DeleteElement(_uiApp.ActiveUIDocument.Document, oElement)
                                End If

                            Else
                                Dim symbolName As String = ParameterUtils.GetParameterValueString(targeAsElementType, BuiltInParameter.SYMBOL_NAME_PARAM)
                                If symbolName <> "" Then
                                    Dim oElementType As Element = GetSymbol(symbolName)
                                    If oElementType IsNot Nothing Then
                                        parameter.Set(oElementType.Id)
                                    Else
                                        If parameter.Element Is Nothing Then
                                            ' нет возможности переопределить таким образом номер эл-та в легенде
                                            Exit For
                                        End If

                                        Dim deleteElement As Element = parameter.Element
                                        If HasLegendComponentsCounter <> 1 Then
                                            DocumentUtils.DeleteElement(_uiApp.ActiveUIDocument.Document, deleteElement)
                                        Else
                                            Dim oHideElements As New ElementSet
                                            oHideElements.Insert(deleteElement)
                                            ViewUtils.HideElements(_uiApp.ActiveUIDocument.Document.ActiveView, oHideElements)
                                        End If
                                    End If
                                End If
                            End If
                            ' Only the first matching row is used.
                            Exit For
                        Next
                        columnCounter += 1
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <exclude />
    Private Function GetSymbol(name As String) As Element
        Try
            Dim dvSymbol As New DataView(_dsData.Tables("Symbols"), "[Name] = '" & DataSetUtilities.SqlEncode(name) & "'", "", DataViewRowState.CurrentRows)
            If dvSymbol.Count > 0 Then
                Dim oReturn As Element = CType(dvSymbol(0)("ElementObject"), Element)
                Return oReturn
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <exclude />
    Public Function GetLegendElements(oElementSet As ElementSet, _
                                       ByRef ComponentList As Dictionary(Of Integer, Element), _
                                       ByRef TextList As Dictionary(Of Integer, Element), _
                                       ByRef DetailItems As Dictionary(Of Integer, Element)) As Boolean
        Dim AnnotationSymbol_CategoryId As Integer = _uiApp.ActiveUIDocument.Document.Settings.Categories(BuiltInCategory.OST_GenericAnnotation).Id.IntegerValue
        Dim DetailItem_CategoryId As Integer = _uiApp.ActiveUIDocument.Document.Settings.Categories(BuiltInCategory.OST_DetailComponents).Id.IntegerValue

        For Each oElement As Element In oElementSet
            Dim bIsComponentOrRevitLinks As Boolean = False
            Dim parameter As Parameter = oElement.Parameter(BuiltInParameter.LEGEND_COMPONENT)
            If parameter IsNot Nothing Then
                Dim oLegendComponent As Element = CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, parameter.AsElementId())
                If oLegendComponent IsNot Nothing Then
                    ComponentList.Add(ComponentList.Count + 1, oElement)
                    bIsComponentOrRevitLinks = True
                End If
            End If

            If Not bIsComponentOrRevitLinks AndAlso oElement.Category IsNot Nothing AndAlso oElement.Category.Id.IntegerValue = AnnotationSymbol_CategoryId Then
                ' annotation symbols
                If TypeOf oElement Is AnnotationSymbol Then
                    Dim symbolFamilyTypeParameter As Parameter = oElement.Parameter(BuiltInParameter.ELEM_TYPE_PARAM)
                    If symbolFamilyTypeParameter IsNot Nothing Then
                        Dim elementType As Element = CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, symbolFamilyTypeParameter.AsElementId())
                        Dim elementFamilyParameter As Parameter = elementType.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME)
                        If elementFamilyParameter IsNot Nothing Then
                            Dim sFamilyName As String = elementFamilyParameter.AsString().PadRight(LegendFamilyNameShort.Length + 1).Substring(0, LegendFamilyNameShort.Length)
                            If sFamilyName = LegendFamilyNameShort Then
                                TextList.Add(TextList.Count + 1, oElement)
                            End If
                        End If
                    End If
                End If
            End If

            If oElement.Category IsNot Nothing AndAlso oElement.Category.Id.IntegerValue = DetailItem_CategoryId Then
                ' detail items
                If TypeOf oElement Is FamilyInstance Then
                    Dim symbolFamilyTypeParameter As Parameter = oElement.Parameter(BuiltInParameter.ELEM_TYPE_PARAM)
                    If symbolFamilyTypeParameter IsNot Nothing Then
                        Dim elementType As Element = CollectorUtils.GetElement(_uiApp.ActiveUIDocument.Document, symbolFamilyTypeParameter.AsElementId())
                        Dim elementFamilyNameParameter As Parameter = elementType.Parameter(BuiltInParameter.ALL_MODEL_FAMILY_NAME)
                        If elementFamilyNameParameter IsNot Nothing AndAlso elementFamilyNameParameter.StorageType = StorageType.String AndAlso TelveTor.Utilities.StringUtils.CompareByLeft(elementFamilyNameParameter.AsString(), LegendDetailItemName) Then
                            DetailItems.Add(DetailItems.Count + 1, oElement)
                        End If
                    End If
                End If
            End If
        Next
        Return True
    End Function

    ''' <exclude />
    Private Sub SetTotal(oLocationPoints As zaltezaElementsLocationPoints, ByRef textListRowNum As Integer, ByRef dtTotal As DataTable, ByRef oChoosedCategories As zaltezaChoosedCategories, ByRef dtData As DataTable)
        ClearRow(oLocationPoints, textListRowNum, oChoosedCategories, dtData)
        ClearRow(oLocationPoints, textListRowNum, oChoosedCategories, dtData)

        textListRowNum += 1
        Dim drvRowTextLists As DataView
        drvRowTextLists = oLocationPoints.GetRowElements(textListRowNum)

        Dim TextRowCounter As Integer = -1
        ' write to label grouping field values
        TextRowCounter += 1
        SetLegendAnnotationParameters(drvRowTextLists, TextRowCounter, "Total")
        For index As Integer = 1 To oChoosedCategories.GroupingFields.Count - 1
            TextRowCounter += 1
            ' write to label grouping field values
            SetLegendAnnotationParameters(drvRowTextLists, TextRowCounter, "")
        Next

        For cIdx As Integer = oChoosedCategories.GroupingFields.Count To dtData.Columns.Count - 1
            TextRowCounter += 1
            Dim stColumnName As String = dtData.Columns(cIdx).ColumnName
            ' write to label grouping field values
            SetLegendAnnotationParameters(drvRowTextLists, TextRowCounter, DataSetUtilities.GetStringValue(dtTotal.Rows(0)(stColumnName), "0"))
        Next cIdx

        ClearRow(oLocationPoints, textListRowNum, oChoosedCategories, dtData)
        ClearRow(oLocationPoints, textListRowNum, oChoosedCategories, dtData)
    End Sub

    ''' <summary>
    ''' Clones only the structure, drops the columns hidden in the grid, then copies each grid row's
    ''' cells, so the grid's order and visible rows carry over. The name lets later code find the
    ''' table in _dsData.
    ''' </summary>
    Private Function CreateDataTable4Array(ByRef dtElementCounts As DataTable, ByRef oDataGridView As DataGridView) As DataTable
        Dim dtTemp As DataTable
        dtTemp = dtElementCounts.Clone
        dtTemp.TableName = "ElementCountsFiltered"

        ' remove hide columns
        For Each oCol As DataGridViewColumn In oDataGridView.Columns
            If Not oCol.Visible AndAlso dtTemp.Columns.Contains(oCol.Name) Then
                dtTemp.Columns.Remove(oCol.Name)
            End If
        Next
        dtTemp.AcceptChanges()

        ' copy the rows shown in the grid
        For Each dgRow As DataGridViewRow In oDataGridView.Rows
            Dim dr As DataRow = dtTemp.NewRow
            For Each dgCol As DataGridViewColumn In oDataGridView.Columns
                If dtTemp.Columns.Contains(dgCol.Name) Then dr(dgCol.Name) = dgRow.Cells(dgCol.Name).Value
            Next
            dtTemp.Rows.Add(dr)
        Next
        Return dtTemp
    End Function

    ''' <summary>
    ''' Lists every family symbol with its name, sorted by name, as the "Symbols" table; rows that
    ''' fail are skipped, and any other error returns Nothing.
    ''' </summary>
    Public Function GetFamilySymbolsData() As DataTable
        Try
            Dim allFamilySymbols As HashSet(Of Element) = CollectorUtils.GetElementsByType(_uiApp, GetType(FamilySymbol))
            Dim oQuery = (From element As Element In allFamilySymbols Let elementName = ParameterUtils.GetParameterValueString(element, BuiltInParameter.SYMBOL_NAME_PARAM) Select element, elementName).OrderBy(Function(c) c.elementName)

            Dim dtScopeBoxes As New DataTable("Symbols")
            Dim drScopeBoxes As DataRow
            Dim strSymbolName As String
            dtScopeBoxes.Columns.Add("ElementObject", GetType(Element))
            dtScopeBoxes.Columns.Add("Name")

            For Each tuple In oQuery
                Try
                    drScopeBoxes = dtScopeBoxes.NewRow
                    drScopeBoxes("ElementObject") = tuple.element
                    strSymbolName = tuple.elementName
                    drScopeBoxes("Name") = strSymbolName
                    dtScopeBoxes.Rows.Add(drScopeBoxes)
                Catch ex As Exception
                    Continue For
                End Try
            Next
            Return dtScopeBoxes
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs only when all three parts were already arrayed. It deletes their copies, clears the
    ''' quantity selection and rebuilds the header and grouping rows from the current data; quantity
    ''' rows are not rebuilt here.
    ''' </summary>
    Private Sub RefreshLegendBlock(oLegendBlock As jalleTiaLegendBlock, _
                                   dtElementCounts As DataTable, _
                                   oChoosedCategories As zaltezaChoosedCategories, _
                                   oDataGridView As DataGridView)

        If oLegendBlock.Grouping.Arrayed.Count > 0 AndAlso _
        oLegendBlock.Family.Arrayed.Count > 0 AndAlso _
        oLegendBlock.Quantity.Arrayed.Count > 0 Then
            oLegendBlock.DeleteArrayedElements(_uiApp, oLegendBlock.Quantity)
            oLegendBlock.DeleteArrayedElements(_uiApp, oLegendBlock.Family)
            oLegendBlock.DeleteArrayedElements(_uiApp, oLegendBlock.Grouping)

            oLegendBlock.Quantity.Selected.Clear()
            AddBidLegendElements(dtElementCounts, oLegendBlock, oChoosedCategories, oDataGridView)
        End If

    End Sub

    ''' <summary>
    ''' Repeats the Horizontal and HorizontalGrouping steps without a dialog by reselecting the
    ''' stored originals. Unlike the dialog steps, it does not check the distances or the 200 limit.
    ''' </summary>
    Public Sub AddBidLegendElements(dtElements As DataTable, _
                                    oLegendBlock As jalleTiaLegendBlock, _
                                    oChoosedCategories As zaltezaChoosedCategories, _
                                    oDataGridView As DataGridView)

        ' create dataTable 
        Dim dtSymbol As DataTable = GetFamilySymbolsData()
        Dim dtTemporaryArrayTable As DataTable

        dtTemporaryArrayTable = CreateDataTable4Array(dtElements, oDataGridView)

        If _dsData.Tables.Contains("ElementCountsFiltered") Then
            If _dsData.Relations.Contains("LevelsData") Then
                _dsData.Relations.Remove("LevelsData")
            End If
            If _dsData.Tables("ElementCountsFiltered").Constraints.Contains("LevelsData") Then
                _dsData.Tables("ElementCountsFiltered").Constraints.Remove("LevelsData")
            End If
            _dsData.Tables.Remove("ElementCountsFiltered")
        End If
        _dsData.Tables.Add(dtTemporaryArrayTable)
        If _dsData.Tables.Contains("Symbols") Then
            _dsData.Tables.Remove("Symbols")
        End If
        _dsData.Tables.Add(dtSymbol)


        ' set family
        oLegendBlock.Family.SelectSelected(_uiApp.ActiveUIDocument)
        '       get distance in Unit
        Dim HDistance As Double = GetDirectiondistance("H")
        '       check grouping elements count
        Dim lowerRowsCount4Grouping As Integer = oChoosedCategories.GroupingFields.Count
        '       array group elements without association
        Dim oAddedSet As ElementSet = ArrayWithoutAssociate("H", HDistance, dtTemporaryArrayTable.Columns.Count - lowerRowsCount4Grouping)
        oLegendBlock.Family.AddArrayed(oAddedSet)
        '       put Element info data to elements text
        SetTextNoteFromDataTable(oAddedSet, dtTemporaryArrayTable, lowerRowsCount4Grouping)
        ' write to element components text values
        SetLegendComponentsFromDataTable(oAddedSet, dtTemporaryArrayTable, _dsData.Tables("Elements"), lowerRowsCount4Grouping)

        ' set grouping field
        oLegendBlock.Grouping.SelectSelected(_uiApp.ActiveUIDocument)

        '       get distance in Unit
        Dim VDistance As Double = GetDirectiondistance("H") * -1
        '       array legend grouping elements without association
        Dim oAddedGroupingSet As ElementSet = ArrayWithoutAssociate("H", VDistance, oChoosedCategories.GroupingFields.Count)
        oLegendBlock.Grouping.AddArrayed(oAddedGroupingSet)

        ' write to grouping field captions
        oChoosedCategories.SetCaptions4GroupingFieldsField(oDataGridView)

        '       put Element info data to elements text
        SetTextNoteFromGroupingFields(oAddedGroupingSet, oChoosedCategories)
    End Sub

    ''' <summary>
    ''' Looks for families whose names start with each legend prefix. If either is missing, it asks
    ''' whether to load the missing ones from libraryLocation as prefix plus ".rfa". Both missing
    ''' selects a different closing message. Always returns True, whether or not anything was
    ''' loaded.
    ''' </summary>
    Public Function CheckLegendElements(libraryLocation As String) As Boolean
        '   Check legend feature
        Dim errorMessage As String = ""
        Dim errorsCounter As Integer = 0                                            ' count errors - 2 - load all 

        Dim gaFamilyCollector As List(Of Family) = CollectorUtils.GetFamiliesByNameStart(_uiApp.ActiveUIDocument.Document, LegendFamilyNameShort)

        If gaFamilyCollector Is Nothing OrElse gaFamilyCollector.Count = 0 Then
            errorsCounter += 1
            errorMessage += Localization.GetString("messgeNoGAP", LegendFamilyNameShort) & ControlChars.NewLine
        End If

        Dim dipFamilyCollector As List(Of Family) = CollectorUtils.GetFamiliesByNameStart(_uiApp.ActiveUIDocument.Document, LegendDetailItemName)
        If dipFamilyCollector Is Nothing OrElse dipFamilyCollector.Count = 0 Then
            errorsCounter += 1
            errorMessage += Localization.GetString("messgeNoDIP", LegendDetailItemName) & ControlChars.NewLine
        End If

        If Not String.IsNullOrEmpty(errorMessage) Then
            If errorsCounter = 2 Then
                errorMessage += ControlChars.NewLine + ControlChars.NewLine + Localization.GetString("message101")
            Else
                errorMessage += ControlChars.NewLine + ControlChars.NewLine + Localization.GetString("messageDoYouWantToLoadIt")
            End If

            Dim dr As System.Windows.Forms.DialogResult = Utilities.MessageBoxUtilities.ShowTextYesNoVB(errorMessage)
            If dr = DialogResult.Yes Then
                Dim gaFamilyFilePath As String
                Dim dipFamilyFilePath As String
                If gaFamilyCollector Is Nothing OrElse gaFamilyCollector.Count = 0 Then
                    gaFamilyFilePath = Path.Combine(libraryLocation, LegendFamilyNameShort & ".rfa")
                    Dim loadResult As LoadFamilyResult = Nothing
                    FamilyLoaderUtilities.LoadFamily(_uiApp, gaFamilyFilePath, True, loadResult, Common.ConfigAppDomain.GetComponentDisplayName, False)
                End If

                If dipFamilyCollector Is Nothing OrElse dipFamilyCollector.Count = 0 Then
                    dipFamilyFilePath = Path.Combine(libraryLocation, LegendDetailItemName & ".rfa")
                    Dim loadResult As LoadFamilyResult = Nothing
                    FamilyLoaderUtilities.LoadFamily(_uiApp, dipFamilyFilePath, True, loadResult, Common.ConfigAppDomain.GetComponentDisplayName, False)
                End If
            End If
        End If

        Return True
    End Function

    Private Function ArrayWithoutAssociate(vectorDirection As String, vectorLength As Double, count As Integer) As ElementSet
        '   array group elements without association
        Dim oAddedSet As ElementSet = Nothing

        ' With count 1, no copies are made and the current selection itself is returned.
        If count = 1 Then
            oAddedSet = New ElementSet
            For Each oElement As Element In _uiApp.ActiveUIDocument.Selection.Elements
                oAddedSet.Insert(oElement)
            Next oElement
            Return oAddedSet
        End If

        If Not (_uiApp.ActiveUIDocument.Selection.Elements Is Nothing) Then
            Select Case vectorDirection
                Case "H"
                    ' "H" offsets copies by vectorLength along X and "V" offsets them along -Y, so
                    ' positive vertical spacing goes downward; any other direction returns
                    ' Nothing.
                    oAddedSet = TransformationUtils.ArrayElementsWithoutAssociation(_uiApp.ActiveUIDocument.ActiveView, _uiApp.ActiveUIDocument.Selection.Elements, ((count)), New XYZ(vectorLength, 0, 0))
                Case "V"
                    oAddedSet = TransformationUtils.ArrayElementsWithoutAssociation(_uiApp.ActiveUIDocument.ActiveView, _uiApp.ActiveUIDocument.Selection.Elements, ((count)), New XYZ(0, (vectorLength) * -1, 0))
            End Select
        End If


        Return oAddedSet
    End Function
End Class

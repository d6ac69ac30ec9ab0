' Keeps a user's chosen categories together with grouping fields, filtering fields and element
' filters, saved to and loaded from an XML file in application data. Grouping fields drive most of
' the behaviour. They supply the sort string and column list for grouped tables and the DataView
' row filter for a clicked grid cell. Their column captions come either from localization through
' Translate or from the grid headers. DefaultValue seeds Category and Level. init returns Nothing
' when the file cannot be read, so callers must handle Nothing.
Namespace PelreLiaSerialization

    '''<summary>
    '''   zaltezaChoosedCategories
    '''</summary>
    Public Class zaltezaChoosedCategories
        Implements ICloneable

#Region "Fields"
        Public Categories As List(Of zaltezaChoosedCategory)
        Public GroupingFields As List(Of zaltezaChoosedCategoryGroupingField)
        Public FilteringFields As List(Of zaltezaChoosedCategoryGroupingField)
        Public dataFilters As List(Of ElementFilterInfo)
#End Region

        ''' <summary>
        ''' All four lists start empty; Clone and the loops over GroupingFields depend on this,
        ''' since they do not check for Nothing.
        ''' </summary>
        Public Sub New()
            Categories = New List(Of zaltezaChoosedCategory)
            GroupingFields = New List(Of zaltezaChoosedCategoryGroupingField)
            FilteringFields = New List(Of zaltezaChoosedCategoryGroupingField)
            dataFilters = New List(Of ElementFilterInfo)
        End Sub

#Region "Methods"

#Region "Serialize"
        Public Shared Function init() As zaltezaChoosedCategories
            Dim defName = "_ChoosedCategories.xml"
            Return init(defName)
        End Function
        ''' <summary>
        ''' Any failure, including a missing or malformed file, yields Nothing rather than an empty
        ''' or default instance.
        ''' </summary>
        Public Shared Function init(ByVal fileName As String) As zaltezaChoosedCategories
            Dim oBid As New zaltezaChoosedCategories
            Try
                oBid = CType(ZenneNia.Extentions.Utilities.ApplicationData.DeserializeXml(oBid.GetType, fileName), zaltezaChoosedCategories)
            Catch ex As Exception
                Return Nothing
            End Try
            Return oBid
        End Function
#End Region

        ''' <summary>
        ''' Builds a new instance on every read, with Category and Level as both filtering and
        ''' grouping fields; their captions are translated when the fields are constructed.
        ''' </summary>
        Public Shared ReadOnly Property DefaultValue() As zaltezaChoosedCategories
            Get
                Dim result As New zaltezaChoosedCategories
                result.FilteringFields.AddRange(New zaltezaChoosedCategoryGroupingField() _
                                                {New zaltezaChoosedCategoryGroupingField("Category"), New zaltezaChoosedCategoryGroupingField("Level")})
                result.GroupingFields.AddRange(New zaltezaChoosedCategoryGroupingField() _
                                              {New zaltezaChoosedCategoryGroupingField("Category"), New zaltezaChoosedCategoryGroupingField("Level")})
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Builds a DataView row filter selecting the source rows behind a cell. It adds one clause
        ''' per grouping field, using that field's value in the cell's row, plus a clause matching
        ''' the Name column against the cell's column name. The cell value must convert to Integer,
        ''' because CInt throws otherwise, and every grouping field must exist as a grid column.
        ''' </summary>
        Public Function GetDataGridCellFilter(ByVal oCell As DataGridViewCell) As String
            Dim num As Integer = CInt(oCell.Value)
            Dim oDataView As DataGridView = oCell.DataGridView
            Dim result As String = ""

            For Each oFilteringField As zaltezaChoosedCategoryGroupingField In Me.GroupingFields
                ' Id is compared unquoted and null becomes "is null". Non-string values use the
                ' invariant culture, so number formatting does not follow the user's locale.
                ' Example: Id 42 in the row gives " AND [Id]=42".
                If oFilteringField.FieldName = "Id" Then
                    Dim str As String = " AND "
                    Dim oValue As Object = oDataView.Rows(oCell.RowIndex).Cells(oFilteringField.FieldName).Value
                    If TypeOf oValue Is DBNull Then
                        str &= "[" & oFilteringField.FieldName & "] is null"
                    Else
                        If TypeOf oValue Is String Then
                            Dim stringValue As String = CStr(oValue)
                            str &= "[" & oFilteringField.FieldName & "]=" & stringValue
                        Else
                            str &= "[" & oFilteringField.FieldName & "]=" & Convert.ToString(oValue, System.Globalization.CultureInfo.InvariantCulture)
                        End If
                    End If
                    result &= str
                Else
                    result &= " AND " & MyDataSet.GetString4RowFilter(oFilteringField.FieldName, oDataView.Rows(oCell.RowIndex).Cells(oFilteringField.FieldName).Value)
                End If
            Next

            result &= " AND " & MyDataSet.GetString4RowFilter("Name", oDataView.Columns(oCell.ColumnIndex).Name)

            ' Every clause was prefixed with " AND ", which is five characters, so this removes
            ' only the leading one: " AND a AND b" becomes "a AND b". The Name clause guarantees
            ' that at least one prefix exists.
            result = result.Substring(5)
            Return result
        End Function

#Region "Categories"
        ''' <summary>
        ''' Adds without checking for an existing Id; AddCategoryUnic is the variant that skips
        ''' duplicates.
        ''' </summary>
        Public Sub AddCategory(ByVal Id As Integer, ByVal Name As String)
            If Me.Categories Is Nothing Then Me.Categories = New List(Of zaltezaChoosedCategory)
            Me.Categories.Add(New zaltezaChoosedCategory(Id, Name))
        End Sub
        ''' <summary>
        ''' Removes every entry matching both Id and Name, so a category added twice goes in one
        ''' call.
        ''' </summary>
        Public Sub RemoveCategory(ByVal Id As Integer, ByVal Name As String)
            If Me.Categories IsNot Nothing Then Me.Categories.RemoveAll(Function(x As zaltezaChoosedCategory) (x.Name = Name) And (x.Id = Id))
        End Sub
        ''' <summary>
        ''' Looks up each name in the document's model category table and adds every matching row.
        ''' FindRows searches on the sort key, which is why Sort is set to Name first. A name with
        ''' no match adds nothing, and a repeated name adds its category again.
        ''' </summary>
        Public Sub AddCategories(ByVal doc As Autodesk.Revit.DB.Document, ByVal categoryNames As IEnumerable(Of String))
            Dim categoryTable = MyCategories.GetModelCategoryTable(doc, False, False)
            For Each oCategoryName In categoryNames
                categoryTable.DefaultView.Sort = "Name"
                For Each oRowView As DataRowView In categoryTable.DefaultView.FindRows(oCategoryName)
                    AddCategory(CInt(oRowView("Id")), _
                                CStr(oRowView("Name")))
                Next
            Next
        End Sub
        ''' <summary>
        ''' Uniqueness is by Id only, so a second entry with the same Id but a different Name is
        ''' dropped.
        ''' </summary>
        Public Sub AddCategoryUnic(ByVal Id As Integer, ByVal Name As String)
            Dim newDCategory = New zaltezaChoosedCategory(Id, Name)
            If Not ContainsCategory(newDCategory) Then Me.Categories.Add(newDCategory)
        End Sub
        ''' <summary>
        ''' Creates the list when it is Nothing so that the caller's Add that follows does not fail.
        ''' </summary>
        Private Function ContainsCategory(ByVal item As zaltezaChoosedCategory) As Boolean
            If Me.Categories Is Nothing Then
                Me.Categories = New List(Of zaltezaChoosedCategory)
                Return False
            End If
            For Each element In Me.Categories
                If element.Id = item.Id Then Return True
            Next
            Return False
        End Function

#End Region

#Region "Grouping"
        Public Sub AddGroupingField(ByVal Name As String)
            If Me.GroupingFields Is Nothing Then Me.GroupingFields = New List(Of zaltezaChoosedCategoryGroupingField)
            Me.GroupingFields.Add(New zaltezaChoosedCategoryGroupingField(Name))
        End Sub
#End Region

#Region "Serialize"
        Public Sub Serialize()
            Dim defName = "_ChoosedCategories.xml"
            Me.Serialize(defName)
        End Sub
        Public Sub Serialize(ByVal fileName As String)
            ZenneNia.Extentions.Utilities.ApplicationData.SerializeXml(Me, fileName)
        End Sub
#End Region

#Region "Sort"
        ''' <summary>
        ''' Comma-joined field names for a DataView sort: Category then Level gives
        ''' "Category,Level", and an empty list gives "".
        ''' </summary>
        Public Function GetGroupingFieldsSortString() As String
            Dim result As String = ""
            For Each oGroupingField As zaltezaChoosedCategoryGroupingField In Me.GroupingFields
                result &= "," & oGroupingField.FieldName
            Next
            If result <> "" Then result = result.Substring(1)
            Return result
        End Function
        Public Function GetGroupingFieldsFieldNames() As String()
            Dim result As New List(Of String)
            For Each oGroupingField As zaltezaChoosedCategoryGroupingField In Me.GroupingFields
                result.Add(oGroupingField.FieldName)
            Next
            GetGroupingFieldsFieldNames = result.ToArray
        End Function
#End Region

#Region "Caption"
        ''' <summary>
        ''' Copies each grid column header into the matching field's Caption; fields with no such
        ''' column keep their caption. SetMultilanguage does the reverse.
        ''' </summary>
        Public Sub SetCaptions4GroupingFieldsField( _
                                                    ByVal oDataGridView As DataGridView)
            For Each oGroupingField As zaltezaChoosedCategoryGroupingField In Me.GroupingFields
                If oDataGridView.Columns.Contains(oGroupingField.FieldName) Then
                    oGroupingField.Caption = oDataGridView.Columns(oGroupingField.FieldName).HeaderText
                End If
            Next
        End Sub
#End Region

#Region "Clone"
        ''' <summary>
        ''' The lists are new, but their items are the same objects, so changing a grouping field's
        ''' Caption on the clone also changes it here. A list that is Nothing makes the copy throw.
        ''' </summary>
        Public Function Clone() As zaltezaChoosedCategories
            Dim oaaChoosedCategories = New zaltezaChoosedCategories
            With oaaChoosedCategories
                .Categories = New List(Of zaltezaChoosedCategory)(Me.Categories)
                .GroupingFields = New List(Of zaltezaChoosedCategoryGroupingField)(Me.GroupingFields)
                .FilteringFields = New List(Of zaltezaChoosedCategoryGroupingField)(Me.FilteringFields)
                .dataFilters = New List(Of ElementFilterInfo)
                .dataFilters.AddRange(Me.dataFilters)
            End With
            Return oaaChoosedCategories
        End Function
        Public Function CloneObject() As Object
            Return Me.Clone
        End Function
        ''' <summary>
        ''' ICloneable goes through CloneObject to the typed Clone, so all three routes return the
        ''' same kind of shallow copy.
        ''' </summary>
        Private Function System_ICloneable_Clone() As Object Implements System.ICloneable.Clone
            Return Me.CloneObject()
        End Function
#End Region

#Region "Translation"
        ''' <summary>
        ''' Overwrites every grouping field's caption with its localized text, or with the field
        ''' name when no translation exists.
        ''' </summary>
        Public Sub Translate()
            For Each item As zaltezaChoosedCategoryGroupingField In Me.GroupingFields
                item.Caption = Translate(item.FieldName)
            Next
        End Sub
        ''' <summary>
        ''' Looks up "globalCaption" followed by the field name. Text that is empty or begins with
        ''' "$" counts as no translation. A Nothing result throws inside the Try, so all three cases
        ''' fall back to the field name. fieldName is ByRef but never changed.
        ''' </summary>
        Public Shared Function Translate(ByRef fieldName As String) As String
            Dim result As String = Tallenex.Mui.Localization.GetString("globalCaption" & fieldName)
            Try
                If result.Length > 0 Then If result.Substring(0, 1) <> "$" Then Return result
            Catch ex As Exception
            End Try
            Return fieldName
        End Function
        ''' <summary>
        ''' Applies non-empty captions as column headers; an error for one field is ignored and the
        ''' next field is still processed.
        ''' </summary>
        Public Sub SetMultilanguage(ByVal dataGridView As DataGridView)
            For Each elem In Me.GroupingFields
                Try
                    If dataGridView.Columns.Contains(elem.FieldName) Then
                        If Not String.IsNullOrEmpty(elem.Caption) Then
                            dataGridView.Columns(elem.FieldName).HeaderText = elem.Caption
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
        End Sub
#End Region

#End Region

    End Class

    ''' <summary>
    ''' A category identified by Id and Name; RemoveCategory matches on both, while AddCategoryUnic
    ''' compares only Id.
    ''' </summary>
    Public Class zaltezaChoosedCategory

#Region "Fields"
        Public Id As Integer
        Public Name As String
#End Region

        Public Sub New()

        End Sub
        Public Sub New(ByVal Id As Integer)
            Me.New(Id, String.Empty)
        End Sub
        Public Sub New(ByVal Id As Integer, ByVal Name As String)
            Me.Id = Id
            Me.Name = Name
        End Sub
    End Class

    Public Class zaltezaChoosedCategoryGroupingField

#Region "Fields"
        Public FieldName As String
        Public Caption As String
#End Region
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Caption is filled by translation at once, so building a field calls the localization
        ''' lookup; the parameterless constructor leaves both fields Nothing.
        ''' </summary>
        Public Sub New(ByVal FieldName As String)
            Me.New()
            Me.FieldName = FieldName
            Me.Caption = zaltezaChoosedCategories.Translate(FieldName)
        End Sub
    End Class
End Namespace

' Helpers for ADO.NET DataTables and the DataGridView controls that show them: building and
' checking RowFilter strings, moving rows between tables, translating code columns, taking
' distinct rows and reading integer cells. A filter comparison is built by putting a column name
' in brackets and a value through DataSetUtilities.SqlEncode. Several methods set a table's
' DefaultView.RowFilter, and a grid bound to that table shows the change at once. The two grid
' handlers take their grid from the caller or, when none is given, from the context menu that owns
' the clicked menu item, and work on the DataTable the grid is bound to.
Imports ZenneNia.Extentions
Imports Tallenex.Gui
Imports ZenneNia.Extentions.Utilities
Imports Tallenex.Mui
Imports ZenneNia.Extentions.Common

Class MyDataSet

#Region "Methods"

    ''' <summary>
    ''' Its member names, padded with spaces, are the separators that split a filter into
    ''' comparisons in RemoveMissingColumnsFromFilterCaseSensitive.
    ''' </summary>
    Friend Enum LogicalOperations
        [And]
        [Or]
    End Enum

    ''' <summary>
    ''' Returns the trimmed filter when every column it names exists in dataTable. Returns an empty
    ''' string as soon as one does not, or when the filter is null or empty. The split matches " And
    ''' " and " Or " exactly as spelled, so lowercase operators are not separators.
    ''' </summary>
    Public Shared Function RemoveMissingColumnsFromFilterCaseSensitive(ByVal rowFilter As String, ByVal dataTable As DataTable) As String
        Dim resultString As String = String.Empty
        If Not String.IsNullOrEmpty(rowFilter) Then
            Dim fieldNames() As String
            Dim filerParts() As String
            resultString = rowFilter

            filerParts = [Enum].GetNames(GetType(LogicalOperations))
            filerParts = (From s In filerParts Select " " & s & " ") _
                         .ToArray
            fieldNames = resultString.Split(filerParts, StringSplitOptions.RemoveEmptyEntries) _
                         .Select(Function(s) s.Trim) _
                         .ToArray

            Dim fieldName As String
            Dim filerPart As String
            Dim startIndex As Integer
            Dim length As Integer
            Dim filerPart2Check As String
            For Each filerPart In fieldNames
                ' Removing parentheses keeps a group's opening bracket out of an unbracketed name:
                ' "(A='1'" would otherwise give the name "(A".
                filerPart2Check = filerPart.Replace("(", String.Empty).Replace(")", String.Empty)
                fieldName = Nothing
                startIndex = -1
                length = 0
                If filerPart2Check.Contains("[") Then
                    startIndex = filerPart2Check.IndexOf("["c) + 1
                    length = filerPart2Check.IndexOf("]"c) - startIndex
                Else
                    startIndex = 0
                    ' The name is the text before the first '='. A '<', '>' or '!' just before it
                    ' belongs to the operator, so "Qty<>'5'" gives length 4, then 3, and the name
                    ' "Qty". Parts with no '=', such as "Qty > 5", give length -1 and are not
                    ' checked.
                    length = filerPart2Check.IndexOf("="c)
                    If length > 0 AndAlso "<>!".IndexOf(filerPart2Check(length - 1)) >= 0 Then length -= 1
                End If
                If length > 0 Then
                    fieldName = filerPart2Check.Substring(startIndex, length).Trim
                    ' One missing column discards the whole filter, not just that comparison.
                    If Not dataTable.Columns.Contains(fieldName) Then
                        resultString = String.Empty
                        Exit For
                    End If
                End If
            Next
        End If
        Return resultString.Trim
    End Function

    ''' <summary>
    ''' Builds one comparison for a DataView RowFilter. DBNull and Nothing become "[field] is null",
    ''' and any other value is turned to text with CStr and quoted.
    ''' </summary>
    Public Shared Function GetString4RowFilter(ByVal field As String, ByVal value As Object) As String
        If TypeOf value Is DBNull OrElse value Is Nothing Then
            Return "[" & field & "] is null"
        Else
            Return "[" & field & "]='" & DataSetUtilities.SqlEncode(CStr(value)) & "'"
        End If
    End Function


    ''' <summary>
    ''' Copies only the columns that both tables share by name. If Add fails, the source row is
    ''' kept; errors from Delete are ignored.
    ''' </summary>
    Public Overloads Shared Sub MoveDataRow(ByRef oDataRow As System.Data.DataRow,
                                            ByRef dtTo As DataTable)
        ' The new row follows dtTo's schema, so columns only dtTo has keep their default values.
        ' The source is not touched until the add succeeds.
        Dim oNewDataRow As DataRow = dtTo.NewRow
        Dim oDataColumn As DataColumn
        Dim columnName As String
        For Each oDataColumn In oDataRow.Table.Columns
            columnName = oDataColumn.ColumnName
            If dtTo.Columns.Contains(columnName) Then
                oNewDataRow.Item(columnName) = oDataRow.Item(columnName)
            End If
        Next
        Try
            dtTo.Rows.Add(oNewDataRow)
        Catch
            Return
        End Try
        Try
            ' Delete only marks a row Deleted until AcceptChanges, except that a row in the Added
            ' state is removed at once.
            oDataRow.Delete()
        Catch
        End Try
    End Sub

#Region "DistinctFilter"

    ''' <summary>
    ''' Opens the distinct-value filter dialog for the string columns among the grid's selected
    ''' cells, passed as column Name to header text. The view's RowFilter is saved first and put
    ''' back unless the dialog returns OK, so any filter change on the view is kept only when the
    ''' dialog is confirmed.
    ''' </summary>
    Overloads Shared Sub DistinctFilter(ByRef oMenuItem As System.Windows.Forms.ToolStripMenuItem,
                                        Optional ByVal dgData As System.Windows.Forms.DataGridView = Nothing)
        Dim sRowFilterSave As String
        ' Without a grid argument, the grid is the control the owning context menu was opened on;
        ' any other control ends the call.
        If dgData Is Nothing Then
            With CType(oMenuItem.Owner, Windows.Forms.ContextMenuStrip)
                If Not TypeOf .SourceControl Is DataGridView Then Return
                dgData = .SourceControl
            End With
        End If
        Dim dtData As DataTable = Nothing
        If TypeOf dgData.DataSource Is DataTable Then
            dtData = dgData.DataSource
            sRowFilterSave = dtData.DefaultView.RowFilter
            If dgData.SelectedCells.Count > 0 Then
                Dim sResData As New Dictionary(Of String, String)
                For sl As Integer = 0 To dgData.SelectedCells.Count - 1
                    If dgData.Columns(dgData.SelectedCells(sl).ColumnIndex).ValueType Is GetType(String) Then
                        ' Several selected cells in one column add that column once.
                        If Not sResData.ContainsKey(dgData.Columns(dgData.SelectedCells(sl).ColumnIndex).Name) Then
                            sResData.Add(dgData.Columns(dgData.SelectedCells(sl).ColumnIndex).Name,
                                 dgData.Columns(dgData.SelectedCells(sl).ColumnIndex).HeaderText)
                        End If
                    End If
                Next
                ' When no selected cell is in a string column, a message is shown and the filter
                ' is left alone.
                If sResData.Count = 0 Then
                    MsgBox(Localization.GetString("messageNoColumnsToFilterData"),
                           , ConfigAppDomain.GetComponentDisplayName)
                    Return
                End If

                Dim oFormFilterDistinct As MyFormFilterDistinct = New MyFormFilterDistinct(dtData, sResData)
                ' A failure to set the title is ignored, so the dialog still opens.
                Try
                    oFormFilterDistinct.Text = oMenuItem.Text
                Catch ex As Exception

                End Try
                oFormFilterDistinct.ShowDialog()
                If oFormFilterDistinct.DialogResult <> DialogResult.OK Then
                    dtData.DefaultView.RowFilter = sRowFilterSave
                End If
                oFormFilterDistinct.Dispose()
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Filters the grid's DataTable to rows matching the selected cell values, then reselects those
    ''' cells. Values in one column are joined with OR and columns with AND: cells City 'A', City
    ''' 'B' and Active True give "([City]='A' OR [City]='B') AND ([Active]='True')", each value
    ''' passed through SqlEncode. It runs only when cells, not whole rows, are selected. Cells whose
    ''' type is not String, Boolean or Double are ignored.
    ''' </summary>
    Shared Sub FilterBySelectedData(ByRef oMenuItem As ToolStripMenuItem,
                                    Optional ByVal dgData As System.Windows.Forms.DataGridView = Nothing)
        Dim oColl As ContextMenuStrip
        Dim sRowfilter As String = ""
        Dim oDistinct As DataTable

        If dgData Is Nothing Then
            oColl = oMenuItem.Owner
            If TypeOf oColl.SourceControl Is DataGridView Then
                dgData = oColl.SourceControl
            Else
                Exit Sub
            End If
        End If
        If dgData.SelectedRows.Count = 0 AndAlso
           dgData.SelectedCells.Count > 0 Then

            Dim oView As DataView
            Dim sFilterGroup As String
            Dim sFilterGroupNew As String
            Dim sFilterGroupPrevious As String
            Dim oDataRow As DataRow

            Dim selected As Boolean
            Dim oFirstCell As DataGridViewCell

            Dim oFilterTable As DataTable = DataSetUtilities.createFilterTable()
            For Each oCell As DataGridViewCell In dgData.SelectedCells
                If oCell.ValueType Is GetType(String) Then
                    Dim sName As String = oCell.DataGridView.Columns.Item(oCell.ColumnIndex).Name
                    Dim sValue As String = Convert.ToString(oCell.Value)
                    oFilterTable.Rows.Add(sName, sValue)
                ElseIf oCell.ValueType Is GetType(Boolean) Then
                    Dim sName As String = oCell.DataGridView.Columns.Item(oCell.ColumnIndex).Name
                    Dim sValue As String = oCell.Value.ToString
                    oFilterTable.Rows.Add(sName, sValue)
                ElseIf oCell.ValueType Is GetType(Double) Then
                    Dim sName As String = oCell.DataGridView.Columns.Item(oCell.ColumnIndex).Name
                    Dim sValue As String = oCell.Value.ToString
                    oFilterTable.Rows.Add(sName, sValue)
                End If
            Next
            ' With no usable cell, the current filter stays as it is.
            If oFilterTable.Rows.Count = 0 Then Exit Sub

            sFilterGroupNew = ""
            sFilterGroup = ""
            sFilterGroupPrevious = ""
            oView = oFilterTable.DefaultView
            ' Gives one row per distinct column name; each one produces one OR group.
            oDistinct = oView.ToTable(True, "Name")
            For Each oDataRow In oDistinct.Rows
                oView.RowFilter = "Name='" & oDataRow.Item("Name") & "'"
                sFilterGroup = ""
                For i As Integer = 0 To oView.Count - 1
                    sFilterGroup = sFilterGroup + ((" OR [" & oView(i)("Name") & "]='") + DataSetUtilities.SqlEncode(oView(i)("Value")) & "'")
                Next
                ' Substring(4) drops the leading " OR " and Substring(5) below drops the leading "
                ' AND ". Both prefixes exist because every group holds at least one value.
                sFilterGroup = "(" + sFilterGroup.Substring(4) + ")"
                sRowfilter = sRowfilter & " AND " & sFilterGroup
            Next
            sRowfilter = sRowfilter.Substring(5)
            Dim dtSource As DataTable = dgData.DataSource

            Try
                ' If the view rejects the filter, the filter is cleared and all rows show, instead
                ' of the error propagating.
                dtSource.DefaultView.RowFilter = sRowfilter
            Catch ex As Exception
                dtSource.DefaultView.RowFilter = ""
            End Try


            ' For each saved name/value pair, the grid rows, now showing the filtered view, are
            ' scanned, and the first cell in that column whose text equals the value is selected.
            ' The first cell found overall becomes the current cell.
            selected = False
            oFirstCell = Nothing
            For Each oDataRow In oDistinct.Rows
                oView.RowFilter = "Name='" & oDataRow.Item("Name") & "'"
                For i As Integer = 0 To oView.Count - 1
                    For Each oRow As DataGridViewRow In dgData.Rows
                        If Convert.ToString(oRow.Cells(oView(i)("Name").ToString).Value) = oView(i)("Value").ToString Then
                            oRow.Cells(oView(i)("Name").ToString).Selected = True
                            If oFirstCell Is Nothing Then
                                oFirstCell = oRow.Cells(oView(i)("Name").ToString)
                                dgData.CurrentCell = oFirstCell
                            End If
                            selected = True
                        End If
                        ' Leaves the row scan after the first match, so each pair selects at most
                        ' one cell.
                        If selected Then
                            selected = False
                            Exit For
                        End If
                    Next
                Next
            Next

        End If
    End Sub

    ''' <summary>
    ''' For each code in mlCodes, looks up the localized text for codePrefix plus the code; prefix
    ''' "st_" and code "A" give the key "st_A". The text is written into translatedColumnName of
    ''' every row whose codeColumnName equals the code. A code whose lookup returns Nothing leaves
    ''' its rows untouched. The work goes through the DefaultView, which is narrowed for each code.
    ''' </summary>
    Public Shared Sub TranslateColumnValues(ByRef dtData As DataTable,
                                            ByVal codePrefix As String,
                                            ByVal mlCodes() As String,
                                            ByVal codeColumnName As String,
                                            ByVal translatedColumnName As String)
        Dim sTranslation As String = ""
        Dim oDV As DataView
        Dim curRowFilter As String
        oDV = dtData.DefaultView
        curRowFilter = oDV.RowFilter

        Dim sKey As String
        Dim x As Integer
        Dim i As Integer

        For i = 0 To mlCodes.Length - 1
            oDV.RowFilter = "[" & codeColumnName & "]='" & DataSetUtilities.SqlEncode(mlCodes(i)) & "'"
            sKey = codePrefix & mlCodes(i)
            sTranslation = Localization.GetString(sKey)
            If sTranslation IsNot Nothing Then
                For x = 0 To oDV.Count - 1
                    oDV.Item(x)(translatedColumnName) = sTranslation
                Next
            End If
        Next
        ' The DefaultView is shared with any grid bound to the table, so the caller's filter must
        ' be put back.
        oDV.RowFilter = curRowFilter
    End Sub

    ''' <summary>
    ''' Returns a table with one row per distinct value of distinctColumnName among the rows the
    ''' DefaultView currently shows, so codes 1, 1, 2 give two rows. The additionalColumns are
    ''' filled from a matching row. Any error, such as an unknown column name or a null
    ''' additionalColumns, returns Nothing.
    ''' </summary>
    Public Shared Function GetDistinct(ByVal data As System.Data.DataTable,
                                       ByVal distinctColumnName As String,
                                       ByVal additionalColumns() As String) As DataTable
        Dim curRow As DataRow
        Dim result As DataTable
        Dim additionalColumn As DataColumn
        Dim addedColumnName As String
        Dim testView As DataView
        Dim fieldName As String
        Try
            result = data.DefaultView.ToTable(True, distinctColumnName)
            For Each addedColumnName In additionalColumns
                additionalColumn = data.Columns(addedColumnName)
                result.Columns.Add(additionalColumn.ColumnName, additionalColumn.DataType)
            Next
            For Each curRow In result.Rows
                ' This lookup view ignores the DefaultView's filter and sees all current rows, so
                ' the copied values can come from a row the DefaultView hides. A DBNull distinct
                ' value is matched with an is-null test.
                testView = New DataView(data, GetString4RowFilter(distinctColumnName, curRow(distinctColumnName)), "", DataViewRowState.CurrentRows)
                If testView.Count > 0 Then
                    For Each fieldName In additionalColumns
                        curRow(fieldName) = testView(0)(fieldName)
                    Next
                End If
            Next
            Return result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DBNull gives defaultValue. Anything else goes through CInt, so Nothing gives 0 whatever the
    ''' default, a Double 2.5 rounds to 2 by banker's rounding, and non-numeric text throws.
    ''' </summary>
    Public Shared Function GetIntegerValue(ByVal value As Object,
                                           Optional defaultValue As Integer = 0) As Integer
        If TypeOf value Is DBNull Then
            Return defaultValue
        Else
            Return CInt(value)
        End If
    End Function
#End Region
End Class

' Shows the distinct, sorted values of chosen columns of a DataTable side by side in a grid, and
' turns the user's cell selection into a RowFilter on that table. The data constructor stores the
' table, builds one grid column per field and packs each field's values into shared rows from the
' top. On the apply click, selected values in the same column are joined with OR, the groups for
' different columns are joined with AND, and the result is set on the stored table's DefaultView
' before the form closes with OK.
Imports System.Data

Imports System.Windows.Forms.DialogResult

Imports Tallenex.Mui

Imports ZenneNia.Extentions.Utilities.DataSetUtilities

Imports ZenneNia.Extentions.Common.Controls

Class MyFormFilterDistinct

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        btApplyFilter.Text = Localization.GetString("buttonOK")
    End Sub

    ''' <summary>
    ''' saFields maps each column name in dtMain to the header text shown for it.
    ''' </summary>
    Sub New(ByRef dtMain As DataTable, saFields As Dictionary(Of String, String))
        Me.New()

        Me.dtMain = dtMain

        ' Row index of the last value written for the current field. It is reset for each field so
        ' every column starts filling at row 0.
        Dim lSelectedIndex As Int32 = -1

        Dim dtTemp As New DataTable("Data")

        Dim sFilter As String = ""

        Dim dvMain As New DataView(dtMain, "", "", DataViewRowState.CurrentRows)

        For Each ofield In saFields

            lSelectedIndex = -1
            dtTemp.Columns.Add(ofield.Key)

            ' ToTable with distinct set to True gives one row per distinct value of this column.
            Dim dtTempView As DataTable = dvMain.ToTable(True, ofield.Key)
            dtTempView.Columns(0).ColumnName = "FieldValue"

            Dim dv As DataView
            dv = dtTempView.DefaultView
            dv.Sort = "FieldValue"

            For i As Int32 = 0 To dv.Count - 1

                sFilter = dv.Item(i)("FieldValue").ToString.Trim

                ' Values that are blank after trimming are skipped. A kept value is written
                ' untrimmed.
                If sFilter = "" Then
                    sFilter = ""
                Else
                    lSelectedIndex = lSelectedIndex + 1

                    ' The first field to reach a row creates it, and later fields fill rows that
                    ' already exist. Example: if A has 3 values and B has 5, the grid gets 5 rows
                    ' and A's cells in rows 4 and 5 stay empty.
                    If lSelectedIndex >= dtTemp.Rows.Count Then
                        Dim dtTempRow As DataRow
                        dtTempRow = dtTemp.NewRow
                        dtTempRow(ofield.Key) = dv.Item(i)("FieldValue").ToString
                        dtTemp.Rows.Add(dtTempRow)
                    Else
                        dtTemp.Rows(lSelectedIndex)(ofield.Key) = dv.Item(i)("FieldValue").ToString
                    End If
                End If
            Next
            dtTempView = Nothing
        Next

        dgData.DataSource = dtTemp

        For Each ofield In saFields
            ' A failure setting a header is ignored, and that column keeps its field name as
            ' header.
            Try
                dgData.Columns(ofield.Key).HeaderText = ofield.Value
            Catch ex As Exception

            End Try

        Next
    End Sub

    Dim dtMain As DataTable

    Private Sub btApplyFilter_Click(sender As Object, e As System.EventArgs) Handles btApplyFilter.Click

        If dgData.SelectedCells.Count = 0 Then Return

        Dim fresult As String = ""

        Dim dtFilterTotal = createFilterTable()

        For Each sCell As DataGridViewCell In dgData.SelectedCells
            Dim sField As String = sCell.DataGridView.Columns(sCell.ColumnIndex).Name
            Dim sValue As String = sCell.Value.ToString
            ' Empty cells only pad shorter columns and hold no value.
            If sValue <> "" Then dtFilterTotal.Rows.Add(sField, sValue)
        Next
        If dtFilterTotal.Rows.Count = 0 Then Return
        '--- Create Dataview 
        Dim dv As DataView = dtFilterTotal.DefaultView

        Dim fPartial As String = ""

        '--- Create filter total --------------------------
        Dim dtToGroup As DataTable = dtFilterTotal.DefaultView.ToTable(True, _
                "Name")

        ' One filter group is built for each distinct field among the selected cells.
        For Each row As DataRow In dtToGroup.Rows

            dv.RowFilter = "Name='" & _
                    SqlEncode(CStr(row.Item("Name"))) & "'"

            fPartial = ""
            For i = 0 To dv.Count - 1
                fPartial += " OR " & _
                     "[" + dv(i).Item("Name") + "]" & _
                     "='" + SqlEncode(CStr(dv(i).Item("Value"))) & "'"
            Next
            ' Substring(4) drops the leading " OR ". Example: selecting x and y under A and z
            ' under B gives "([A]='x' OR [A]='y') AND ([B]='z')".
            fPartial = "(" & fPartial.Substring(4) & ")"
            fresult += " AND " + fPartial
        Next

        ' At least one non-empty cell is selected, so there is a leading " AND " to drop.
        fresult = fresult.Substring(5)

        ' The filter applies to the view of the table passed to the constructor, so the caller
        ' sees it.
        dtMain.DefaultView.RowFilter = fresult

        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub MyFormFilterDistinct_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        MyGUI.SetFormLocationByMouse(Me)
    End Sub
End Class

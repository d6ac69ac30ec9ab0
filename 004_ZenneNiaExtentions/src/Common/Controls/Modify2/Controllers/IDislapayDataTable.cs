/*
 * Contract for building a reduced copy of a DataTable from grouping fields and visible columns,
 * then showing such a table in a grid.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    /// <summary>
    /// Interface to prepare and show a temporary data table.
    /// </summary>
    public interface IDislapayDataTable
    {
        DataTable GetTmpTable(DataTable dataTable, List<string> groupFields, List<string> visibleColumns);

        /// <summary>
        /// Takes the source table, grouping fields, parameter data, column widths and a change
        /// handler together with the temporary table.
        /// </summary>
        void ShowTmpTable(DataTable t, bool RefreshDataNeeded, DataGridView dataGridView, List<string> _groupFields,
            DataTable _dataTable, ParameterDataManager ParameterData, EventHandler DataSourceChanged,
            Dictionary<string, int> _columnsWidths);
    }
}

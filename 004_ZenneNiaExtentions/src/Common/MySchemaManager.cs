/*
 * Lists the extensible storage schemas currently in memory in a grid dialog and lets the user
 * erase the selected ones together with their entities. ManageSchemas builds the table and shows
 * the dialog modally. After the dialog is shown, a handler appends a "Delete Schemas" item to the
 * grid's context menu. That item's click reads the GUID column of each selected row and passes it
 * to SchemaUtils.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB.ExtensibleStorage;
using System;
using System.Data;

using Tallenex.Mui;
using TelveTor.Utilities;
using TelveTor.MepUtils;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Forms;
using TelveTor.DebugUtilities;
using TelveTor.ElementUtils.ExtensibleStorageUtils;

namespace ZenneNia.Extentions.Common
{
    public class MySchemaManager 
    {
        public void ManageSchemas()
        {
            var schemas = Schema.ListSchemas();

            DataTable schemasTable = new DataTable();
            schemasTable.Columns.Add("SchemaName");
            schemasTable.Columns.Add("Documentation");
            schemasTable.Columns.Add("VendorId");
            schemasTable.Columns.Add("WriteAccessLevel");
            // Typed as Guid, so the column holds the schema identifier as a value. The delete
            // handler turns it back into a string.
            schemasTable.Columns.Add("GUID", typeof(Guid));

            foreach (var item in schemas)
            {
                schemasTable.Rows.Add(item.SchemaName, item.Documentation, item.VendorId, item.WriteAccessLevel.ToString(), item.GUID);
            }

            var formShowData = new FormShowData(schemasTable.DefaultView, "Schema Manager", DataGridViewSelectionMode.FullRowSelect, null, null, null, -1, new System.Drawing.Size(550, 300), null);

            formShowData.InitGridContextMenuStrip(formShowData);
            // The delete item is appended only after the dialog has been shown, to the context
            // menu set up on the previous line.
            formShowData.ShowDataAfterShown += new EventHandler(CheckParametersValuesAll_ShowDataAfterShown);

            formShowData.ShowDialog();
        }

        private void CheckParametersValuesAll_ShowDataAfterShown(object sender, EventArgs e)
        {
            var form = sender as FormShowData;

            if (form != null)
            {
                var miDeleteSchemas = new ToolStripMenuItem
                {
                    Name = "miDeleteSchemas",
                    Text = "Delete Schemas",
                };

                miDeleteSchemas.Click += new EventHandler(miDeleteSchemas_Click);

                form.GridContextMenuStrip.Items.Add(miDeleteSchemas);
            }
        }

        private void miDeleteSchemas_Click(object sender, EventArgs e)
        {
            ToolStripMenuItem valueItem = sender as ToolStripMenuItem;
            if (valueItem != null)
            {
                ContextMenuStrip owner = valueItem.GetCurrentParent() as ContextMenuStrip;
                // The form is found through the control the menu was opened on, so owner must be a
                // ContextMenuStrip with a SourceControl.
                FormShowData form = owner.SourceControl.FindForm() as FormShowData;

                if (form != null)
                {
                    // Each selected row's schema is erased in turn. The table is not refreshed
                    // here, so erased schemas stay listed until the dialog is reopened.
                    foreach (DataGridViewRow dataGridViewRow in form.dataGrid.SelectedRows)
                    {
                        SchemaUtils.EraseSchemaAndAllEntities(dataGridViewRow.Cells["GUID"].Value.ToString());
                    }
                }
            }
        }
    }
}

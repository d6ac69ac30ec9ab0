using System.Data;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using Tallenex.Mui;

namespace ZenneNia.Extentions.Common.Controls.RoomData.Forms
{
    /// <summary>
    /// The walls around rooms: a row per boundary segment (room, wall, length, gross and net area,
    /// in the project's display units), with the rooms they belong to. A row's wall is selected in
    /// the model on a double click.
    /// </summary>
    public class FormShowRoomsData : Form
    {
        private readonly UIApplication _uiApp;
        public DataGridView dataGrid = new DataGridView { Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false, RowHeadersVisible = false, SelectionMode = DataGridViewSelectionMode.FullRowSelect };

        /// <summary>Whether the form runs modeless (a selection then needs no transaction of its caller).</summary>
        public bool initTransaction4Modless;

        public FormShowRoomsData(DataTable roomCurves, DataTable selection, UIApplication uiApp, string layoutName)
        {
            _uiApp = uiApp;
            Name = layoutName;
            Text = Localization.GetString(layoutName);
            Width = 700;
            Height = 400;
            dataGrid.DataSource = roomCurves;
            dataGrid.CellDoubleClick += dataGrid_CellDoubleClick;
            Controls.Add(dataGrid);
        }

        private void dataGrid_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex < 0)
                return;
            object id = dataGrid.Rows[e.RowIndex].Cells["WallId"].Value;
            if (id is int)
            {
                Autodesk.Revit.DB.Element wall = _uiApp.ActiveUIDocument.Document.GetElement(new Autodesk.Revit.DB.ElementId((int)id));
                if (wall != null)
                    TelveTor.ElementUtils.SelectionUtils.SelectElements(_uiApp.ActiveUIDocument, new System.Collections.Generic.List<Autodesk.Revit.DB.Element> { wall }, true);
            }
        }
    }
}

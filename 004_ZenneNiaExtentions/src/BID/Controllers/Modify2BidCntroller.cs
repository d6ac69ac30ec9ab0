/*
 * Adds two items to the element browser's grid context menu, shows each only when the selection
 * fits one category id, and runs their actions. InitController stores the browser, application and
 * document, hooks Grid_Opening to the grid menu, runs the base setup and then InitalizeMenu. The
 * define-connections action passes the selected element infos and the dialog's choices to SetLoad,
 * then regenerates the view and closes the host form so it reloads. The area-boundaries action
 * draws through AreaManager inside a SubTransaction, committing and closing the form only on
 * success.
 */
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using TelveTor.Global;
using ZenneNia.Extentions.BID;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Interfaces;
using ZenneNia.Extentions.Common.Controls.DefineConnections;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.BID.Controllers
{

	public class Modify2BidCntroller : Modify2CommonCommandsCntroller, IModifyElementsController2
	{
        Autodesk.Revit.UI.UIApplication _uiApp;
        Autodesk.Revit.DB.Document _document;
        /// <summary>
        /// Assigned in InitalizeMenu, which InitController calls after subscribing Grid_Opening, so
        /// both items exist before the menu can open.
        /// </summary>
        protected ToolStripMenuItem menuItemDefineConnections;
        protected ToolStripMenuItem menuItemDrawAreaBoundaries;

		void IModifyElementsController2.InitController(ref ElementBrowserModify2 elementBrowser)
		{
			_elementBrowser = elementBrowser;
            _uiApp = _elementBrowser.uiApp;
            _document = _elementBrowser.uiApp.ActiveUIDocument.Document;
			GridContextMenu = elementBrowser.bidBrowser.GridContextMenu;
			GridContextMenu.Opening += Grid_Opening;
			// Set before base.InitController so the value is already in place when the base setup
			// runs.
			createClassificationMenu = false;

			base.InitController(ref elementBrowser);
			// Must follow the GridContextMenu assignment, because the new items are positioned by
			// searching that menu's items.
			InitalizeMenu();
		}

        void Grid_Opening(object sender, System.EventArgs e)
        {
            int intCategoryIdPipes = -2001320;
            int intCategoryIdRooms = -2000051;
            bool blnVisibleForPipes = true;
            bool blnVisibleForRooms = true;

            menuItemDefineConnections.Visible = false;
            List<Autodesk.Revit.DB.Element> selectedElements = _elementBrowser.GetSelectedElements();
            // A flag stays true only if every selected element carries its category id; a null
            // element or null category clears both. With an empty selection both stay true and
            // both items show. A mix of one element with each id clears both flags, so neither
            // item shows.
            foreach (var element in selectedElements)
            {
                if ((element == null || element.Category == null))
                {
                    blnVisibleForPipes = false;
                    blnVisibleForRooms = false;
                    continue;
                }
                if (element.Category.Id.IntegerValue != intCategoryIdPipes)
                {
                    blnVisibleForPipes = false;
                }
                if (element.Category.Id.IntegerValue != intCategoryIdRooms)
                {
                    blnVisibleForRooms = false;
                }
            }
            menuItemDefineConnections.Visible = blnVisibleForPipes;
            menuItemDrawAreaBoundaries.Visible = blnVisibleForRooms;
        }

        void InitalizeMenu()
        {
            {
            menuItemDefineConnections = new ToolStripMenuItem();
            menuItemDefineConnections.Name = "menuItemDefineConnections";
            menuItemDefineConnections.Size = new Size(203, 22);
            menuItemDefineConnections.Text = Localization.GetString("DefineConnectionsForm");
            menuItemDefineConnections.Click += DefineConnections_Click;
            }

            {
            menuItemDrawAreaBoundaries = new ToolStripMenuItem();
            menuItemDrawAreaBoundaries.Name = "menuItemDrawAreaBoundaries";
            menuItemDrawAreaBoundaries.Size = new Size(203, 22);
            menuItemDrawAreaBoundaries.Text = Localization.GetString("menuItemDrawAreaBoundaries");
            menuItemDrawAreaBoundaries.Click += DrawAreaBoundaries_Click;
            }

            // If no item has this name, neither new item is added. Both inserts use index i, so
            // the order becomes define connections, area boundaries, then the found item.
            for (int i = 0; i < GridContextMenu.Items.Count; i++)
            {
                if (GridContextMenu.Items[i].Name == "menuItemSetFramingLocationMark")
                {
                    GridContextMenu.Items.Insert(i, menuItemDrawAreaBoundaries);
                    GridContextMenu.Items.Insert(i, menuItemDefineConnections);
                    break;
                }
            }
        }

        private void DrawAreaBoundaries_Click(object sender, System.EventArgs e)
        {
            AreaManager areaManager;
            // A Revit SubTransaction needs an open Transaction on the document, which the caller
            // must provide.
            SubTransaction subTrans = new SubTransaction(_document);
            subTrans.Start();
            try
            {
                areaManager = new AreaManager(_document);
                List<Autodesk.Revit.DB.Element> elements = _elementBrowser.GetSelectedElements();
                // Only Result.Succeeded commits; any other result rolls back all changes made
                // inside the sub-transaction.
                if (areaManager.DrawAreaBoundaryCurves(elements) == Result.Succeeded)
                {
                    subTrans.Commit();
                    // Exit
                    MODIFY2_TEST form = _elementBrowser.FindForm() as MODIFY2_TEST;
                    if (form != null)
                    {
                        form.DialogResult = DialogResult.OK;
                        form.Close();
                    }
                    return;
                }
                else
                {
                    subTrans.RollBack();
                    return;
                }
            }
            catch (System.Exception ex)
            {
                TelveTor.DebugUtilities.DebugUtils.WriteLine(" aaaaaa  ", ex, this);
                subTrans.RollBack();
            }
        }
        private void DefineConnections_Click(object sender, System.EventArgs e)
        {
            DefineConnectionsForm uiDefineConns = new DefineConnectionsForm(Localization.GetString("DefineConnectionsForm"));
            uiDefineConns.ShowDialog();
            // Cancelling the dialog leaves the model and the form untouched.
            if (uiDefineConns.DialogResult == DialogResult.OK)
            {
                SetLoad _setLoad = new SetLoad(_uiApp);
                HashSet<ElementInfoCS> infos = _elementBrowser.GetSelectedElementInfoCSs();
                    // The combo box's selected value, as a string, and the checkbox state decide
                    // how SetLoads assigns the loads.
                    _setLoad.SetLoads(infos, uiDefineConns.cbAccordingTo.SelectedValue.ToString(), uiDefineConns.checkBoxGoodCooperation.Checked);
                // reload fragment afteer modify connections
                MODIFY2_TEST form = _elementBrowser.FindForm() as MODIFY2_TEST;
                if (form != null)
                {
                    // Regeneration, the ReloadFragment exit code and closing happen only when the
                    // host form is a MODIFY2_TEST.
                    TelveTor.ElementUtils.DocumentRefreshUtils.RegenerateWithRefreshActiveView(_uiApp.ActiveUIDocument);
                    form.ExitCode = FormExitCodes.ReloadFragment;
                    form.Close();
                }
            }
        }
	}
}

/*
 * Adapts the modeless browser context menu for smart hangers. It inserts a
 * calculate-elevation-from-host-level command after the inherited calculate-elevations item, and
 * each time the menu opens it hides several inherited commands and tidies separators. A click runs
 * through TaskExecutor, and that task gathers the category, target parameter name and elements
 * from the grid. It then opens a modeless transaction, computes the elevations into that
 * parameter, registers the parameter with the browser and refreshes it. The commit sits in
 * finally, so every exit path reaches it, including swallowed exceptions.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.Modify2;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers.ModifyModlessFormControls;
using ZenneNia.Extentions.Common.Controls.Modify2MenuCommands;
using ZenneNia.Extentions.Common.Controls.SortMark;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.InsertElements.InsertElements
{
    public class SmartHangersMenuController : Modify2CommonCommandsCntrollerModless
    {
        private ToolStripMenuItem menuItemCalcElevationFromHostLevel;

        /// <summary>
        /// Places the new item next to menuItemCalculateElevations, which is itself among the items
        /// hidden when the menu opens.
        /// </summary>
        public void InitalizeMenu()
        {
            menuItemCalcElevationFromHostLevel = CalculateElevationFromHostLevelCommand.GetToolStripItem();
            menuItemCalcElevationFromHostLevel.Click += menuItemCalculateElevationFromHost_Click;

            AddMenuItemAfterItem( menuItemCalcElevationFromHostLevel, menuItemCalculateElevations );
        }

        public override void InitController(ref ElementBrowserModify2 elementBrowser)
        {
            base.InitController( ref elementBrowser );

            // Each opening re-applies the hiding, so items made visible in the meantime are hidden
            // again before the menu shows.
            GridContextMenu.Opening += Grid_Opening;

            InitalizeMenu();
        }

        private void Grid_Opening(object sender, EventArgs e)
        {
            HideUnnessesacryCommands();
            RemoveDoubleSeparators();

            // Forced visible last, after separator cleanup, whatever state the item had.
            menuItemCalcElevationFromHostLevel.Visible = true;
        }

        private void HideUnnessesacryCommands()
        {
            try
            {
                Hide( "menuItemCalculateCoordinates" );
                Hide( "menuItemCalculateElevations" );
                Hide( "menuItemWriteHandFlipOrientation" );
                Hide( "menuItemChangeType" );
                Hide( "menuItemReplaceElement" );
                Hide( "menuItemReplaceType" );
                Hide( "miCalculateValue" );
            }
            catch
            {
            }
        }

        /// <summary>
        /// The string indexer yields null for a name not in the menu, and the resulting exception
        /// is swallowed, so absent items are skipped.
        /// </summary>
        private void Hide(string name)
        {
            try
            {
                GridContextMenu.Items[name].Visible = false;
            }
            catch
            {
            }
        }

        private void menuItemCalculateElevationFromHost_Click(object sender, EventArgs e)
        {
            TaskExecutor.ExecuteTaskModalOrModless( () => menuItemCalculateElevationFromHost_ClickTask( sender, e ) );
        }

        private void menuItemCalculateElevationFromHost_ClickTask(object sender, EventArgs e)
        {
            var doc = _elementBrowser.uiApp.ActiveUIDocument.Document;
            Category category = null;

            var mark = string.Empty;
            var elements = new System.Collections.Generic.List<Element>();
            var dataGridView = _elementBrowser.bidBrowser.DataGridView;
            
            // The elevation is written as a Double length parameter; these values feed the grid
            // helper, the parameter lookup and the calculation.
            var storageType = StorageType.Double;
            var parameterType = ParameterType.Length;

            try
            {
                bool getAllElements;
                
                if ( CopyHostElementMarkCommand.CopyHostElementMarkGetDataFromDataGridREFACTORED( 
                     out getAllElements, 
                     ref category,
                     ref mark,
                     ref elements, 
                     ref dataGridView, 
                     doc,
                     storageType ) )
                {
                    StartTransactionForModeless( menuItemCalcElevationFromHostLevel.Name );

                    // When the helper reports that all elements apply, the target name comes from
                    // InstaceTextParametersGetter for the category and the length type; a blank
                    // name ends the task.
                    if ( getAllElements )
                        mark = InstaceTextParametersGetter.GetParameter( doc, category, "", parameterType );

                    if ( string.IsNullOrWhiteSpace( mark ) )
                        return;

                    // The helper's element list is replaced by the browser's current selection.
                    elements = _elementBrowser.GetSelectedElements();

                    // A single selected element widens to every browser element of its category:
                    // one selected element of category C yields all elements of C.
                    if( elements.Count == 1 && category != null )
                        elements = _elementBrowser.GetAllElementsAsElementsForCategory( category.Id.IntegerValue );

                    CalculateElevationFromHostLevelCommand.CalculateElevation( 
                        elements, 
                        mark, 
                        storageType );

                    // The parameter is added to the browser's parameter lists and to its selected
                    // parameters before a light refresh of that parameter.
                    _elementBrowser.AddToAllParametersIfNeeded( mark, elements );

                    _elementBrowser.AddToSelectedParameters( mark );
                    _elementBrowser.RefreshDataLIGHT( mark, null, true );
                }
            }
            catch
            {
            }
            finally
            {
                CommitModelessTransaction( false );
            }
        }
    }
}

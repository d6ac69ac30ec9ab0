/*
 * Adds a "Show Selected Elements" entry and a separator to the top of the element browser grid's
 * context menu for the modeless controller. Clicking the entry captures the selected elements,
 * filters the grid to the current selection and reports the new row count. If that filter leaves
 * no rows, the browser data is fully reloaded and the filter is applied again with the captured
 * elements, after which the count is reported once more.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Tallenex.Mui;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    public class Modify2CommonCommandsCntrollerModless : Modify2CommonCommandsCntroller
    {
        public override void InitController( ref ElementBrowserModify2 elementBrowser )
        {
            base.InitController( ref elementBrowser );

            var menuItemSeparatorModless = new ToolStripSeparator
                                           {
                                                   Name = "menuItemSeparatorModless"
                                           };

            GridContextMenu.Items.Insert( 0, menuItemSeparatorModless );

            var menuItemFilterSelectedElemnts = new ToolStripMenuItem
                                                {
                                                        Name = "menuItemFilterSelectedElemnts",
                                                        Size = new Size( 203, 22 ),
                                                        Text = Localization.GetString( "menuItemShowSelectedElements", "Show Selected Elements" )
                                                };

            menuItemFilterSelectedElemnts.Click += menuItemFilterSelectedEleemnts_Click;

            // Inserting at index 0 after the separator pushes the separator to index 1, so the
            // menu reads: this item, the separator, then the base items.
            GridContextMenu.Items.Insert( 0, menuItemFilterSelectedElemnts );
        }

        private void menuItemFilterSelectedEleemnts_Click( object sender, EventArgs e )
        {
            var selectedElements = GetSelectedElementsOfBrowserCategories();
            FilterSelectedElements();

            _elementBrowser.SetRowsCountCallBack( _elementBrowser.bidBrowser.dataGridView.RowCount, null );

            if( _elementBrowser.bidBrowser.dataGridView.RowCount == 0 )
            {
                _elementBrowser.RefreshDataHEAVY();

                // With nothing captured, the reloaded grid is left unfiltered.
                if( selectedElements.Size == 0 )
                    return;

                FilterSelectedElements( selectedElements );

                _elementBrowser.SetRowsCountCallBack( _elementBrowser.bidBrowser.dataGridView.RowCount, null );
            }
        }
    }
}

/*
 * Drives the element-insertion form's grids: a grid of selected components, a rules grid and a
 * parameters grid. It also loads the rule and category XML files from a library folder. When the
 * current component changes, SelectedComponents_SelectionChanged binds the rules table held by
 * that row's "Rule" combo box cell into the rules grid through SetRules. SetRulesSelection then
 * keeps RulesSelection, a map from component ID to rule Guid, in step with the rules grid, either
 * restoring a stored choice or defaulting to the first rule. SetControls1 must run before any
 * selection handling because it creates that map.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Windows.Forms;
using Tallenex.Mui;
using TelveTor.DebugUtilities;
using TelveTor.Utilities;
using TelveTor.Utilities.SerializationUtils;
using Serializer = TelveTor.Utilities.SerializationUtils.Serializer;
using ZenneNia.Extentions.Common.Serializations;
using ZenneNia.Extentions.Common.StorageClasses;
using ZenneNia.Extentions.Utilities;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.InsertElements.InsertElements
{
    public class InsertElementsControler
    {
        /// <summary>
        /// Keyed by the component grid's "ID" cell value; each value is the "Id" Guid of the rule
        /// chosen for that component.
        /// </summary>
        public Dictionary<int, Guid> RulesSelection;
        public bool CloseForm;
        public FamilySymbolsData SelectedFamilySymbolsData;
        protected bool _showDataError = true;
        /// <summary>
        /// ID of the component whose rules are currently bound, or -1 when none; repeated selection
        /// events for the same component are compared against it and do not rebind the rules grid.
        /// </summary>
        protected int currentRow = -1;

        protected static string CategoryList_FileName = "CategoryList.xml";
        protected static string RulesList_FileName    = "RulesList.xml";

        /// <summary>
        /// Added to both the V and H category lists in GetConnect2CategoryData.
        /// </summary>
        private const BuiltInCategory SharedHostCategory = (BuiltInCategory)( -2000530 );

        protected TreeView           tvComponents;
        protected DataGridView       _dataGridViewSelectedComponents;
        protected Label              lbInsertedElements;
        protected Button             btRemovePlus;
        protected DataGridView       dgElements;
        protected DataTable          dtElements;
        protected Label              labelElementsInserted;
        protected DataGridView       _dataGridViewRules;
        protected DataGridView       _dataGridViewParameters;
        protected string             Rules_HeaderText;
        private        bool               _setsNull;

        /// <summary>
        /// Reads RulesList.xml from the given folder. A missing file, bad XML or any other
        /// exception is logged and yields null, as does a result of another type through the as
        /// cast.
        /// </summary>
        public static RulesList GetRulesList( string libraryLocation )
        {
            try
            {
                var filePath = Path.Combine( libraryLocation, RulesList_FileName );
                var item     = Serializer.DeserializeXml( typeof( RulesList ), filePath ) as RulesList;

                return item;
            }

            catch( Exception ex )
            {
                DebugUtils.WriteLine( "  GetCategoryList()  ", ex );
            }

            return null;
        }

        /// <summary>
        /// Same pattern as GetRulesList, for CategoryList.xml: null on any failure.
        /// </summary>
        public static CategoryList GetCategoryList( string libraryLocation )
        {
            try
            {
                var filePath = Path.Combine( libraryLocation, CategoryList_FileName );
                var item     = Serializer.DeserializeXml( typeof( CategoryList ), filePath ) as CategoryList;

                return item;
            }

            catch( Exception ex )
            {
                DebugUtils.WriteLine( "  GetCategoryList()  ", ex );
            }

            return null;
        }

        /// <summary>
        /// Until this runs RulesSelection is null, so SetRulesSelection throws on ContainsKey and
        /// only logs the error.
        /// </summary>
        protected void SetControls1()
        {
            _dataGridViewSelectedComponents.CellValueChanged += _dataGridViewSelectedComponents_CellValueChanged;

            RulesSelection = new Dictionary<int, Guid>();
        }

        /// <summary>
        /// Rebinds the rules grid to a table with Id (Guid), RulesConfigurationItem and Name
        /// columns, or clears both grids when given null; only the name column stays visible,
        /// headed by Rules_HeaderText.
        /// </summary>
        protected void SetRules( DataTable dataTable )
        {
            try
            {
                // Clearing and rebinding DataSource raise SelectionChanged on the rules grid; the flag makes
                // SetRulesSelection ignore those events so a stored choice is not overwritten.
                _setsNull = true;
                _dataGridViewRules.DataSource = null;
                _dataGridViewParameters.DataSource = null;

                if( dataTable != null )
                {
                    _dataGridViewRules.DataSource = dataTable;
                    _dataGridViewRules.Columns[ "Id" ].Visible = false;
                    _dataGridViewRules.Columns[ "RulesConfigurationItem" ].Visible = false;
                    _dataGridViewRules.Columns[ "Name" ].HeaderText = Rules_HeaderText;

                    // Cleared before the call so SetRulesSelection actually restores or defaults
                    // the choice for the new table.
                    _setsNull = false;
                    SetRulesSelection();
                }
            }
            catch( Exception ex )
            {
                DebugUtils.WriteLine( " SetRules(DataTable dataTable)  ", ex );
            }
            finally
            {
                // Reset on every path, including a null table or a missing column name throwing,
                // so later rules-grid events are not ignored.
                _setsNull = false;
            }
        }

        /// <summary>
        /// With setValue false it restores: it finds the rules row whose Id equals the Guid stored
        /// for the current component and makes that row current. For example, with RulesSelection
        /// {5: G}, component 5 current and rules rows [A, G], the current cell moves to row 1. With
        /// setValue true it records the current rules row's Guid for the component instead. It does
        /// nothing while _setsNull is set or no component cell is current.
        /// </summary>
        private void SetRulesSelection( bool setValue = false )
        {
            try
            {
                if( _setsNull )
                    return;

                var selectedComponentsCell = _dataGridViewSelectedComponents.CurrentCell;

                if( selectedComponentsCell == null )
                    return;

                var row = selectedComponentsCell.OwningRow;
                var rowId = (int)row.Cells[ "ID" ].Value;

                if( RulesSelection.ContainsKey( rowId ) )
                {
                    if( setValue )
                    {
                        // Only components already in RulesSelection record the clicked rule here;
                        // others fall through to the first-row default below.
                        RulesSelection[ rowId ] = (Guid)_dataGridViewRules.CurrentCell.OwningRow.Cells[ "Id" ].Value;
                        return;
                    }

                    var guid = RulesSelection[ rowId ];

                    for( var i = 0; i < _dataGridViewRules.Rows.Count; i++ )
                    {
                        var r      = _dataGridViewRules.Rows[ i ];
                        var g      = (Guid)r.Cells[ "Id" ].Value;

                        if( g == guid )
                        {
                            _dataGridViewRules.CurrentCell = _dataGridViewRules.Rows[ i ].Cells[ "Name" ];
                            return;
                        }
                    }
                }

                // Used when the component has no stored rule or its stored Guid is no longer in
                // the table; an empty rules table throws here and is only logged.
                // Mono's grid raises SelectionChanged again when its current cell is set to itself.
                if( _dataGridViewRules.CurrentCell != _dataGridViewRules.Rows[ 0 ].Cells[ "Name" ] )
                    _dataGridViewRules.CurrentCell = _dataGridViewRules.Rows[ 0 ].Cells[ "Name" ];
                // The first row's Guid becomes the component's stored rule, so a later restore
                // finds it.
                var newGuid = (Guid)_dataGridViewRules.CurrentCell.OwningRow.Cells[ "Id" ].Value;

                RulesSelection[ rowId ] = newGuid;
            }
            catch( Exception ex )
            {
                DebugUtils.WriteLine( " SetRulesSelection()  ", ex );
            }
        }

        protected void _dataGridViewSelectedComponents_CellValueChanged( object sender, DataGridViewCellEventArgs e )
        {
        }

        /// <summary>
        /// Rebinding happens only when the current component's ID differs from currentRow and its
        /// "Rule" cell is a combo box bound to a DataTable with a Guid-typed Id column. That column
        /// type matches the Guid casts in SetRulesSelection. With no current cell, currentRow
        /// resets to -1 and both grids clear.
        /// </summary>
        public void SelectedComponents_SelectionChanged()
        {
            try
            {
                var cell = _dataGridViewSelectedComponents.CurrentCell;

                if ( cell != null )
                {
                    var rowIndex = cell.RowIndex ;
                    var currentSelectedRow = _dataGridViewSelectedComponents.Rows[ rowIndex ];
                    int idFromCombobox = GetDataGridViewSelectedComponentsRowID();

                    if ( currentRow != idFromCombobox && rowIndex >= 0 )
                    {
                        var combobox = currentSelectedRow.Cells[ "Rule" ] as DataGridViewComboBoxCell;

                        if ( combobox != null )
                        {
                            var t = combobox.DataSource as DataTable;

                            if ( t != null && t.Columns[ "Id" ].DataType == typeof( Guid ) )
                            {
                                // Set before SetRules so the next event for the same component is
                                // skipped even if binding fails and is only logged.
                                currentRow = idFromCombobox;
                                SetRules( t );
                            }
                        }
                    }
                }
                else
                {
                    currentRow = -1;
                    SetRules( null );
                }

                SetButtonsEnabled();
            }
            catch ( Exception ex )
            {
                DebugUtils.WriteLine( " SelectedComponents_SelectionChanged()  ", ex );
            }
        }

        /// <summary>
        /// Returns the current component row's "ID" value, or -1 when there is no current cell or
        /// the cell value is not an int (that failure is logged).
        /// </summary>
        private int GetDataGridViewSelectedComponentsRowID()
        {
            try
            {
                DataGridViewCell cell = _dataGridViewSelectedComponents.CurrentCell;

                if( cell != null )
                    return (int)cell.OwningRow.Cells[ "ID" ].Value;
            }
            catch( Exception ex )
            {
                DebugUtils.WriteLine( " aaaa  ", ex );
            }

            return -1;
        }

        /// <summary>
        /// Enables the remove button only when at least one component cell is selected, and resets
        /// _showDataError to true on each call.
        /// </summary>
        public void SetButtonsEnabled()
        {
            try
            {
                _showDataError = true;

                if( _dataGridViewSelectedComponents.SelectedCells.Count > 0 )
                {
                    btRemovePlus.Enabled = true;
                }
                else
                {
                    btRemovePlus.Enabled = false;
                }
            }
            catch( Exception ex )
            {
                DebugUtils.WriteLine( " SetButtonsEnabled()  ", ex );
            }
        }

        /// <summary>
        /// Records the newly chosen rule for the current component.
        /// </summary>
        protected void _dataGridViewRules_SelectionChanged( object sender, EventArgs e )
        {
            SetRulesSelection( true );
        }

        /// <summary>
        /// Builds the connection-category choices for a rule parameter: keys are category enum
        /// values as strings and labels come from the document. The first row is always "-1" for
        /// everything. V mode adds roofs, floors, structural foundation, structural framing and
        /// SharedHostCategory. H mode adds walls, structural columns, structural framing and
        /// SharedHostCategory. Any other mode gets only the "-1" row.
        /// </summary>
        public static DataTable GetConnect2CategoryData( Document doc, string mode )
        {

            var table = Common.Serializations.RuleParameters.RuleParameterSet.GetKeyValuesDataTable( );

            table.Rows.Add( "-1", Localization.GetString( "labelEverything" ) );

            if( mode == MEP.Common.HangersManager.ConnectionType_V_RuleParameterName )
            {
                table.Rows.Add( ( (int)BuiltInCategory.OST_Roofs ).ToString( ), Utilities.Utilities.GetLabelFor( doc, BuiltInCategory.OST_Roofs ) );
                table.Rows.Add( ( (int)BuiltInCategory.OST_Floors ).ToString( ), Utilities.Utilities.GetLabelFor( doc, BuiltInCategory.OST_Floors ) );
                table.Rows.Add( ( (int)BuiltInCategory.OST_StructuralFoundation ).ToString( ), Utilities.Utilities.GetLabelFor( doc, BuiltInCategory.OST_StructuralFoundation ) );
                table.Rows.Add( ( (int)BuiltInCategory.OST_StructuralFraming ).ToString( ), Utilities.Utilities.GetLabelFor( doc, BuiltInCategory.OST_StructuralFraming ) );
                table.Rows.Add( ( (int)SharedHostCategory ).ToString( ), Utilities.Utilities.GetLabelFor( doc, SharedHostCategory ) );
            }
            else if( mode == MEP.Common.HangersManager.ConnectionType_H_RuleParameterName )
            {
                table.Rows.Add( ( (int)BuiltInCategory.OST_Walls ).ToString( ), Utilities.Utilities.GetLabelFor( doc, BuiltInCategory.OST_Walls ) );
                table.Rows.Add( ( (int)BuiltInCategory.OST_StructuralColumns ).ToString( ), Utilities.Utilities.GetLabelFor( doc, BuiltInCategory.OST_StructuralColumns ) );
                table.Rows.Add( ( (int)BuiltInCategory.OST_StructuralFraming ).ToString( ), Utilities.Utilities.GetLabelFor( doc, BuiltInCategory.OST_StructuralFraming ) );
                table.Rows.Add( ( (int)SharedHostCategory ).ToString( ), Utilities.Utilities.GetLabelFor( doc, SharedHostCategory ) );
            }

            return table;
        }
    }
}

/*
 * Lists family types in a grid with a preview picture and an insert rule for each row, and inserts
 * elements for the selected types against elements picked in a second browser. InitControls must
 * run first: it creates the management control and subscribes the grid handlers, and InitData
 * calls Init on that control. InitData then creates the FamilySymbolController, stores it in both
 * controler and controler4FamilySymbol, and calls the Init overload that builds the data table and
 * the grid. SetData links the related-elements browser, which GenericButton_Click needs, and sets
 * the related category that SetRowData passes on when it looks up rules.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using ZenneNia.ExcelReader;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.InsertElements.ByCategory.Rules;
using ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ZenneNia.Extentions.Utilities;
using Tallenex.Mui;
using ElementFilter = ZenneNia.Extentions.Common.Controls.DataSerializations.ElementFilter;


namespace ZenneNia.Extentions.InsertElements.ByCategory
{
	public class ElementBrowser4Symbols : ElementBrowserModify2
	{
		/// <summary>
		/// The same instance as the base controler, assigned in InitData. SetData and SetRowData
		/// dereference it, so they need InitData to have run.
		/// </summary>
		public FamilySymbolController controler4FamilySymbol;
		/// <summary>
		/// Created in InitControls and placed in cell (0, 0) of the browser layout. Its picture box
		/// receives the type preview on selection change.
		/// </summary>
		private FamilySymbolManagementControl familySymbolManagementControl1;

		/// <summary>
		/// Assigned only in SetData. GenericButton_Click reads the selection from it, so it needs
		/// SetData first.
		/// </summary>
		private ElementBrowserModify2 _elementBrowser4RelatedElements;


		/// <summary>
		/// Keeps only rows whose hidden element column holds an ElementInfoCS contained in
		/// selectedElementsFromCurrentGridView. An exception thrown by FilterRows or the cast is
		/// caught, and the method ends without further action.
		/// </summary>
		override protected void bidBrowser_AfterConfigure(object sender, EventArgs e)
		{
			if (selectedElementsFromCurrentGridView != null &&
				selectedElementsFromCurrentGridView.Count > 0)
			{
				try
				{
					bidBrowser.FilterRows((a) =>
													selectedElementsFromCurrentGridView.Contains(
														(ElementInfoCS)((DataRow)a)[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid]));
				}
				catch
				{
				}
			}
		}

		public void InitControls()
		{
			//
			// familySymbolManagementControl1
			//
			this.familySymbolManagementControl1 = new ZenneNia.Extentions.InsertElements.ByCategory.FamilySymbolManagementControl();
			this.familySymbolManagementControl1.Location = new System.Drawing.Point(0, 0);
			this.familySymbolManagementControl1.Name = "familySymbolManagementControl1";
			this.familySymbolManagementControl1.Size = new System.Drawing.Size(104, 187);
			this.familySymbolManagementControl1.TabIndex = 0;

			// Puts the control in column 0, row 0 of the browser's table layout.
			this.bidBrowser.tableLayoutPanel1.Controls.Add(this.familySymbolManagementControl1, 0, 0);

			// Each call adds these handlers again, so calling InitControls twice makes each event
			// run its handler twice.
			this.bidBrowser.dataGridView.SelectionChanged += dataGridView_SelectionChanged;
			this.bidBrowser.dataGridView.DoubleClick += dataGridView_DoubleClick;
		}

		/// <summary>
		/// Needs at least one element selected in the related browser, or it shows
		/// messageNoRelatedElements. Each selected type then gets its own RulesMain, built from
		/// that type and the full related selection. When no type is selected, messageNoRules is
		/// shown instead.
		/// </summary>
		public override void GenericButton_Click(object sender, EventArgs e)
		{
			try
			{
				var selectedRelatedElement = _elementBrowser4RelatedElements.GetSelectedElementInfoCSList(true);

				if (selectedRelatedElement == null || selectedRelatedElement.Count <= 0)
				{
					MessageBoxUtilities.ShowMessage("messageNoRelatedElements", MessageBoxIcon.Exclamation);
					return;
				}

				var selectedSymbols = GetSelectedElementInfoCSList();

				if (selectedSymbols != null && selectedSymbols.Count > 0)
				{
					foreach (var item in selectedSymbols)
					{
						RulesMain rm = new RulesMain(item, selectedRelatedElement);
						var res = rm.InsertElements();

						// The first false result stops the loop. With three types selected and the
						// second failing, the third is never processed.
						if (!res)
							return;
					}

					// Success returns without a message.
					return;
				}

				MessageBoxUtilities.ShowMessage("messageNoRules", MessageBoxIcon.Exclamation);
			}
			catch (Exception exception)
			{

				DebugUtils.WriteLine(" aaaa  ", exception);
			}
		}

		private void dataGridView_DoubleClick(object sender, EventArgs e)
		{
			try
			{
				DataGridView dataGridView = sender as DataGridView;
				if (dataGridView != null)
				{
					DataGridViewCell dataGridViewCell = dataGridView.CurrentCell;
					if (dataGridViewCell.OwningColumn.Name ==
						FamilySymbolController.InsertRule_ParameterName)
					{
					}
				}
			}
			catch (Exception exception)
			{

				DebugUtils.WriteLine(" aaaa  ", exception);
			}
		}

		/// <summary>
		/// Reads the ElementInfoCS from the current row's hidden element column and shows an 88x88
		/// preview when its element is an ElementType. If the current cell is null or holds no
		/// ElementInfoCS, the exception is caught and the picture keeps its earlier image.
		/// </summary>
		private void dataGridView_SelectionChanged(object sender, EventArgs e)
		{
			try
			{
				DataGridView dataGridView = sender as DataGridView;
				if (dataGridView != null)
				{
					DataGridViewRow row = dataGridView.CurrentCell.OwningRow;
					ElementInfoCS elementInfoCS = row.Cells[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid].Value as ElementInfoCS;


					var elementType = elementInfoCS.Element as ElementType;
					if (elementType != null)
					{
						Bitmap bitmap = elementType.GetPreviewImage(new Size(88, 88));

						familySymbolManagementControl1.pictureBoxPicture.Image = bitmap;
					}
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// Resets the parameter dictionaries, loads the saved column selection or creates and saves
		/// defaults, and builds the table. It returns false when BuildTable yields null; otherwise
		/// it initializes the grid, selects the root tree node and sets up the element manager.
		/// </summary>
		public override bool Init(UIApplication uiApp, List<Document> allDocuments, List<ElementInfoCS> elements, HashSet<ElementInfoCS> selectedElements,
									HashSet<int> categoryIds, bool temp, ref string selectedCategory, bool useModlessBem = false)
		{
			_selectedCategories = new List<Category>();
			_allElements = elements;
			_allDocuments = allDocuments;
			this.uiApp = uiApp;
			this.selectedElements = selectedElements;

			allParameters = new Dictionary<string, ParameterInfo>();
			hiddenColumns = new HashSet<string>();
			// Copies allParameters, which is still empty at this point, so commonParameters also
			// starts empty.
			commonParameters = new Dictionary<string, ParameterInfo>(allParameters);
			groupingParameters = new Dictionary<string, ParameterInfo>();

			var obj4bt = new ElementsToDataTable4Symbols(false);

			if (Tallenex.Gui.Forms.Progress.IsShown)
				Tallenex.Gui.Forms.Progress.Hide();

			if (categoryIds != null && categoryIds.Count == 1)
			{
				var catId = categoryIds.FirstOrDefault();
				var selectedCategories = new List<Category>();
				selectedCategories.Add(
					uiApp.ActiveUIDocument.Document.Settings.Categories[(BuiltInCategory)categoryIds.FirstOrDefault()]);
			}

			bidBrowser._controler = controler;
			bidBrowser.GetSelectedGroups();

			// A null result means no saved selection exists, so the defaults are built below.
			SelectedParametersInfoList = LoadSelectedParameters();



			if (SelectedParametersInfoList != null)
				selectedParameters = new List<string>(SelectedParametersInfoList.Select(x => x.Name));
			else
			{
				SelectedParametersInfoList = DefaultColumnsInitialization(SelectedParametersInfoList);
				// Saving the defaults lets the next Init load them through LoadSelectedParameters.
				SaveSelectedParameters(SelectedParametersInfoList);

				selectedParameters = new List<string>(SelectedParametersInfoList.Select(x => x.Name));
			}

			AddSpecialColumns();

			// The dictionaries are passed by ref so BuildTable can fill them for the grid.
			_dataTable = obj4bt.BuildTable(elements, hiddenColumns, ref allParameters, ref commonParameters, allDocuments,
										   false, true, ref groupingParameters);

			if (_dataTable == null)
			{
				return false;
			}

			bidBrowser.Init(uiApp, _dataTable, selectedParameters, (BidBrowserControler)controler,
							elements, allDocuments);

			bidBrowser.AfterConfigure += bidBrowser.FillMoreElementInfoIfNeeded;

			// Selects the first tree node to fill the grid. Nodes[0] throws
			// ArgumentOutOfRangeException when the tree has no nodes.
			TreeViewEventArgs e = new TreeViewEventArgs(bidBrowser.treeView.Nodes[0]);
			bidBrowser.treeView_AfterSelect(null, e);

			// With useModlessBem true and no existing _bem, _bem stays null and no selection
			// function is generated here.
			if (_bem == null)
			{
				if (!useModlessBem)
				{
					_bem = new BidBrowserElementManagerModify2(bidBrowser,
																						GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid, uiApp,
																						pnDynamicSection);
				}

				if (_bem != null)
					_bem.GenerateElementSelectionFunction();
			}

			return true;
		}

		/// <summary>
		/// Needs InitControls first. It passes an empty element list and null category ids, so the
		/// grid starts with no rows.
		/// </summary>
		public void InitData(UIApplication uiApp)
		{

			this.uiApp = uiApp;

			familySymbolManagementControl1.Init(uiApp, this);

			FamilySymbolController cFSC = new FamilySymbolController();
			controler = cFSC;
			controler4FamilySymbol = cFSC;


			string selectedCategory = "";
			string selectedCategoryName = null;




			// With the shown override, this ignores its arguments and returns
			// ie_SelectedParameters.xml.
			string selectedPath = cFSC.GetCategorySelectedParameterXmlFile(null, null, ref selectedCategory, ref selectedCategoryName);
			cFSC.GetAgregattedGroups(selectedPath, false, cFSC, "grouping_");

			// The grouping file name is the prefix plus the path, e.g.
			// grouping_ie_SelectedParameters.xml.
			cFSC.Init("grouping_" + selectedPath, selectedPath);


			ElementFilter tempElementFilter;
			ElementFilterSelected tempElementFilterSelected;

			cFSC.GetFilter(out tempElementFilter, out tempElementFilterSelected);


			var categoriesFileName = selectedPath;
			Init(categoriesFileName);

			// Detaches the base tree-selection handler before Init builds the grid.
			bidBrowser.TreeAfterSelect -= bidBrowser_TreeAfterSelect;

			Init(uiApp, new List<Document> { uiApp.ActiveUIDocument.Document }, new List<ElementInfoCS>(), selectedElements, null, true, ref selectedCategory, false);
		}

		/// <summary>
		/// RelatedCategory is set only when the related elements span exactly one category;
		/// otherwise it keeps its earlier value, null at first. The rest hides the tree, grouping,
		/// context menu and extra buttons, widens the insert-rule column and relabels the insert
		/// button.
		/// </summary>
		public void SetData(ElementBrowserModify2 elementBrowser4RelatedElements)
		{
			try
			{
				var aaccc = elementBrowser4RelatedElements.GetAllElementsCategories();

				this._elementBrowser4RelatedElements = elementBrowser4RelatedElements;

				if (aaccc != null && aaccc.Count == 1)
				{
					controler4FamilySymbol.RelatedCategory = aaccc.FirstOrDefault().Value;
				}

				pnDynamicSection123.Visible = false;
				bidBrowser.treeView.Visible = false;
				bidBrowser.tableLayoutPanelGrouping.Visible = false;
				bidBrowser.dataGridView.ContextMenuStrip = null;
				bidBrowser.buttonExport2Excel.Visible = false;
				bidBrowser.buttonDrawTable.Visible = false;
				bidBrowser.btGeneric1.Visible = false;
				// The column indexer throws when the insert-rule column is missing. The catch then
				// logs it, and the button text below is never set.
				bidBrowser.dataGridView.Columns[FamilySymbolController.InsertRule_ParameterName].Width = 350;

				this.bidBrowser.btGeneric.Text = Localization.GetString("buttonInsert2Model");
			}
			catch (Exception exception)
			{
				DebugUtils.WriteLine(" aaaaaa  ", exception, this);
			}


		}

		/// <summary>
		/// Copies a source row into a new row of _dataTable by column name. For a FamilySymbol it
		/// first stores the hosting behavior as a property and in the host-type column, asks the
		/// controller for matching rules, and makes the first rule the selected one. It returns
		/// null when a symbol has no rules or an exception occurs. Non-symbol rows are copied
		/// unchanged.
		/// </summary>
		public DataRow SetRowData(DataRow row)
		{
			try
			{
				var newRow = _dataTable.NewRow();

				var ei = row[GlobalConstantsBid.BidBrowserField_ZALTEZAElementHid] as ElementInfoCS;
				if (ei != null)
				{
					var element = ei.Element as FamilySymbol;

					if (element != null)
					{

						FamilyHostingBehavior familyHostingBehavior = HostUtils.GetFamilyHostingBehavior(element);

						ei.AddOrRefreshAdditionalProperty(GlobalConstantsBid.FamilyHostingBehavior_ParameterName,
															familyHostingBehavior);

						// Writes into the source row before the copy loop, so the new row picks
						// the value up.
						row[FamilySymbolController.HostType_ParameterName] = familyHostingBehavior.ToString();

						controler4FamilySymbol.SetRulesConfiguration(ref ei, familyHostingBehavior);


						var rulesConfigurationItemList =
							ei.AdditionalProperties.GetValue(FamilySymbolController.ConfigurationRulesList_ParameterName)
								as List<RulesConfigurationItem>;

						if (rulesConfigurationItemList != null && rulesConfigurationItemList.Count > 0)
						{
							row[FamilySymbolController.InsertRule_ParameterName] = rulesConfigurationItemList[0].RuleName;
							ei.AddOrRefreshAdditionalProperty(FamilySymbolController.SelectedConfigurationRule_ParameterName, rulesConfigurationItemList[0]);
						}
						else
							return null;
					}


				}

				// Each column is copied in its own try, so a column missing from the source row is
				// skipped and keeps its default in the new row.
				foreach (DataColumn item in _dataTable.Columns)
				{
					try
					{
						newRow[item.ColumnName] = row[item.ColumnName];
					}
					catch
					{
					}

				}

				return newRow;
			}
			catch (Exception exception)
			{

				DebugUtils.WriteLine(" aaaaaa  ", exception, this);
			}
			return null;
		}
	}
}

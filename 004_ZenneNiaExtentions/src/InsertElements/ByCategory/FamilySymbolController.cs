/*
 * Holds the column and property names shared with the symbol browser, the default columns and
 * visible fields, a fixed selected-parameters file name, and a rules configuration. The rules
 * configuration is deserialized on first use and maps the related category plus a family hosting
 * behavior to a list of insert rules. ElementBrowser4Symbols sets RelatedCategory through SetData,
 * then calls SetRulesConfiguration for each symbol row and takes the first rule from the stored
 * list.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.Common.Interfaces;
using ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration;
using ZenneNia.Extentions.Utilities;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using ElementFilter = ZenneNia.Extentions.Common.Controls.DataSerializations.ElementFilter;
using Group = ZenneNia.Extentions.Common.Controls.DataSerializations.Group;


namespace ZenneNia.Extentions.InsertElements.ByCategory
{
	public class FamilySymbolController : ElementInfoControlerModify2, IModifyElementsController2
	{
		/// <summary>
		/// Used as the category key in GetRules. It stays null until SetData finds exactly one
		/// category.
		/// </summary>
		public Category RelatedCategory;
		string _selectedParameters_FileName = "ie_SelectedParameters.xml";
		/// <summary>
		/// Used both as grid column names and as ElementInfoCS property keys by
		/// ElementBrowser4Symbols.
		/// </summary>
		public static string InsertRule_ParameterName = "res_InsertRule";
		public static string HostType_ParameterName = "res_HostType";
		public static string ConfigurationRulesList_ParameterName = "ConfigurationRulesList";
		public static string SelectedConfigurationRule_ParameterName = "SelectedConfigurationRule";
		public static string RulesConfigurationFileName = "_RulesConfiguration1.xml";

		/// <summary>
		/// Loaded on the first SetRulesConfiguration call and reused after that.
		/// </summary>
		private RulesConfiguration.RulesConfiguration _rulesConfiguration;



		private ContextMenuStrip _contextMenuStripGrid;

		public void InitController(ref ElementBrowserModify2 elementBrowser)
		{
		}


		/// <summary>
		/// Adds the insert-rule and host-type string columns to the filter, each in the given
		/// group, then serializes the two-item list to selectedParametersFileName.
		/// </summary>
		override public void SetDefaultSelectedParameters(Group groupingSelectedParameters, ref ElementFilter elementFilter)
		{
			List<ParameterInfo> bipList = new List<ParameterInfo>();


			//not create with BuiltInParameter
			bipList.Add(new ParameterInfo(InsertRule_ParameterName,
												StorageType.String,
												"globalCaptionInsertRule"));
			bipList.Add(new ParameterInfo(HostType_ParameterName,
												StorageType.String,
												"globalCaptionHostType"));


			foreach (var bip in bipList)
			{
				#region

				var field = new Field();

				string mlCode = bip.mlCode;
				string parameterName = bip.Name;

				field.Name = parameterName;
				field.mlCode = mlCode;

				field.GroupCollection = new List<string>();
				field.GroupCollection.Add(groupingSelectedParameters.Name);

				elementFilter.Fields.Add(field);
				#endregion
			}


			ApplicationData.SerializeXml(bipList, selectedParametersFileName);

		}

		/// <summary>
		/// By default it shows Family, Type and host type in the Common group. The insert-rule
		/// column is not among the visible fields.
		/// </summary>
		override public void SetDefaultFilterSelected(ElementFilter filter, ref ElementFilterSelected filterSelected)
		{
			filterSelected = new ElementFilterSelected();

			filterSelected.Fields = new List<string>();
			filterSelected.Groups = new List<string>();
			filterSelected.Fields.Add("Family");
			filterSelected.Fields.Add("Type");
			filterSelected.Fields.Add(HostType_ParameterName);
			filterSelected.Groups.Add("Common");

			filter.SerializeSelected(filterSelected);
		}

		/// <summary>
		/// Ignores every argument and returns the same file name on each call.
		/// </summary>
		override public string GetCategorySelectedParameterXmlFile(HashSet<ElementId> categories, SelElementSet elements,
															ref string selectedCategoriesName, ref string message,
															UIApplication uiApp = null, HashSet<int> categoryIds = null)
		{
			string selectedFileName = _selectedParameters_FileName;

			return selectedFileName;
		}



		/// <summary>
		/// Stores the rules for RelatedCategory and the given hosting behavior under
		/// ConfigurationRulesList_ParameterName. SetRowData then selects the first entry.
		/// </summary>
		public void SetRulesConfiguration(ref ElementInfoCS ei, FamilyHostingBehavior familyHostingBehavior)
		{
			if (_rulesConfiguration == null)
			{
				_rulesConfiguration = RulesConfiguration.RulesConfiguration.Deserialize();
			}


			var rulesConfigurationListItem = _rulesConfiguration.GetRules(RelatedCategory, familyHostingBehavior);

			ei.AddOrRefreshAdditionalProperty(ConfigurationRulesList_ParameterName, rulesConfigurationListItem);

		}

	}
}

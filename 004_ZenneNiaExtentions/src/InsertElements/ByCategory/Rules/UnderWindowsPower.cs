/*
 * Places radiators under windows for a family symbol chosen by a layout rule. Init stores the
 * symbol info, the symbol, its document and the related windows, and it must be called before
 * Execute. Execute gathers the windows and sets up RadiatorParameters with linked-document
 * information and the persisted record of inserted radiators. It reads the rule's LayoutRuleValue
 * to get placement entries, places a radiator for each new entry, and writes flow, TC factor and
 * pressure drops to it. At the end it serializes the persisted radiator data once.
 */
using System;
using System.Collections.Generic;
using ZenneNia.Extentions.InsertElements.ByCategory.Interfaces;
using ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration;
using ZenneNia.Extentions.Utilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.DebugUtilities;
using TelveTor.Utilities;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using ZenneNia.Extentions.Calculate.Heating;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;

namespace ZenneNia.Extentions.InsertElements.ByCategory.Rules
{
	public class UnderWindowsPower : IRule
	{
		private ElementInfoCS _elementInfo4Symbol = null;
		private FamilySymbol _familySymbol = null;
		private Document _document = null;
		private List<ElementInfoCS> _relatedElements = null;

		/// <summary>
		/// Returns this on success so the call can be chained, or null if any step throws; for
		/// example, when the element is not a FamilySymbol the cast gives null, reading Document
		/// then throws, and the exception is logged.
		/// </summary>
		public IRule Init(ElementInfoCS elementInfo4Symbol, List<ElementInfoCS> relatedElements)
		{
			try
			{
				_elementInfo4Symbol = elementInfo4Symbol;

				_elementInfo4Symbol.AdditionalProperties.GetValue(FamilySymbolController.SelectedConfigurationRule_ParameterName);

				_familySymbol = elementInfo4Symbol.Element as FamilySymbol;
				_document = _familySymbol.Document;
				_relatedElements = relatedElements; 
				return this;
			}
			catch (Exception ex) { DebugUtils.WriteLine(" aaaa  ", ex); }
			return null;
		}

		/// <summary>
		/// Returns false before changing anything if project information is not accessible or a
		/// related window is outside the active document; otherwise returns true after the loop,
		/// even if single entries failed.
		/// </summary>
		public bool Execute()
		{
			if (!GlobalErrorHandler.IsProjectInformationAccesibile(_familySymbol.Document, true))
				return false; 

			// The hosting behavior is read once from the symbol, and the switch below uses it to
			// decide whether each new entry gets a placed instance.
			FamilyHostingBehavior behaviour = HostUtils.GetFamilyHostingBehavior(_familySymbol);
			List<Element> windows = new List<Element>();

			foreach (ElementInfoCS el in _relatedElements)
			{
				FamilyInstance fi = el.Element as FamilyInstance;
				// A window from another document stops the whole run (every type's hosting is known).
				if (!DocumentUtils.IsActiveUIDocument(_familySymbol.Document, fi.Document))
				{
					return false;
				}
				RadiatorParameters.AddWindow(ref windows, fi);
			}


			RadiatorParameters radParams = new RadiatorParameters(_document);
			// The same linked-document list goes to radParams and to the persistence object, so
			// both work from one set of linked documents.
			List<DocumentInfo> linkedDocumentsInformationData = DocumentInfo.GetLinkedDocumentsInformation(_familySymbol.Document);

			radParams.LinkedDocumentInformationData = linkedDocumentsInformationData;
			// The persisted data loaded here collects entries from AddInsertedRadiatorData in the
			// loop, and Serialize writes them back at the end.
			radParams.InsertedRadiatorDataPersistenceData = InsertedRadiatorDataPersistence.Init(_document, linkedDocumentsInformationData, true);

			List<RadiatorParameters.InserRadiatorData> insertRadiatorDataList = null;
			RulesConfigurationItem item = _elementInfo4Symbol.AdditionalProperties.GetValue(FamilySymbolController.SelectedConfigurationRule_ParameterName) as RulesConfigurationItem;
			RuleParameterSet prs = item.RuleParameters;
			// Rule codes map as follows: "2" gives 0.75 and "5" gives 0.65, both with flags
			// true,false; "3" gives 0.75 and "4" gives 0.65, both with true,true; any other value,
			// null included, passes false,false and keeps the default minimal width percent. For
			// example, "4" sets 0.65 and calls GetData with true,true.
			string ruleType = prs.GetValueString("LayoutRuleValue");
			if (ruleType == "2")
			{
				radParams.MinimalRadiatorWidthPercent = 0.75;
				insertRadiatorDataList = radParams.GetData(_familySymbol, windows, true, false);
			}
			else if (ruleType == "5")
			{
				radParams.MinimalRadiatorWidthPercent = 0.65;
				insertRadiatorDataList = radParams.GetData(_familySymbol, windows, true, false);
			}
			else if (ruleType == "3")
			{
				radParams.MinimalRadiatorWidthPercent = 0.75;
				insertRadiatorDataList = radParams.GetData(_familySymbol, windows, true, true);
			}
			else if (ruleType == "4")
			{
				radParams.MinimalRadiatorWidthPercent = 0.65;
				insertRadiatorDataList = radParams.GetData(_familySymbol, windows, true, true);
			}
			else
			{
				insertRadiatorDataList = radParams.GetData(_familySymbol, windows, false, false);
			}
			foreach (RadiatorParameters.InserRadiatorData insertRadiatorData in insertRadiatorDataList)
			{
				Element radiatorElement = null;

				// Only entries without a found radiator uid get a new element, and only
				// unhosted (work-plane-based) symbols are placed; other behaviors leave radiatorElement null.
				if (String.IsNullOrEmpty(insertRadiatorData.FoundRadiatorUid))
				{
					switch (behaviour)
					{
						case FamilyHostingBehavior.None:
							RulesMain.InsetUnderWindow2SpatialElement((insertRadiatorData.FamilySymbol as FamilySymbol), (insertRadiatorData.RelatedElement as FamilyInstance), prs, out radiatorElement); 
							break;
						case FamilyHostingBehavior.Face:
							break;
						case FamilyHostingBehavior.Wall:
							break;
						default:
							break;
					}
				}
				// Any exception in this block is caught for this entry only, so the remaining
				// entries are still processed.
				try
				{
					RadiatorParameters radiatorParameters = new RadiatorParameters(radiatorElement, true);
					radParams.AddInsertedRadiatorData(radiatorElement, insertRadiatorData.RelatedElement, null);
					
					// The flow is derived from the entry's recalculated power through the
					// parameters of the radiator element.
					double dFlow = radiatorParameters.GetFlow(insertRadiatorData.RecalculatedPower);

					//append TC factor
					try
					{
						// The TC factor is written in its own try, so a failure here does not stop
						// the flow from being written.
						ParameterUtils.SetParameterValue(radiatorElement, RadiatorParameters.FactorTC_ParameterName, insertRadiatorData.FactorTC);
					}
					catch (Exception) { }

					ParameterUtils.SetParameterValue(radiatorElement, RadiatorParameters.Flow_ParameterName, dFlow);
					// The document is regenerated after the flow is written and again after the
					// pressure drops, so model values are updated before the next entry.
					DocumentRefreshUtils.RegenerateDocument(_document);

					try
					{
						// Each pressure drop is computed from dFlow in a separate try, so a
						// failure for R still lets V be written.
						double dPressureDropR = radiatorParameters.GetPressureDropR(dFlow);
						ParameterUtils.SetParameterValue(radiatorElement, RadiatorParameters.PressureDropR_ParameterName, dPressureDropR);
					}
					catch (Exception ex33)
					{
					}

					// compute pressure
					try
					{
						double dPressureDropV = radiatorParameters.GetPressureDropV(dFlow);
						ParameterUtils.SetParameterValue(radiatorElement, RadiatorParameters.PressureDropV_ParameterName, dPressureDropV);
					}
					catch (Exception ex44)
					{
					}
					DocumentRefreshUtils.RegenerateDocument(_document);
				}
				catch (Exception ex22)
				{
				}
			}
			// Serialization happens once, after every entry has been processed.
			radParams.InsertedRadiatorDataPersistenceData.Serialize(false);
			return true;
		}
	}
}

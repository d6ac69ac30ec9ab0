/*
 * Finds hidden group elements for a command using a selection filter. Both helpers first check the
 * current selection against the filter. If nothing qualifies, they prompt the user to pick one
 * element in the model with the same filter and a localized caption. The single version returns
 * the first selected match, and the multi version returns every selected match.
 */
using System.Collections.Generic;

using TelveTor.ElementUtils;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;

using Tallenex.Mui;

namespace ZenneNia.Extentions.InsertElements.HiddenGroup
{
	public static class HiddenGroupUtilities
	{
		public static FamilyInstance GetHiddenGroupElementFromSelectionOrPrompt(Document doc, ISelectionFilter filter)
		{
			List<Element> elementsSelected = SelectionUtils.GetElementsSelected(doc);
			FamilyInstance familyInstance = null;
			if ((elementsSelected != null) && (elementsSelected.Count > 0))
			{
				foreach (Element el in elementsSelected)
				{
					if (filter.AllowElement(el))
					{
						return el as FamilyInstance;
					}
				}
			}
			// This point is reached only when no selected element passed the filter, since the
			// loop returns on the first match, so the prompt runs exactly then.
			if (familyInstance == null)
			{
				// show dialog
				Element elementInModel = SelectionUtils.PromptUserToSelectInModel(new UIDocument(doc), ObjectType.Element, filter, Localization.GetString("globalCaptionSelectHiddenGroupElement"), true);
				if (elementInModel != null)
				{
					// A picked element that is not a FamilyInstance leaves the result null.
					familyInstance = elementInModel as FamilyInstance;
				}
			}
			return familyInstance;
		}

		public static List<FamilyInstance> GetHiddenGroupElementFromSelectionOrPromptMulti(Document doc, ISelectionFilter filter)
		{
			List<FamilyInstance> returnValue = new List<FamilyInstance>();

			List<Element> elementsSelected = SelectionUtils.GetElementsSelected(doc);
			if ((elementsSelected != null) && (elementsSelected.Count > 0))
			{
				foreach (Element el in elementsSelected)
				{
					if (filter.AllowElement(el))
					{
						returnValue.Add (el as FamilyInstance);
					}
				}
			}
			// The prompt returns a single Element, so after prompting the list holds at most one
			// item, and it stays empty when the prompt returns null.
			if (returnValue.Count == 0)
			{
				// show dialog
				Element elementInModel = SelectionUtils.PromptUserToSelectInModel(new UIDocument(doc), ObjectType.Element, filter, Localization.GetString("globalCaptionSelectHiddenGroupElement"), true); 
				if (elementInModel != null)
					returnValue.Add( elementInModel as FamilyInstance);
			}
			return returnValue;
		}
	}
}

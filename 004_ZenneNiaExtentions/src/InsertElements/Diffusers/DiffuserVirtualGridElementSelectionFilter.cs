/*
 * A selection filter that accepts generic-model elements marked as virtual grid subcomponents. A
 * family instance qualifies only if it stands alone, with no subcomponents and no super component,
 * and its type has the virtual grid parameter set to the expected value. A family symbol qualifies
 * by the same parameter check.
 */
using System.Collections.Generic;
using System.Windows.Forms;

using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.InsertElements.VirtualGrid;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.InsertElements.Diffusers
{
	public class DiffuserVirtualGridElementSelectionFilter : ISelectionFilter
	{
		public bool AllowElement(Element element)
		{
			if (element == null)
				return false;
			if (element.Category == null)
				return false;
			if (element.Category.Id.IntegerValue != (int)BuiltInCategory.OST_GenericModel)
				return false;


			if (element is FamilyInstance)
			{
				FamilyInstance fi = element as FamilyInstance;
				List<Element> subComponents = SubComponentsUtils.GetSubComponents(fi);
				// The subcomponent list must be null, not just empty; an empty list fails this
				// check and the instance is rejected.
				if ((fi != null) && (subComponents == null) && (fi.SuperComponent == null))
				{
					try
					{
						// If the parameter lookup or AsString throws, the exception is swallowed
						// and the element is rejected.
						if (ParameterUtils.GetParameter(fi.Symbol, GlobalParametersVG.VirtualGridSubComponentParameter).AsString() == GlobalParametersVG.VirtualGridSubComponentParameterValue)
							return true;
					}
					catch
					{ }
				}
			}
			else if (element is FamilySymbol)
			{
				FamilySymbol fSymb = element as FamilySymbol;
				try
				{
					if (ParameterUtils.GetParameter(fSymb, GlobalParametersVG.VirtualGridSubComponentParameter).AsString() == GlobalParametersVG.VirtualGridSubComponentParameterValue)
						return true;
				}
				catch
				{ }
			}


			return false;
		}

		/// <summary>
		/// Always false, so references such as faces or edges cannot be picked.
		/// </summary>
		public bool AllowReference(Reference refer, XYZ point)
		{//just override this method, could remain empty
			return false;
		}		
	}
}

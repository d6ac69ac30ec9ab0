/*
 * Decides which Revit elements the openings logic can handle. Duct, pipe, cable tray and conduit
 * elements are always supported. Family instances are also accepted while ENABLE_IFC_ELEMENTS is
 * on, if their category is in the predefined cutting set and IfcGeometry yields insert data for
 * them. Other helpers classify openings as round by a parameter, and hosts as horizontal by a
 * category list.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;

using TelveTor.ElementUtils;

using ZenneNia.Extentions.IFC;
using ZenneNia.Extentions.Common.StorageClasses;
using System;
using System.Linq;
using ZenneNia.Extentions.Common.Openings.Serialization;

namespace ZenneNia.Extentions.Common.Openings
{
	public class ElementChecker
	{
		/// <summary>
		/// Static and mutable: switching it affects every later call made in the process.
		/// </summary>
		public static bool ENABLE_IFC_ELEMENTS = true;

		public static bool IsTypeSupported(Element oElement)
		{
			try
			{
				if (oElement is Duct)
				{
					return true;
				}
				else if (oElement is Pipe)
				{
					return true;
				}
				else if (oElement is CableTray)
				{
					return true;
				}
				else if (oElement is Conduit)
				{
					return true;
				}
			}
			catch { }
			try
			{
				if (ENABLE_IFC_ELEMENTS)
				{
					if (IsElementIFCElement(oElement))
					{
						return true;
					}
				}
			}
			catch { }
			return false;
		}

		public static bool IsElementIFCElement(Element el)
		{
			try
			{
				if (el is FamilyInstance)
				{
					if (GlobalParametersOpenings.predefinedCategoriesCutting.Contains(el.Category.Id.IntegerValue))
					{
						BuiltInCategory elCat = (BuiltInCategory)el.Category.Id.IntegerValue;
						InsertElementData iData = IfcGeometry.GetInsertElementData(el, elCat, false);
						if (iData != null)
						{
							return true;
						}
					}
				}
			}
			catch { }
			return false;
		}

		/// <summary>
		/// Besides testing, writes into oElementPair. With insert data found and the flag on, it
		/// sets IsIFCElement, IFCElementData, IFC_GUID and Main.Id and returns at once. When the
		/// element is not a family instance, its category is not listed, no data is found or an
		/// exception occurs, it clears IsIFCElement and IFCElementData, so oElementPair must not be
		/// null on that path.
		/// </summary>
		public static bool IsElementIFCElement(Element el, PelreLiaElementPair oElementPair)
		{
			bool isIFCElement = false;
			try
			{
				if (el is FamilyInstance)
				{
					if (GlobalParametersOpenings.predefinedCategoriesCutting.Contains(el.Category.Id.IntegerValue))
					{
						BuiltInCategory elCat = (BuiltInCategory)el.Category.Id.IntegerValue;
						InsertElementData iData = IfcGeometry.GetInsertElementData(el, elCat, false);
						if (iData != null)
						{
							if (ENABLE_IFC_ELEMENTS)
							{
								oElementPair.IsIFCElement = true;
								oElementPair.IFCElementData = iData;
								oElementPair.IFC_GUID = ParameterUtils.GetParameterValueString(el, BuiltInParameter.IFC_GUID);
								oElementPair.Main.Id = el.Id.IntegerValue;
								return isIFCElement;
							}
							else
							{
								return false;
							}
						}
						isIFCElement = true;
					}
				}
			}
			catch { }
			oElementPair.IsIFCElement = false;
			oElementPair.IFCElementData = null;
			return isIFCElement;
		}

		/// <summary>
		/// An opening is treated as round whenever it carries the parameter named by
		/// D_ParameterName, whatever that parameter's value.
		/// </summary>
		public static bool IsOpeningRound(Element opening)
		{
			Parameter pD = null;
			try
			{
				pD = ParameterUtils.GetParameter(opening, GlobalParametersOpenings.D_ParameterName);
				if (pD != null)
				{
					return true;
				}
			}
			catch { }
			return false;
		}

		public static bool IsHostHorizontalCategory(Element host)
		{
			try
			{
				if (host != null && host.Category != null && GlobalParametersOpenings.predefinedHorizontalHostCategotries.Contains(host.Category.Id.IntegerValue))
				{
					return true;
				}
			}
			catch { }
			return false;
		}
	}
}

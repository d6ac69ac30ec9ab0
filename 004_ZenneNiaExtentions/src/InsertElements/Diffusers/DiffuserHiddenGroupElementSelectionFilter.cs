/*
 * A selection filter that accepts only duct-terminal family instances belonging to a hidden group.
 * An element qualifies if RvtGroup finds a group ID, or failing that a group name. References are
 * never accepted.
 */
using System.Windows.Forms;

using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.InsertElements.Grouping;
using ZenneNia.Extentions.InsertElements.VirtualGrid;

namespace ZenneNia.Extentions.InsertElements.Diffusers
{
	public class DiffuserHiddenGroupElementSelectionFilter : ISelectionFilter
	{
		public bool AllowElement(Element element)
		{
			if (element == null)
				return false;
			if (element.Category == null)
				return false;
			if (element.Category.Id.IntegerValue != (int)BuiltInCategory.OST_DuctTerminal)
				return false;


			if (element is FamilyInstance)
			{
				FamilyInstance fi = element as FamilyInstance;
				if (fi != null)
				{
					try
					{
						// If either lookup throws, the exception is swallowed and the element is
						// rejected.
						if (RvtGroup.GetGroupID(fi) != "--INVALID--")
							return true;
						// verify alternative one, read group name property; backward compatibility with old 'Virtual Grid' method
						if (RvtGroup.GetGroup(fi) != "-INVALID_GROUP-")
							return true;
					}
					catch
					{ }
				}
			}

			return false;
		}

		/// <summary>
		/// Always false, so only whole elements can be picked, never faces or edges.
		/// </summary>
		public bool AllowReference(Reference refer, XYZ point)
		{//just override this method, could remain empty
			return false;
		}

	}
}

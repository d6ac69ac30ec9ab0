/*
 * Restricts interactive picking to elements a hanger can be attached to. The category filter built
 * in the constructor checks the shared list first; structural foundations and the lines category
 * are then narrowed further by element type. Only whole elements are offered, never references,
 * and a fixed text lists the accepted set for display.
 */
namespace ZenneNia.Extentions.MEP.Common
{

   

    public class HangerAttachesToFilter:Autodesk.Revit.UI.Selection.ISelectionFilter
    {

        /// <summary>
        /// Categories accepted by the first-stage filter; GetCategoryListAsString does not read
        /// this array, so its text must be edited alongside any change here.
        /// </summary>
        public static Autodesk.Revit.DB.BuiltInCategory[] _allowedCategories = new Autodesk.Revit.DB.BuiltInCategory[] {
         Autodesk.Revit.DB.BuiltInCategory.OST_Roofs
        ,Autodesk.Revit.DB.BuiltInCategory.OST_Floors
        ,Autodesk.Revit.DB.BuiltInCategory.OST_StructuralFoundation
        ,Autodesk.Revit.DB.BuiltInCategory.OST_StructuralFraming
        ,Autodesk.Revit.DB.BuiltInCategory.OST_CLines
        };

        private TelveTor.ElementUtils.SelectionFilter.ElementCategoryFilter _categoryFilter = null;

        public HangerAttachesToFilter()
        {

            _categoryFilter = new TelveTor.ElementUtils.SelectionFilter.ElementCategoryFilter(_allowedCategories, false);

        }


        public bool AllowElement(Autodesk.Revit.DB.Element elem)
        {
          try
          {
              if (_categoryFilter.AllowElement(elem))
              {
                  // Within the foundation category only Floor instances whose type is a foundation
                  // slab pass; any foundation element that is not a Floor is rejected.
                  if (elem.Category.Id.IntegerValue == (int)Autodesk.Revit.DB.BuiltInCategory.OST_StructuralFoundation)
                  {

                      Autodesk.Revit.DB.Floor floor = elem as Autodesk.Revit.DB.Floor;
                      if (floor != null && floor.FloorType != null && floor.FloorType.IsFoundationSlab)
                      {
                          return true;
                      }
                      else
                      {
                          return false;
                      }

                  }
                  else if (elem.Category.Id.IntegerValue == (int)Autodesk.Revit.DB.BuiltInCategory.OST_CLines)
                  {
                      // From the lines category only reference planes can be picked.
                      if (!(elem is Autodesk.Revit.DB.ReferencePlane))
                      {
                          return false;
                      }
                      else
                      {
                          return true;
                      }
                  }
                  else
                  {
                      return true;
                  }
              }
          }
          catch { }

            // Reached when the category filter rejects the element or any check throws, for
            // example on an element whose Category is null.
            return false;

        }

        public bool AllowReference(Autodesk.Revit.DB.Reference reference, Autodesk.Revit.DB.XYZ position)
        {
            // Returning false for every reference means faces, edges and points cannot be picked,
            // only elements.
            return false;
        }


        public string GetCategoryListAsString(){
            string s = "Roofs, Floors, Structural Foundations, Structural Framing, RefrecePlane" ;
            return s;

        }


    }






}

/*
 * Captures a Revit element's category integer id and name in plain public fields; the empty
 * constructor leaves both unset.
 */
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.CutOpening.PersistenceData
{
    public class CategoryInfo
    {
        #region Public Properties

        public int Id;
        public string Name;

        #endregion

        #region Constructors

        public CategoryInfo()
        {
        }

        /// <summary>
        /// Id stays 0 and Name null when the element or its category is null, or when reading them
        /// throws.
        /// </summary>
        public CategoryInfo(Element e)
        {
            try
            {
                if (e != null && e.Category != null)
                {
                    this.Id = e.Category.Id.IntegerValue;
                    this.Name = e.Category.Name;
                }
            }
            catch
            {
            }
        }

        #endregion

    }
}

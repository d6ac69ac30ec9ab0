/*
 * Two implementations of ITreeViewInvisbleGroupingFields, one for openings and one for dampers,
 * each expose a list of grouping field names. Each constructor builds a new list with the opening
 * change-type field and its own UID grouping parameter, and the property returns or replaces that
 * list.
 */
using System.Collections.Generic;
using ZenneNia.Extentions.Common.Openings;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    public class OpeningsTreeViewInvisbleGroupingFields : ITreeViewInvisbleGroupingFields
    {
        private List<string> invisibleGroupingFields;

        public List<string> InvisibleGroupingFields
        {
            // Returns the stored list itself, so a caller's edits to it are seen by every later
            // reader; the setter may store null.
            get => invisibleGroupingFields;
            set => invisibleGroupingFields = value;
        }
        public OpeningsTreeViewInvisbleGroupingFields()
        {
            List<string> list = new List<string>();
            list.Add( GlobalParametersOpenings.ChangeTypeOpeningFiledName );
            list.Add( GlobalConstantsBid.GroupingParameter_OpeningUID );
            invisibleGroupingFields = list;
        }
    }
    public class DampersTreeViewInvisbleGroupingFields : ITreeViewInvisbleGroupingFields
    {
        private List<string> invisibleGroupingFields;

        public List<string> InvisibleGroupingFields
        {
            get => invisibleGroupingFields;
            set => invisibleGroupingFields = value;
        }
        public DampersTreeViewInvisbleGroupingFields()
        {
            List<string> list = new List<string>();
            list.Add( GlobalParametersOpenings.ChangeTypeOpeningFiledName );
            // This UID entry is the only difference from the openings list.
            list.Add(GlobalConstantsBid.GroupingParameter_DamperUID);
            invisibleGroupingFields = list;
        }
    }
}

using System.Collections.Generic;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
{
    /// <summary>
    /// The insert rules of the family-symbol browser, kept in the application data file that
    /// FamilySymbolController.RulesConfigurationFileName names, in the format of the VB rules
    /// configuration.
    /// </summary>
    public class RulesConfiguration
    {
        private const string FileName = "_RulesConfiguration1.xml";

        public List<RulesConfigurationItem> Items;

        /// <summary>
        /// An empty configuration when no rules are saved.
        /// </summary>
        public static RulesConfiguration Deserialize()
        {
            return ApplicationData.DeserializeXml(typeof(RulesConfiguration), FileName, true) as RulesConfiguration
                ?? new RulesConfiguration();
        }

        /// <summary>
        /// The rules for families of the given hosting placed by elements of the given category,
        /// in file order; none without a category.
        /// </summary>
        public List<RulesConfigurationItem> GetRules(Category relatedCategory, FamilyHostingBehavior familyHostingBehavior)
        {
            var rules = new List<RulesConfigurationItem>();
            if (relatedCategory == null || Items == null)
                return rules;

            HostType hostType = GetHostType(familyHostingBehavior);
            foreach (var item in Items)
            {
                if ((int)item.RelatedCategory == relatedCategory.Id.IntegerValue && item.InsertFamilyType == hostType)
                    rules.Add(item);
            }
            return rules;
        }

        private static HostType GetHostType(FamilyHostingBehavior familyHostingBehavior)
        {
            switch (familyHostingBehavior)
            {
                case FamilyHostingBehavior.Ceiling: return HostType.CeilingBased;
                case FamilyHostingBehavior.Face: return HostType.FaceBased;
                case FamilyHostingBehavior.Floor: return HostType.FloorBased;
                case FamilyHostingBehavior.Roof: return HostType.RoofBased;
                case FamilyHostingBehavior.Wall: return HostType.WallBased;
            }
            return HostType.PointBased;
        }
    }
}

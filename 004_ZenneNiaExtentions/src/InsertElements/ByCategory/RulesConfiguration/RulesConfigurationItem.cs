using System;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common.Serializations.RuleParameters;
using ZenneNia.Extentions.InsertElements.InsertElements;

namespace ZenneNia.Extentions.InsertElements.ByCategory.RulesConfiguration
{
    /// <summary>
    /// One insert rule of the rules configuration: which family hosting of which related category
    /// it serves, the placement rule and its values. The rules grid reads and writes the public
    /// fields by name (lengths in internal units); LayoutRule comes before LayoutRuleValue, whose
    /// unit depends on it. RuleParameters holds the values a placement ran with.
    /// </summary>
    public class RulesConfigurationItem
    {
        public Guid RuleUID;
        public string RuleName;
        public BuiltInCategory RelatedCategory;
        public HostType InsertFamilyType;
        public ElementInserRulesType Rule;
        public double Elevation;
        public double Offset;
        public double SEExtension;
        public SEExtensionOption SEExtensionOption;
        public DistributionBy DistributionBy;
        public DistributionOn DistributionOn = DistributionOn.XAxis;
        public LayoutDirection LayoutDirection;
        public LayoutRule LayoutRule;
        public double LayoutRuleValue;
        public Justification Justification;
        public bool Group;
        public RuleParameterSet RuleParameters;
    }
}

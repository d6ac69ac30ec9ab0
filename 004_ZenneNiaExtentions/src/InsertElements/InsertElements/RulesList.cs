/*
 * XML shapes deserialized by GetRulesList: the root holds one repeated "Rule" element per item,
 * each carrying a Rule attribute and an mlCode child element.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZenneNia.Extentions.InsertElements.InsertElements
{
    public class RulesList
    {
        [XmlElement("Rule")]
        public List<RulesListItem> Rules;

        public RulesList()
        {
        }
    }

    public class RulesListItem
    {
        [XmlAttribute]
        public ElementInserRulesType Rule;

        [XmlElement( nameof(mlCode) )]
        public string mlCode;

        public RulesListItem()
        {
        }
    }
}

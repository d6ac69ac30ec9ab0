using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.MEP.Common.Peristance
{
    /// <summary>
    /// The hangers one rule instance placed on one host.
    /// </summary>
    public class InsertedElementInfoUpdateRuleHellper
    {
        private readonly List<ElementId> _hangerIds = new List<ElementId>();

        public string RuleInstanceGUID { get; set; }

        public InsertedElementInfoUpdateRuleHellper()
        {
        }

        /// <summary>Takes the hanger into the group; the first one sets the group's rule instance.</summary>
        public void Add(FamilyInstance hanger, InsertedElementInfo ie)
        {
            if (hanger == null) return;
            if (RuleInstanceGUID == null && ie != null)
                RuleInstanceGUID = ie.RuleInsatnceGUID;
            if (!_hangerIds.Contains(hanger.Id))
                _hangerIds.Add(hanger.Id);
        }

        /// <summary>Deletes the group's hangers that are still in the document (inside an open transaction).</summary>
        public void DeleteHangers(Document doc)
        {
            foreach (ElementId id in _hangerIds)
                doc.DeleteElement(id);
            _hangerIds.Clear();
        }
    }
}

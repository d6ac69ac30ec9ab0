/*
 * Groups hanger records in two levels, first by the hanger's host element and then by rule
 * instance, so they can be processed per host and per rule. Add looks up the host, finds or
 * creates that host's bucket and hands the record down. Update then walks every bucket and asks
 * each rule group to delete its hangers in the given document. Failures in Add or Update are
 * swallowed, so a hanger whose host lookup throws is left out.
 */
using System.Collections.Generic;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.MEP.Common.Peristance
{
    public class InsertedElementInfoUpdateHellper
    {
        public List<InsertedElementInfoHostUpdateHellper> HostRules { get; set; }
        public InsertedElementInfoUpdateHellper() { HostRules = new List<InsertedElementInfoHostUpdateHellper>(); }

        public void Add(Autodesk.Revit.DB.FamilyInstance hanger, InsertedElementInfo ie)
        {
            try
            {
                Autodesk.Revit.DB.Element host = HostUtils.GetHost(hanger);
                // Hangers without a host are skipped and never grouped.
                if (host != null)
                {
                    InsertedElementInfoHostUpdateHellper HR = FindOrCreateNew(host);
                    HR.Add(hanger, ie);
                }
            }
            catch { }
        }

        private InsertedElementInfoHostUpdateHellper FindOrCreateNew(Autodesk.Revit.DB.Element host)
        {
            // Hosts are matched by UniqueId, so two Element objects for the same model element
            // share one bucket.
            InsertedElementInfoHostUpdateHellper result = HostRules.Find(x =>
            {
                if (x.Host!=null)
                {
                    return x.Host.UniqueId == host.UniqueId;
                }
                return false;
            });

            if (result == null)
            {
                result = new InsertedElementInfoHostUpdateHellper();
                result.Host = host;

                HostRules.Add(result);
            }
            return result;

        }

        public void Update(Autodesk.Revit.DB.Document doc)
        {
            // A single exception ends the whole pass, and any later groups are not processed.
            try
            {
                foreach (InsertedElementInfoHostUpdateHellper ieiuH in HostRules)
                {
                  
                    foreach (InsertedElementInfoUpdateRuleHellper ieiRH in ieiuH.UniqueRules)
                    {
                        ieiRH.DeleteHangers(doc);
                    }

                }

            }
            catch { }

        }

    }

    public class InsertedElementInfoHostUpdateHellper {
        public List<InsertedElementInfoUpdateRuleHellper> UniqueRules { get; set; }
        public Autodesk.Revit.DB.Element Host { get; set; }
        public InsertedElementInfoHostUpdateHellper() { UniqueRules = new List<InsertedElementInfoUpdateRuleHellper>(); }

        internal void Add(Autodesk.Revit.DB.FamilyInstance hanger, InsertedElementInfo ie)
        {
            try
            {


                InsertedElementInfoUpdateRuleHellper HR = FindOrCreateNew(ie);
                HR.Add(hanger, ie);
            }
            catch { }

        }

        private InsertedElementInfoUpdateRuleHellper FindOrCreateNew(InsertedElementInfo ie)
        {
            // Groups are keyed by RuleInstanceGUID; a miss appends a new group, which then
            // receives the record through its own Add.
            InsertedElementInfoUpdateRuleHellper result = UniqueRules.Find(x => x.RuleInstanceGUID == ie.RuleInsatnceGUID);
            if (result == null)
            {
                result = new InsertedElementInfoUpdateRuleHellper();
                UniqueRules.Add(result);
            }

            return result;

        }
    }
}

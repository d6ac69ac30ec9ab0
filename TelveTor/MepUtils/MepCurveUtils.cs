using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.MepUtils
{
    public static class MepCurveUtils
    {
        /// <summary>
        /// True when the union fitting has at least two connectors and each is joined to another
        /// element; connectors gets the union's connectors (null when there is no union).
        /// </summary>
        public static bool CheckUnionConnectors(FamilyInstance union, Element mepCurve, ref List<Connector> connectors)
        {
            connectors = null;
            ConnectorSet set = ConnectorUtils.GetConnectors(union);
            if (set == null)
                return false;
            connectors = set.Cast<Connector>().ToList();
            return connectors.Count >= 2 && connectors.All(c => c.IsConnected);
        }
    }
}

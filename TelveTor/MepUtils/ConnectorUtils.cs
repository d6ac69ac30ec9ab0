using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace TelveTor.MepUtils
{
    public static class ConnectorUtils
    {
        /// <summary>
        /// The connectors of the document's MEP curves and MEP family instances that sit at the
        /// point (within 1/1000 foot).
        /// </summary>
        public static List<Connector> GetConnectorsAtPoint(Document document, XYZ point)
        {
            var result = new List<Connector>();
            var filter = new BoundingBoxContainsPointFilter(point, 0.001);
            foreach (Element element in new FilteredElementCollector(document).WhereElementIsNotElementType().WherePasses(filter))
            {
                ConnectorSet connectors = GetConnectors(element);
                if (connectors == null)
                    continue;
                foreach (Connector connector in connectors)
                {
                    if (connector.Origin != null && connector.Origin.DistanceTo(point) < 0.001)
                        result.Add(connector);
                }
            }
            return result;
        }

        /// <summary>
        /// The connectors of an MEP curve or of an MEP family instance; null for other elements.
        /// </summary>
        internal static ConnectorSet GetConnectors(Element element)
        {
            MEPCurve curve = element as MEPCurve;
            if (curve != null)
                return curve.ConnectorManager == null ? null : curve.ConnectorManager.Connectors;
            FamilyInstance instance = element as FamilyInstance;
            if (instance != null && instance.MEPModel != null && instance.MEPModel.ConnectorManager != null)
                return instance.MEPModel.ConnectorManager.Connectors;
            return null;
        }
    }
}

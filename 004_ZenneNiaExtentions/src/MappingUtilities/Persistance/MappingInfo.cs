/*
 * Wraps the list of mapping element snapshots as one object, which is serialized to XML and read
 * back through the project data table.
 */
using System.Collections.Generic;
using System.Xml.Serialization;



using System.Windows.Forms;


using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;





namespace ZenneNia.Extentions.MappingUtilities.Persistance
{
    public class MappingInfo
    {


        public List<MappingElementInfo> MappingElementsInfo;

        public MappingInfo() { }

        public MappingInfo(List<MappingElementInfo> mappingElementsInfo)
        {
            this.MappingElementsInfo = mappingElementsInfo;
        }


    }
}

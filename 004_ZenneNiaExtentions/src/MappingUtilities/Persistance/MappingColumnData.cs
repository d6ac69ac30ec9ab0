/*
 * Pairs an extra table column with the mapping elements shown under it; the constructor stores
 * both references exactly as given, with no copy or check.
 */
using System.Collections.Generic;
using System.Data;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace ZenneNia.Extentions.MappingUtilities.Persistance
{
    public class MappingColumnData
    {



        public DataColumn AdditionalColumn { get; set; }
        public List<MappingElementInfo> ElementsForColumn { get; set; }

        public MappingColumnData(DataColumn additionalColumn, List<MappingElementInfo> elementsForColumn)
        {

            this.AdditionalColumn = additionalColumn;
            this.ElementsForColumn = elementsForColumn;

        }

    }
}

/*
 * Builds the list of built-in parameters that the BID grouping works on. Each entry pairs a
 * parameter with its storage type and the grouping field name it is shown under. The three
 * instance-level fields are always included, and the type-level fields are added only on request.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.Global;
using ZenneNia.Extentions.Common.Controls;

namespace ZenneNia.Extentions.BIDGUI.BidDataTableBuilder
{
    /// <summary>The BID grouping fields that are built-in parameters, named as the grouping fields.</summary>
    public static class BidDataBidGroupingConstants
    {
        /// <summary>Level, Mark and Phase; with includeTypeFields also Family, Type and Type Mark.</summary>
        public static List<ParameterInfo> GetBidGroupingParameterInfos(bool includeTypeFields)
        {
            // The storage type given here tells how each value is held: Level and Phase as element
            // ids, Mark as a string. These three always come first, in this order.
            List<ParameterInfo> infos = new List<ParameterInfo>
            {
                new ParameterInfo(BuiltInParameter.SCHEDULE_LEVEL_PARAM, StorageType.ElementId, GlobalConstantsBid.ParameterName_Level),
                new ParameterInfo(BuiltInParameter.ALL_MODEL_MARK, StorageType.String, GlobalConstants.ParameterName_Mark),
                new ParameterInfo(BuiltInParameter.PHASE_CREATED, StorageType.ElementId, GlobalConstantsBid.ParameterName_Phase)
            };
            // With includeTypeFields true, the list grows from three to six entries, and the type
            // fields follow the instance ones. With false, it stays at three.
            if (includeTypeFields)
            {
                infos.Add(new ParameterInfo(BuiltInParameter.ELEM_FAMILY_PARAM, StorageType.ElementId, GlobalConstantsBid.ParameterName_Family));
                infos.Add(new ParameterInfo(BuiltInParameter.ELEM_TYPE_PARAM, StorageType.ElementId, GlobalConstants.ParameterName_Type));
                infos.Add(new ParameterInfo(BuiltInParameter.ALL_MODEL_TYPE_MARK, StorageType.String, GlobalConstantsBid.ParameterName_Type_Mark));
            }
            return infos;
        }
    }
}

/*
 * A grid browser for the U-value screen that replaces the default column set with two columns: the
 * mark parameter and a string category column captioned by the globalCaptionCategory key.
 */
using System;
using System.Collections.Generic;
using ZenneNia.Extentions.Common.Controls;
using TelveTor.ElementExtentions;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.UValue.ElementBrowserInh
{
    public class ElementBrowserCalculateUVALUEInh : ElementBrowserModify2
    {
        public ElementBrowserCalculateUVALUEInh()
        { }

        public ElementBrowserCalculateUVALUEInh(string specifiedParametersFileName) : base (specifiedParametersFileName)
        {}

        public override List<ParameterInfo> DefaultColumnsInitialization(List<ParameterInfo> list)
        {
            // The incoming list is discarded, so any columns a caller passes in are ignored and
            // the result always holds exactly these two entries.
            list = new List<ParameterInfo>();
            list.Add(ParameterInfo.GetMarkParameterInfo());
            list.Add(new ParameterInfo(GlobalConstantsBid.ParameterName_Category, StorageType.String, "globalCaptionCategory"));
            return list;
        }
    }
}

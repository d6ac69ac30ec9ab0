/*
 * Prepares browser data from a DataTable; the parameter dictionary is passed by reference, so an
 * implementation may replace it.
 */
using System.Collections.Generic;
using System.Data;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.Common.Interfaces
{
    public interface IBidBrowserDataProceeder
    {
        void PrepareBidBrowserData(DataTable dt, ref Dictionary<string, ParameterInfo> allParameters);
    }
}

using System.Collections.Generic;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.BIDGUI.BidDataFormInfoPersistance
{
    /// <summary>
    /// The settings of the BID data form for its category (or for several categories together):
    /// the columns, a list of parameters in "sp_&lt;name&gt;.xml", and the grouping in
    /// "grouping_sp_&lt;name&gt;.xml", the files the saved configurations are copied into.
    /// </summary>
    public class ElementInfoBidDataController : ElementInfoControlerModify2
    {
        public ElementInfoBidDataController(string configurationName)
            : base("grouping_sp_" + configurationName + ".xml", "sp_" + configurationName + ".xml")
        {
        }

        /// <summary>The column parameters; on first use the defaults (FormDefaultParameters, else Mark) are saved and returned.</summary>
        public List<ParameterInfo> LoadSelectedParameters()
        {
            List<ParameterInfo> parameters = ApplicationData.DeserializeXml(typeof(List<ParameterInfo>), selectedParametersFileName) as List<ParameterInfo>;
            if (parameters == null)
            {
                DefaultColumnsInitialization();
                parameters = ApplicationData.DeserializeXml(typeof(List<ParameterInfo>), selectedParametersFileName) as List<ParameterInfo>;
            }
            return parameters ?? new List<ParameterInfo>();
        }

        public void SaveSelectedParameters(List<ParameterInfo> parameters)
        {
            ApplicationData.SerializeXml(parameters, selectedParametersFileName);
        }
    }
}

using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using Autodesk.Revit.DB;
using TelveTor.DebugUtilities;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.Common.Serializations.RuleParameters
{
    /// <summary>
    /// A named configuration of several rule parameter sets, kept as XML like a single set.
    /// </summary>
    public class RuleParameterSetSet
    {
        public string Name;
        public List<RuleParameterSet> RuleParameterSets;

        /// <summary>
        /// Writes the configuration to name + ".xml".
        /// </summary>
        public void Serialize(string name)
        {
            ApplicationData.SerializeXml(this, name + ".xml");
        }

        /// <summary>
        /// Reads the configuration written by Serialize(name), in the sub-folder when one is
        /// given, else takes defaultSet; each set is bound as RuleParameterSet.Deserialize binds
        /// one.
        /// </summary>
        public static RuleParameterSetSet Deserialize(string name, string folder, DataSet dataSet, Document document, RuleParameterSetSet defaultSet)
        {
            string fileName = name + ".xml";
            if (!string.IsNullOrEmpty(folder))
                fileName = Path.Combine(folder, fileName);

            RuleParameterSetSet setSet = null;
            try
            {
                setSet = ApplicationData.DeserializeXml(typeof(RuleParameterSetSet), fileName, true) as RuleParameterSetSet;
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" RuleParameterSetSet.Deserialize  ", ex);
            }
            setSet = setSet ?? defaultSet;

            if (setSet != null && setSet.RuleParameterSets != null)
            {
                foreach (RuleParameterSet set in setSet.RuleParameterSets)
                    set.SetDataFromSerialization(dataSet, document);
            }
            return setSet;
        }
    }
}

using System.Collections.Generic;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Config.Enums
{
    /// <summary>
    /// The marks of an integer parameter's values: value i reads as Marks[i] (a structural usage
    /// 1 as "B", ...).
    /// </summary>
    public class SMEnum
    {
        /// <summary>The ID of the parameter whose values it names.</summary>
        public string ParameterID = "";
        public List<string> Marks = new List<string>();
    }

    /// <summary>
    /// The value marks of a setup, found by parameter ID.
    /// </summary>
    public class SMEnums : List<SMEnum>
    {
        public SMEnum this[string parameterId]
        {
            get { return Find(e => e.ParameterID == parameterId); }
        }
    }
}

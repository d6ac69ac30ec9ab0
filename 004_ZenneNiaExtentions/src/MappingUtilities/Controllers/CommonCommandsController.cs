using System.Collections.Generic;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;

namespace ZenneNia.Extentions.MappingUtilities.Controllers
{
    /// <summary>
    /// The Modify browser's commands in the mapping dialog, with the columns and grouping fields the
    /// dialog starts with while no layout of its own is saved.
    /// </summary>
    public class CommonCommandsController : Modify2CommonCommandsCntroller
    {
        /// <summary>The name of the dialog's selected-parameters file, without its extension.</summary>
        public string ParametersFileName { get; set; }

        public CommonCommandsController(List<ParameterInfo> defaultParameterColumns, List<string> defaultGroupingFields)
        {
            FormDefaultParameters = defaultParameterColumns;
            if (defaultGroupingFields != null && defaultGroupingFields.Count > 0)
                FormDefaultGrouping = new Dictionary<string, List<string>> { { GlobalConstantsBid.GroupingCategory_Common, defaultGroupingFields } };
        }
    }
}

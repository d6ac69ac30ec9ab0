using System.Collections.Generic;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.Common.Controls.DataSerializations
{
    /// <summary>
    /// A grouping field offered by a browser: Name is the key kept in saved selections, mlCode the
    /// localization key of its caption, GroupCollection the names of the groups it belongs to.
    /// </summary>
    public class Field
    {
        public string Name;
        public string mlCode;
        public string Caption;
        public List<string> GroupCollection;
        public List<FieldOrderParameter> fieldOrderIndex;
    }
}

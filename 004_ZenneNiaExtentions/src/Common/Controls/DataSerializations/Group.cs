namespace ZenneNia.Extentions.Common.Controls.DataSerializations
{
    /// <summary>
    /// A group of grouping fields; Name is the key the fields' GroupCollection refer to.
    /// </summary>
    public class Group
    {
        public string Name;
        public string mlCode;
    }
}

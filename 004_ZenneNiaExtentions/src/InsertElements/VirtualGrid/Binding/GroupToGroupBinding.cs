namespace ZenneNia.Extentions.InsertElements.VirtualGrid.Binding
{
    /// <summary>Which side of a binding follows the other.</summary>
    public enum GroupToGroupBindingType
    {
        /// <summary>Kept on the placed objects: they follow the placeholder grid named.</summary>
        ObjectToPalceHolder,
        /// <summary>Kept on the placeholder grid: the objects' group named follows it.</summary>
        PlaceHolderToObject
    }

    /// <summary>
    /// A group bound to another group (by its id), kept with the grouping data of each member
    /// (XML), so that the bound group is brought along when the grid changes.
    /// </summary>
    public class GroupToGroupBinding
    {
        public GroupToGroupBindingType BindingType { get; set; }
        /// <summary>The id of the group bound to.</summary>
        public string BindsToGroup { get; set; }

        public GroupToGroupBinding()
        {
        }

        public GroupToGroupBinding(GroupToGroupBindingType bindingType, string bindsToGroup)
        {
            BindingType = bindingType;
            BindsToGroup = bindsToGroup;
        }
    }
}

using System.Collections.Generic;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.InsertElements.ByCategory.Interfaces
{
    /// <summary>
    /// An insert rule of the family-type browser: placed family types against the related elements
    /// chosen in the other browser.
    /// </summary>
    public interface IRule
    {
        /// <summary>The rule for the type's row (its chosen rule in its additional properties) and the related elements; null when it can't take them.</summary>
        IRule Init(ElementInfoCS elementInfo4Symbol, List<ElementInfoCS> relatedElements);

        /// <summary>Places the elements; false when the rule placed nothing and the run should stop.</summary>
        bool Execute();
    }
}

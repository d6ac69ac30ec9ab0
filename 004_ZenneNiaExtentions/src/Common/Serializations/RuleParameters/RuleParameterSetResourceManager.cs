using System.Resources;

namespace ZenneNia.Extentions.Common.Serializations.RuleParameters
{
    /// <summary>
    /// A named resource table a rule parameter set takes its captions and pictures from.
    /// </summary>
    public class RuleParameterSetResourceManager
    {
        public string Name;
        public ResourceManager ResourceManager;

        public RuleParameterSetResourceManager(string name, ResourceManager resourceManager)
        {
            Name = name;
            ResourceManager = resourceManager;
        }
    }
}

using ZenneNia.Extentions.Common.Persistence;

namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// The openings' records on Project Information (the generic Code/Value store).
    /// </summary>
    public class OpeningsProjectInfoPersistence : ProjectInfoPersistence
    {
    }
}

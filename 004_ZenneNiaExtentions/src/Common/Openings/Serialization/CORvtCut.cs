using System.Collections.Generic;

namespace ZenneNia.Extentions.Common.Openings.Serialization
{
    /// <summary>
    /// The crossings of one interference check.
    /// </summary>
    public class CORvtCut
    {
        public List<PelreLiaElementPair> Elements = new List<PelreLiaElementPair>();
    }
}

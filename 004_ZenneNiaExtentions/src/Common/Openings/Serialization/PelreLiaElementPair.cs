using System.Collections.Generic;
using ZenneNia.Extentions.Common.StorageClasses;

namespace ZenneNia.Extentions.Common.Openings.Serialization
{
    /// <summary>
    /// A crossing of an interference check: the cutting element (Main), the element it cuts
    /// (Linked), and the crossings a joined opening is made of.
    /// </summary>
    public class PelreLiaElementPair
    {
        public PelreLiaCutElement Main = new PelreLiaCutElement();
        public PelreLiaCutElement Linked = new PelreLiaCutElement();
        public List<PelreLiaElementPair> SubOpenings;
        public bool IsIFCElement;
        public string IFC_GUID;
        public InsertElementData IFCElementData;
    }
}

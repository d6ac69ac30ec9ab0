using ZenneNia.Extentions.Common.Controls.DataSerializations;

namespace ZenneNia.Extentions.Common.Controls
{
    /// <summary>
    /// Base of the controllers a browser asks which grouping fields it offers (filter) and which of
    /// them the user chose, in their order (filterSelected); the browser groups its tree by the
    /// chosen fields.
    /// </summary>
    public abstract class BidBrowserControler
    {
        public abstract void GetFilter(out ElementFilter filter, out ElementFilterSelected filterSelected);
    }
}

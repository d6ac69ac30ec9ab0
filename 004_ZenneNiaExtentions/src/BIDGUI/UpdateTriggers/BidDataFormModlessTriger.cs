using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using ZenneNia.Extentions.BIDGUI.Forms;
using ZenneNia.Extentions.BIDGUI.UserControls;
using ZenneNia.Extentions.Common.Controls.Controllers;

namespace ZenneNia.Extentions.BIDGUI.UpdateTriggers
{
    /// <summary>
    /// The model updater of the modeless BID data form. Changes the form makes itself (while its
    /// ExecuteUpdater is off) are left alone; after others' changes, the changed elements' rows are
    /// read anew, new elements of the shown categories are added and deleted ones taken out.
    /// </summary>
    public class BidDataFormModlessTriger : ModifyModlessTriger
    {
        private FormBidData _form;

        public BidDataFormModlessTriger(AddInId addInId)
            : base(addInId)
        {
        }

        public void SetModifyForm(ref FormBidData form)
        {
            _form = form;
        }

        /// <summary>Watches the categories given, else the predefined ones; with neither, nothing.</summary>
        public void RegisterUpdater(BidDataFormModlessTriger trigger, List<Category> categories, HashSet<int> predefinedCategories)
        {
            IEnumerable<int> ids = categories != null ? categories.Select(c => c.Id.IntegerValue) : (IEnumerable<int>)predefinedCategories ?? new int[0];
            trigger.Register(ids);
        }

        public override void Execute(UpdaterData data)
        {
            if (_form == null || _form.IsDisposed || !_form.bidData.ExecuteUpdater)
                return;
            UcBidData bidData = _form.bidData;
            Document document = data.GetDocument();
            List<Element> added = data.GetAddedElementIds().Select(id => document.GetElement(id)).Where(e => e != null).ToList();
            if (added.Count > 0 || data.GetDeletedElementIds().Count > 0)
            {
                List<ElementInfoCS> infos = bidData.BidDataHolder.AllElements;
                infos.AddRange(bidData.BidDataHolder.ConvertElementsToElementInfo(added));
                bidData.BidDataHolder.AllElements = infos;
                bidData.RefreshAllDataByUpdatingInfoAndSavedParameters();
                return;
            }
            List<Element> modified = data.GetModifiedElementIds().Select(id => document.GetElement(id)).Where(e => e != null).ToList();
            bidData.RefreshDataLIGHT(modified, null, false);
        }
    }
}

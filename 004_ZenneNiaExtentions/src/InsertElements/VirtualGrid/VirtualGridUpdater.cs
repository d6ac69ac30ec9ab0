using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.InsertElements.Grouping;
using ZenneNia.Extentions.InsertElements.HiddenGroup;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    /// <summary>
    /// Starts the binding check after the model changes: when a member of a virtual grid is changed
    /// (moved, into another room or space), its grid is refreshed once, as before it is edited
    /// (InsertMehods.UpdateRefreshBeforModifying), and the group bound to it follows.
    /// </summary>
    public class VirtualGridUpdater : IUpdater
    {
        private static readonly Guid UpdaterGuid = new Guid("8C4B2E61-3F0A-4D7B-9E25-6A1C0D8F4B37");
        private readonly UpdaterId _updaterId;
        private bool _running;

        public VirtualGridUpdater(AddInId addInId)
        {
            _updaterId = new UpdaterId(addInId, UpdaterGuid);
        }

        /// <summary>Registers the updater for changes of family instances, unless it is registered.</summary>
        public static void Register(AddInId addInId)
        {
            VirtualGridUpdater updater = new VirtualGridUpdater(addInId);
            if (UpdaterRegistry.IsUpdaterRegistered(updater._updaterId))
                return;
            UpdaterRegistry.RegisterUpdater(updater);
            UpdaterRegistry.AddTrigger(updater._updaterId, new ElementClassFilter(typeof(FamilyInstance)), Element.GetChangeTypeAny());
        }

        public static void Unregister(AddInId addInId)
        {
            UpdaterId id = new UpdaterId(addInId, UpdaterGuid);
            if (UpdaterRegistry.IsUpdaterRegistered(id))
                UpdaterRegistry.UnregisterUpdater(id);
        }

        public void Execute(UpdaterData data)
        {
            // The refresh changes members itself; those changes start nothing more. A grid command
            // running in the shared transaction refreshes and binds its grid itself.
            if (_running || GlobalTransaction.Transaction != null)
                return;
            _running = true;
            try
            {
                Document document = data.GetDocument();
                HashSet<string> refreshed = new HashSet<string>();
                foreach (ElementId id in data.GetModifiedElementIds())
                {
                    FamilyInstance member = document.GetElement(id) as FamilyInstance;
                    if (member != null && refreshed.Add(RvtGroup.GetGroupID(member)) && RvtGroup.GetGroupID(member) != "--INVALID--")
                        InsertMehods.UpdateRefreshBeforModifying(document, member);
                }
            }
            finally
            {
                _running = false;
            }
        }

        public string GetAdditionalInformation()
        {
            return "Keeps virtual grids in their rooms or spaces and the groups bound to them following.";
        }

        public ChangePriority GetChangePriority()
        {
            return ChangePriority.FreeStandingComponents;
        }

        public UpdaterId GetUpdaterId()
        {
            return _updaterId;
        }

        public string GetUpdaterName()
        {
            return "Virtual grids";
        }
    }
}

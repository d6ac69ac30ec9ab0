using System;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Openings
{
    /// <summary>
    /// The updater that keeps the modeless openings browser informed of model changes while it is open.
    /// </summary>
    public static class OpeningModlessTrigger
    {
        public static readonly Guid UpdaterGuid = new Guid("3C8E6F21-9B47-4D1A-A5E2-7F0B3D9C6E58");

        /// <summary>Unregisters the updater of the add-in when it is registered.</summary>
        public static void UnregisterUpdater(AddInId addInId)
        {
            UpdaterId id = new UpdaterId(addInId, UpdaterGuid);
            if (UpdaterRegistry.IsUpdaterRegistered(id))
                UpdaterRegistry.UnregisterUpdater(id);
        }
    }
}

using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace ZenneNia.Extentions.Common.Controls.Controllers
{
    /// <summary>
    /// The model updater of a modeless browser form: registered for the form's categories, it tells
    /// the form of elements added, changed or deleted by others while it is open. One such updater
    /// is registered at a time (registering again replaces it).
    /// </summary>
    public abstract class ModifyModlessTriger : IUpdater
    {
        private static readonly Guid UpdaterGuid = new Guid("5B0E4C1A-8D8F-4C2E-9D61-2F3A7B9C4E10");

        public Document _document;
        public UIApplication _uiApp;

        private readonly UpdaterId _updaterId;

        protected ModifyModlessTriger(AddInId addInId)
        {
            _updaterId = new UpdaterId(addInId, UpdaterGuid);
        }

        /// <summary>Registers the updater with a trigger for additions, deletions and changes of each category's elements.</summary>
        protected void Register(System.Collections.Generic.IEnumerable<int> categoryIds)
        {
            if (UpdaterRegistry.IsUpdaterRegistered(_updaterId))
                UpdaterRegistry.UnregisterUpdater(_updaterId);
            UpdaterRegistry.RegisterUpdater(this);
            foreach (int categoryId in categoryIds)
            {
                ElementCategoryFilter filter = new ElementCategoryFilter(new ElementId(categoryId));
                UpdaterRegistry.AddTrigger(_updaterId, filter, Element.GetChangeTypeAny());
                UpdaterRegistry.AddTrigger(_updaterId, filter, Element.GetChangeTypeElementAddition());
                UpdaterRegistry.AddTrigger(_updaterId, filter, Element.GetChangeTypeElementDeletion());
            }
        }

        public static void UnregisterUpdater(AddInId addInId)
        {
            UpdaterId id = new UpdaterId(addInId, UpdaterGuid);
            if (UpdaterRegistry.IsUpdaterRegistered(id))
                UpdaterRegistry.UnregisterUpdater(id);
        }

        public abstract void Execute(UpdaterData data);

        public string GetAdditionalInformation()
        {
            return "Keeps a modeless browser in step with the model.";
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
            return GetType().Name;
        }
    }
}

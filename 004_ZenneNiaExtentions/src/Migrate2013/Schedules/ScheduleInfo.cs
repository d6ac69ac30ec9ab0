/*
 * Keeps on a schedule, in extensible storage, the UID string of the browser configuration it was
 * made from, and finds the schedule again by that UID. Writing and lookup both go through
 * GetSchema, so the stored field and the search always use the same schema GUID and field name.
 */
using System;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils.ExtensibleStorageUtils;

namespace ZenneNia.Extentions.Migrate2013.Schedules
{
    /// <summary>The UID of the saved browser configuration a schedule was made from, kept on the schedule.</summary>
    public class ScheduleInfo
    {
        /// <summary>
        /// Extensible storage ties stored entities to this GUID, so schedules written under a
        /// different GUID would not be found by the lookup below.
        /// </summary>
        internal static readonly Guid SchemaGuid = new Guid("8C1E6B52-3A57-4B7B-9F0D-6E2C41A9B3D7");
        internal const string FieldName = "ConfigurationUID";

        public string UID { get; private set; }

        public ScheduleInfo(string uid)
        {
            UID = uid;
        }

        internal static Autodesk.Revit.DB.ExtensibleStorage.Schema GetSchema()
        {
            return SchemaUtils.GetOrCreateSchema("ScheduleInfo", SchemaGuid, FieldName, "The browser configuration of a schedule");
        }

        public void PersistOn(ViewSchedule schedule)
        {
            SchemaUtils.SetSchemaEntity(GetSchema(), schedule, FieldName, UID);
        }
    }

    public static class ScheduleInfoDataPersistance
    {
        /// <summary>The schedule made from the configuration of that UID, or null.</summary>
        public static ViewSchedule GetScheduleByExtendedDataScheduleInfo(Document document, string uid)
        {
            // A null, empty or blank uid returns null without scanning any schedule.
            if (string.IsNullOrWhiteSpace(uid))
                return null;
            // Scans every schedule in the document. The first one whose stored value equals uid
            // wins, using ordinal, case-sensitive string equality, so if values are duplicated the
            // collector's order decides.
            foreach (ViewSchedule schedule in new FilteredElementCollector(document).OfClass(typeof(ViewSchedule)))
            {
                if (SchemaUtils.GetEntityValueString(ScheduleInfo.GetSchema(), schedule, ScheduleInfo.FieldName) == uid)
                    return schedule;
            }
            return null;
        }
    }
}

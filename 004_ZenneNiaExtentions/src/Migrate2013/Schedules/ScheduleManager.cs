using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Migrate2013.Schedules
{
    /// <summary>
    /// Schedules of a browser's rows: the grouping fields as sorted and grouped fields (with
    /// headers), and a filter per tree level, equal to the value of that level's parameter on the
    /// element given for it.
    /// </summary>
    public class ScheduleManager
    {
        /// <summary>The fields a schedule of the category (of all categories for an invalid id) can show, read from a schedule that is rolled back.</summary>
        public static IList<SchedulableField> GetCategorySchedulableFields(Document document, ElementId categoryId)
        {
            if (document.IsModifiable)
            {
                using (SubTransaction subTransaction = new SubTransaction(document))
                {
                    subTransaction.Start();
                    IList<SchedulableField> fields = ViewSchedule.CreateSchedule(document, categoryId).Definition.GetSchedulableFields();
                    subTransaction.RollBack();
                    return fields;
                }
            }
            using (Transaction transaction = new Transaction(document, "Schedulable fields"))
            {
                transaction.Start();
                IList<SchedulableField> fields = ViewSchedule.CreateSchedule(document, categoryId).Definition.GetSchedulableFields();
                transaction.RollBack();
                return fields;
            }
        }

        /// <summary>
        /// A schedule of the category named name (a number added when the name is taken); modeless it
        /// is made in a transaction of its own, else in the caller's. fieldParameterIds: further
        /// columns (optional).
        /// </summary>
        public ViewSchedule CreateShedule(Document document, ElementId categoryId, List<ElementId> groupParametersIds, List<ElementAndParameter> filters,
            string name, bool isModeless, List<ElementId> fieldParameterIds)
        {
            Transaction transaction = null;
            if (isModeless || !document.IsModifiable)
            {
                transaction = new Transaction(document, name);
                transaction.Start();
            }
            try
            {
                ViewSchedule schedule = ViewSchedule.CreateSchedule(document, categoryId);
                schedule.Name = GetFreeName(document, name);
                Fill(schedule, groupParametersIds, filters, fieldParameterIds);
                if (transaction != null)
                    transaction.Commit();
                return schedule;
            }
            finally
            {
                if (transaction != null && !transaction.HasEnded())
                    transaction.RollBack();
            }
        }

        /// <summary>Gives the schedule the fields, sort/group fields and filters anew, in the caller's transaction.</summary>
        public void UpdateSchedule(Document document, ElementId categoryId, List<ElementId> groupParametersIds, List<ElementAndParameter> filters,
            ViewSchedule schedule, List<ElementId> fieldParameterIds)
        {
            schedule.Definition.ClearFields();
            Fill(schedule, groupParametersIds, filters, fieldParameterIds);
        }

        private static string GetFreeName(Document document, string name)
        {
            HashSet<string> names = new HashSet<string>(new FilteredElementCollector(document).OfClass(typeof(ViewSchedule)).ToElements().Select(e => e.Name));
            string free = name;
            for (int i = 2; names.Contains(free); i++)
                free = name + " " + i;
            return free;
        }

        private static void Fill(ViewSchedule schedule, List<ElementId> groupParametersIds, List<ElementAndParameter> filters, List<ElementId> fieldParameterIds)
        {
            ScheduleDefinition definition = schedule.Definition;
            IList<SchedulableField> schedulable = definition.GetSchedulableFields();
            Dictionary<int, ScheduleField> fields = new Dictionary<int, ScheduleField>();
            foreach (ElementId id in groupParametersIds ?? new List<ElementId>())
            {
                ScheduleField field = GetField(definition, schedulable, fields, id);
                if (field != null)
                    definition.AddSortGroupField(new ScheduleSortGroupField(field.FieldId) { ShowHeader = true });
            }
            foreach (ElementId id in fieldParameterIds ?? new List<ElementId>())
                GetField(definition, schedulable, fields, id);
            foreach (ElementAndParameter filter in filters ?? new List<ElementAndParameter>())
            {
                ScheduleField field = GetField(definition, schedulable, fields, filter.ParameterId);
                Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(filter.Element, (BuiltInParameter)filter.ParameterId.IntegerValue);
                if (field != null && parameter != null)
                    definition.AddFilter(new ScheduleFilter(field.FieldId, ScheduleFilterType.Equal, ParameterUtils.GetParameterValueString(parameter, true) ?? ""));
            }
        }

        private static ScheduleField GetField(ScheduleDefinition definition, IList<SchedulableField> schedulable, Dictionary<int, ScheduleField> fields, ElementId parameterId)
        {
            ScheduleField field;
            if (fields.TryGetValue(parameterId.IntegerValue, out field))
                return field;
            SchedulableField source = schedulable.FirstOrDefault(f => f.ParameterId.IntegerValue == parameterId.IntegerValue);
            if (source == null)
                return null;
            field = definition.AddField(source);
            fields[parameterId.IntegerValue] = field;
            return field;
        }
    }
}

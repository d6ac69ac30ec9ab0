/*
 * A selection filter that passes a model curve only when its category is in the allowed list and
 * the given SMConfig holds no sort-curve data item for it. The category test compares each allowed
 * BuiltInCategory with the element's category id. The SMConfig lookup runs only when the config is
 * not null. If that lookup throws, the exception is dropped and the curve is still accepted.
 */
using TelveTor.ElementUtils;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Config
{
    public class SMModelCurvesFilter : TelveTor.ElementUtils.SelectionFilter.ElementCategoryFilter
    {
        /// <summary>
        /// Config used to reject curves that already have data. When it is null, the check is
        /// skipped and every matching curve passes.
        /// </summary>
        private SMConfig _smConfig;

        public SMModelCurvesFilter(BuiltInCategory[] allowedCategories, SMConfig smConfig)
            : base(allowedCategories, false)
        {
            _smConfig = smConfig;
        }

        /// <summary>
        /// Every path that does not reach one of the explicit returns of true falls through to
        /// false. Null elements, elements that are not model curves, and elements with no category
        /// are all rejected.
        /// </summary>
        public override bool AllowElement(Element element)
        {
            if (element != null)
            {
                if (element is ModelCurve)
                {
                    var elementType = element as ElementType;
                    if (elementType == null)
                    {
                        if (element.Category != null)
                        {
                            foreach (BuiltInCategory item in _allowedCategories)
                            {
                                // BuiltInCategory values are equal to the integer value of the
                                // category's ElementId, so a cast is enough to compare them.
                                if ((int)item == element.Category.Id.IntegerValue)
                                {
                                    if (!_checkIfElementIsInstance)
                                    {
                                        // Any exception from the config lookup is swallowed, and
                                        // the curve is then accepted by the return below.
                                        try
                                        {
                                            if (_smConfig != null)
                                            {
                                                var item2 = _smConfig.GetPickSortCurvesDataItem(element);
                                                // A non-null item means the config already has sort
                                                // data for this curve, so the curve is rejected.
                                                if (item2 != null) return false;
                                            }
                                        }
                                        catch
                                        {
                                        }

                                        return true;
                                    }

                                    if (_checkIfElementIsInstance && (element is FamilyInstance))
                                    {
                                        return true;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return false;
        }
    }
}

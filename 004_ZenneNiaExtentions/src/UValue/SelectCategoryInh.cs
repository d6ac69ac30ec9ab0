/*
 * Category picker for the U-value browser that fills its category and element lists through
 * Utils.ElementGetter. When PredefinedCategory is set, only that category is fetched and it also
 * becomes the selection. Otherwise all categories are fetched, requested as -1, and sorted by key.
 * A checkbox change refetches and repopulates the list.
 */
using System;
using System.Linq;
using ZenneNia.Extentions.Common;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common.Forms;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.UValue
{
    public class SelectCategoryInh : SelectCategoryModify2, F1Help
    {

        /// <summary>
        /// INVALID means no preset category, and it must be assigned before GetAllCategories runs
        /// to have any effect.
        /// </summary>
        public BuiltInCategory PredefinedCategory = BuiltInCategory.INVALID;

        public SelectCategoryInh(UIApplication uiApp) : base (uiApp)
        {
            this.Load += new EventHandler(SelectCategoryInh_Load);
        }

        private void checkBoxModel_CheckedChanged(object sender, EventArgs e)
        {
            CheckBoxChangedFunction();
        }

        private void CheckBoxChangedFunction()
        {
            // The refetch must finish before PopulateCategoryList reads _categories.
            this.GetAllCategories();
            PopulateCategoryList(_categories);
        }

        void SelectCategoryInh_Load(object sender, EventArgs e)
        {
        }

        public override void GetAllCategories()
        {
            if (PredefinedCategory != BuiltInCategory.INVALID)
            {
                Utils.ElementGetter elemGetter = new Utils.ElementGetter(_uiApp, false);
                elemGetter.GetAllCategoriesAndElements((int)this.PredefinedCategory);
                _categories = elemGetter.ModelCategories;
                // SelectedCategories is given the same dictionary as _categories, so the single
                // preset category starts out selected.
                this.SelectedCategories = _categories;
                this.Elements = elemGetter.ModelElements;
            }
            else
            {
                Utils.ElementGetter elemGetter = new Utils.ElementGetter(_uiApp, false);
                elemGetter.GetAllCategoriesAndElements(-1);
                _categories = elemGetter.ModelCategories;
                this.Elements = elemGetter.ModelElements;

                // ordinary behavior
                if (_categories != null && _categories.Count > 0)
                    this._categories = _categories.OrderBy(kv => kv.Key).ToDictionary(k => k.Key, k => k.Value);
            }
        }

        #region Help
        public void OpenHelp(object sender, System.Windows.Forms.HelpEventArgs hlpevent)
        {
            ConfigAppDomain.ShowHelp();
        }
        #endregion Help
    }
}

/*
 * Builds the element filter for the quantity analysis grid from a parameter list stored as XML,
 * and keeps track of which fields are selected for grouping. GetFilter loads the stored parameter
 * list, or writes a Category/Family/Type default when none is stored. It then turns each parameter
 * except the quantity parameter into a filter field, and finally reads the saved selection or
 * writes a default one. SerializeSelected runs that same path on a fresh controller and then
 * overwrites the selection with the fields the caller passes in. DeleteFile removes the stored
 * parameter list, so the next GetFilter call rebuilds the defaults.
 */
using System;
using System.Collections.Generic;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.Utilities;
using TelveTor.ElementExtentions;
using TelveTor.Global;
using Autodesk.Revit.DB;
using ElementFilter = ZenneNia.Extentions.Common.Controls.DataSerializations.ElementFilter;

namespace ZenneNia.Extentions.BID.AnalyzeQuantities
{
    public class ElementInfoControlerAQ1 : ElementInfoControler
    {
        public static string ParametersFileName = "ElementInfoControlerAQ1_SelectedParameters.xml";
        /// <summary>
        /// Filled as a side effect of every GetFilter call; the three-argument overload hands it
        /// back to its caller.
        /// </summary>
        List<ParameterInfo> _listParameters = null;
        public void GetFilter(out ElementFilter filter, out ElementFilterSelected filterSelected, out List<ParameterInfo> listParameters)
        {
            // This call must run first, because it is what fills _listParameters before the field
            // is read on the next line.
            GetFilter(out filter, out filterSelected);
            listParameters = _listParameters;
        }

        public override void GetFilter(out ElementFilter filter, out ElementFilterSelected filterSelected)
        {
            filter = new ElementFilter { Fields = new List<Field>() };
            filter.SerializationName = "_ElementInfoControlerAQ1.xml";

            filterSelected = null;

            // When no stored list exists, this call also creates and saves a default selection,
            // which leaves filterSelected non-null so the deserialization below is skipped.
            _listParameters = GetSelectedParameters(ref filter, ref filterSelected);

            foreach (ParameterInfo item in _listParameters)
            {
                bool include = true;
                // The quantity parameter stays in the returned parameter list but is never offered
                // as a filter field.
                if (item.Name == GlobalConstants.ParameterName_res_Quantity)
                {
                    include = false;
                }
                if (include)
                {
                    Field field = new Field();
                    field.Name = item.Name;
                    field.mlCode = item.mlCode;
                    filter.Fields.Add(field);
                }
            }

            if (filterSelected == null)
            {
                filterSelected = filter.DeserializeSelected();
                if (filterSelected == null)
                {
                    SetDefaultFilterSelected(ref filter, ref filterSelected);
                }
            }
        }

        public static void SerializeSelected(List<string> groupingFields)
        {
            ElementInfoControlerAQ1 controller = new ElementInfoControlerAQ1();
            ElementFilter filter = null;
            ElementFilterSelected filterSelected = null;
            controller.GetFilter(out filter, out filterSelected);

            // Replaces the whole field list rather than merging; for example, passing ["Level"]
            // drops any earlier Category/Family/Type grouping.
            if (filterSelected == null) { filterSelected = new ElementFilterSelected(); }
            filterSelected.Fields = groupingFields;

            filter.SerializeSelected(filterSelected);
        }


        public void DeleteFile()
        {
            ApplicationData.DeleteFile(ParametersFileName);
        }

        /// <summary>
        /// Returns the stored list only when it holds at least one entry; a missing or empty file
        /// falls back to three defaults, which are saved at once so later calls read them back.
        /// </summary>
        private List<ParameterInfo> GetSelectedParameters(ref ElementFilter filter, ref ElementFilterSelected filterSelected)
        {
            List<ParameterInfo> selectedParameters = (List<ParameterInfo>)ApplicationData.DeserializeXml(typeof(List<ParameterInfo>), ParametersFileName);
            if (selectedParameters != null && selectedParameters.Count > 0)
            {
                return selectedParameters;
            }

            selectedParameters = new List<ParameterInfo>();
            selectedParameters.Add(new ParameterInfo("Category", StorageType.String, "globalCaptionCategory"));
            selectedParameters.Add(new ParameterInfo("Family", StorageType.String, "globalCaptionFamily"));
            selectedParameters.Add(ParameterInfo.GetTypeParameterInfo());

            SaveSelectedParameters(selectedParameters);

            SetDefaultFilterSelected(ref filter, ref filterSelected);

            return selectedParameters;
        }

        private void SaveSelectedParameters(List<ParameterInfo> selectedParameters)
        {
            ApplicationData.SerializeXml(selectedParameters, ParametersFileName);
        }

        private void SetDefaultFilterSelected(ref ElementFilter filter, ref ElementFilterSelected filterSelected)
        {
            filterSelected = new ElementFilterSelected();
            filterSelected.Fields = new List<string>();
            // Category and Family match the names of two of the default parameters built in
            // GetSelectedParameters.
            filterSelected.Fields.Add("Category");
            filterSelected.Fields.Add("Family");
            filterSelected.Fields.Add("Type");

            filter.SerializeSelected(filterSelected);
        }
    }
}

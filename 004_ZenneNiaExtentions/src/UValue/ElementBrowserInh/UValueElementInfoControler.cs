/*
 * Builds the grouping choices for the U-value element browser: two groups, Architectural and
 * Structural, and five fields (Document, Level, Category, Family, Type), each listed in both
 * groups. It then asks the filter for the previously chosen selection. If that yields nothing or
 * throws, it creates a default of Category, Family and Type and hands it to the filter to store.
 * Results come back only through the two out parameters.
 */
using System;
using System.Collections.Generic;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DataSerializations;

namespace ZenneNia.Extentions.UValue.ElementBrowserInh
{
    public class UValueElementInfoControler : ElementInfoControler
    {
        public override void GetFilter(out ElementFilter filter, out ElementFilterSelected filterSelected)
        {
            // Both outputs start as null so they are assigned on every path, including when the
            // outer catch swallows an exception; callers must null-check them.
            filter = null;
            filterSelected = null;
            try
            {
                ElementFilter ef = new ElementFilter();
                ef.Fields = new List<Field>();
                ef.Groups = new List<Group>();
                // Set before the selection is read or written below, and both of those calls are
                // made on this same filter object.
                ef.SerializationName = "_ElementInfoData.xml";
                Group groupArchitectural = new Group();
                groupArchitectural.Name = "Architectural";
                groupArchitectural.mlCode = "globalCaptionArchitectural";
                ef.Groups.Add(groupArchitectural);
                Group groupStructural = new Group();
                groupStructural.Name = "Structural";
                groupStructural.mlCode = "globalCaptionStructural";
                ef.Groups.Add(groupStructural);
                // Document and Level, as the base controller defines them: the grouping dialog
                // (ElementFilterControlModify2) always lists these two first.
                Field fieldDocument = new Field();
                fieldDocument.Name = "Document";
                fieldDocument.mlCode = "globalCaptionDocument";
                fieldDocument.GroupCollection = new List<string>();
                // Group membership is recorded by the group's Name string, so changing a group's
                // Name after this point would not update these entries.
                fieldDocument.GroupCollection.Add(groupArchitectural.Name);
                fieldDocument.GroupCollection.Add(groupStructural.Name);
                ef.Fields.Add(fieldDocument);
                Field fieldLevel = new Field();
                fieldLevel.Name = "Level";
                fieldLevel.mlCode = "globalCaptionLevel";
                fieldLevel.GroupCollection = new List<string>();
                fieldLevel.GroupCollection.Add(groupArchitectural.Name);
                fieldLevel.GroupCollection.Add(groupStructural.Name);
                ef.Fields.Add(fieldLevel);
                Field fieldCategory = new Field();
                fieldCategory.Name = "Category";
                fieldCategory.mlCode = "globalCaptionCategory";
                fieldCategory.GroupCollection = new List<string>();
                fieldCategory.GroupCollection.Add(groupArchitectural.Name);
                fieldCategory.GroupCollection.Add(groupStructural.Name);
                ef.Fields.Add(fieldCategory);
                Field fieldFamily = new Field();
                fieldFamily.Name = "Family";
                fieldFamily.mlCode = "globalCaptionFamily";
                fieldFamily.GroupCollection = new List<string>();
                fieldFamily.GroupCollection.Add(groupArchitectural.Name);
                fieldFamily.GroupCollection.Add(groupStructural.Name);
                ef.Fields.Add(fieldFamily);
                Field fieldType = new Field();
                fieldType.Name = "Type";
                fieldType.mlCode = "globalCaptionType";
                fieldType.GroupCollection = new List<string>();
                fieldType.GroupCollection.Add(groupArchitectural.Name);
                fieldType.GroupCollection.Add(groupStructural.Name);
                ef.Fields.Add(fieldType);
                // The filter is published before the selection is handled, so a failure later in
                // the method still returns the full field and group definition.
                filter = ef;
                try
                {
                    // Any exception while reading the saved selection is treated the same as
                    // having no saved selection.
                    filterSelected = filter.DeserializeSelected();
                }
                catch
                {
                    filterSelected = null;
                }
                // Default when nothing was restored: no groups, and fields Category, Family and
                // Type in that order; Document and Level are offered but not preselected.
                if (filterSelected == null)
                {
                    filterSelected = new ElementFilterSelected();
                    filterSelected.Fields = new List<string>();
                    filterSelected.Groups = new List<string>();
                    filterSelected.Fields.Add(fieldCategory.Name);
                    filterSelected.Fields.Add(fieldFamily.Name);
                    filterSelected.Fields.Add(fieldType.Name);
                    // The default is written back at once. If this write throws, the outer catch
                    // ends the method with filter set and filterSelected still holding the unsaved
                    // default.
                    filter.SerializeSelected(filterSelected);
                }
            }
            catch { }
        }
    }
}

/*
 * Provides a WinForms control with two checkbox lists: the upper one holds the fields of an
 * ElementFilter and the lower one its groups, so the user can pick fields, their order and the
 * groups they come from. Init adjusts the caller's ElementFilterSelected (Common group, Level
 * field) and remembers its lists. It then builds the rows from saved positions (FromXml), from a
 * saved list of all fields (FromXmlOld), or from the selected groups. Checking a group copies the
 * checked rows into _filterSelected and then removes that group's field rows or inserts them next
 * to an anchor row that depends on which other groups are checked. While _isLoaded is true, Common
 * cannot be unchecked and a Level row is checked when no other field would stay checked. OK passes
 * both lists to the filter for serialization, and OK and Cancel both put back the Fields and
 * Groups lists that Init remembered.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Tallenex.Mui;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using TelveTor.Global;

namespace ZenneNia.Extentions.Common.Controls
{
  public class ElementFilterControlModify2 : UserControl
  {
    bool _sys = true;

    /// <summary>
    /// Source of every Field and Group definition; Init sets it, and all lookups and serialization
    /// calls go through it.
    /// </summary>
    ElementFilter _filter;
    /// <summary>
    /// Current selection: Fields holds checked field names and Groups holds checked group names.
    /// RefreshFieldData replaces both lists as the user checks groups, and OK and Cancel restore
    /// the references saved by Init.
    /// </summary>
    public ElementFilterSelected _filterSelected;
    /// <summary>
    /// Init resets this to false; the group and field check handlers below change nothing while it
    /// is false.
    /// </summary>
    public bool _isLoaded;

    /// <summary>
    /// Returns the same object that Init received, with whatever lists RefreshFieldData or
    /// OK/Cancel last assigned to it.
    /// </summary>
    public ElementFilterSelected GetElementFilterSelected
    {
      get { return _filterSelected; }
    }

    /// <summary>
    /// Update Common=true
    /// </summary>
    public void RemoveFormListView(ElementFilter filter, string group, string groupName)
    {
      // Removes every field row whose Tag equals the name of any field listed under the group. A
      // field that belongs to several groups is removed even if another checked group still
      // contains it. The groupName argument is not read.
      foreach (var it in filter.Fields)
      {
        if (it.GroupCollection.Any(x => x == group))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            if (item.Tag.ToString() == it.Name)
            {
              this.listViewFields.Items.Remove(item);
            }
          }
        }
      }
    }

    public void RemoveFormListViewByViewIfChecked(ElementFilter filter, string group, string groupName)
    {
      // Runs only when group equals the localized caption for groupName. Rows are matched on their
      // display Text, not on their Tag.
      if (@group == Localization.GetString(groupName))
      {
        foreach (var it in filter.Fields)
        {
          if (it.GroupCollection.Any(x => x == Localization.GetString(groupName)))
          {
            foreach (ListViewItem item in this.listViewFields.Items)
            {
              if (item.Text == it.Name)
              {
                this.listViewFields.Items.Remove(item);
              }
            }
          }
        }
      }
    }

    private void InsertIntoListView(string group, ElementFilter filter, ElementFilterSelected filterSelected)
    {
      // With no groups selected, every field of the filter is appended and the selected ones are
      // checked, with no anchor logic.
      if (filterSelected.Groups.Count == 0)
      {
        foreach (Field it in filter.Fields)
        {
          AddNewField(it, false);
        }
        SelectSelected(filterSelected);
        return;
      }


      // Common fields are placed after an anchor row of another checked group. Architectural is
      // tested first, then Mechanical, then Host, so with several checked the first match wins. If
      // the anchor row is missing, no Common fields except Document and Level are added.
      if (@group == "Common")
      {
        // Only the first match of each list is used. Document and Level are skipped by
        // InsertInListViewAfterIndex and are placed at the top separately below.
        List<Field> docF = filter.Fields.Where(x => x.Name == "Document").ToList();
        List<Field> levelF = filter.Fields.Where(x => x.Name == "Level").ToList();

        if (filterSelected.Groups.Any(x => x == "Architectural"))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            if (item.Tag.ToString() == "Room Number")
            {
              InsertInListViewAfterIndex(listViewFields, item.Index, @group, filter);
              break;
            }
          }
          if (docF != null && docF.Count > 0)
          {
            Field fld = docF[0];
            ListViewItem newField = new ListViewItem();

            // Same caption rule as AddNewField: Caption if set, otherwise the localized mlCode
            // with Name as fallback, otherwise Name.
            string text = fld.Name;
            if (!string.IsNullOrEmpty(fld.Caption))
            {
              text = fld.Caption;
            }
            else if (!string.IsNullOrEmpty(fld.mlCode))
            {
              text = Localization.GetString(fld.mlCode, fld.Name);
            }

            newField.Text = text;
            newField.Tag = fld.Name;
            newField.Checked = false;
            // Document goes to row 0 and then Level to row 1, so both end up at the top even after
            // the group fields have been inserted. No duplicate check is made here.
            this.listViewFields.Items.Insert(0, newField);
          }

          if (levelF != null && levelF.Count > 0)
          {
            Field fld = levelF[0];
            ListViewItem newField = new ListViewItem();

            string text = fld.Name;
            if (!string.IsNullOrEmpty(fld.Caption))
            {
              text = fld.Caption;
            }
            else if (!string.IsNullOrEmpty(fld.mlCode))
            {
              text = Localization.GetString(fld.mlCode, fld.Name);
            }

            newField.Text = text;
            newField.Tag = fld.Name;
            newField.Checked = false;
            this.listViewFields.Items.Insert(1, newField);
          }
        }
        else if (filterSelected.Groups.Any(x => x == "Mechanical"))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            if (item.Tag.ToString() == "Space Number")
            {
              InsertInListViewAfterIndex(listViewFields, item.Index, @group, filter);
              break;
            }
          }

          if (docF != null && docF.Count > 0)
          {
            Field fld = docF[0];
            ListViewItem newField = new ListViewItem();

            string text = fld.Name;
            if (!string.IsNullOrEmpty(fld.Caption))
            {
              text = fld.Caption;
            }
            else if (!string.IsNullOrEmpty(fld.mlCode))
            {
              text = Localization.GetString(fld.mlCode, fld.Name);
            }

            newField.Text = text;
            newField.Tag = fld.Name;
            newField.Checked = false;
            this.listViewFields.Items.Insert(0, newField);
          }

          if (levelF != null && levelF.Count > 0)
          {
            Field fld = levelF[0];
            ListViewItem newField = new ListViewItem();

            string text = fld.Name;
            if (!string.IsNullOrEmpty(fld.Caption))
            {
              text = fld.Caption;
            }
            else if (!string.IsNullOrEmpty(fld.mlCode))
            {
              text = Localization.GetString(fld.mlCode, fld.Name);
            }

            newField.Text = text;
            newField.Tag = fld.Name;
            newField.Checked = false;
            this.listViewFields.Items.Insert(1, newField);
          }
        }
        else if (filterSelected.Groups.Any(x => x == "Host"))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            if (item.Tag.ToString() == "Host ID")
            {
              InsertInListViewAfterIndex(listViewFields, item.Index, @group, filter);
              break;
            }
          }
          if (docF != null && docF.Count > 0)
          {
            Field fld = docF[0];
            ListViewItem newField = new ListViewItem();

            string text = fld.Name;
            if (!string.IsNullOrEmpty(fld.Caption))
            {
              text = fld.Caption;
            }
            else if (!string.IsNullOrEmpty(fld.mlCode))
            {
              text = Localization.GetString(fld.mlCode, fld.Name);
            }

            newField.Text = text;
            newField.Tag = fld.Name;
            newField.Checked = false;
            this.listViewFields.Items.Insert(0, newField);
          }

          if (levelF != null && levelF.Count > 0)
          {
            Field fld = levelF[0];
            ListViewItem newField = new ListViewItem();

            string text = fld.Name;
            if (!string.IsNullOrEmpty(fld.Caption))
            {
              text = fld.Caption;
            }
            else if (!string.IsNullOrEmpty(fld.mlCode))
            {
              text = Localization.GetString(fld.mlCode, fld.Name);
            }

            newField.Text = text;
            newField.Tag = fld.Name;
            newField.Checked = false;
            this.listViewFields.Items.Insert(1, newField);
          }
        }
        else
        {
          // The loop only tests whether the group has any field; the whole group is then inserted
          // once, from row 0 (index -1 becomes 0).
          foreach (Field it in filter.Fields)
          {
            if (it.GroupCollection.Any(x => x == @group))
            {
              InsertInListViewAfterIndex(listViewFields, -1, @group, filter);
              break;
            }
          }
          if (docF != null && docF.Count > 0)
          {
            Field fld = docF[0];
            ListViewItem newField = new ListViewItem();

            string text = fld.Name;
            if (!string.IsNullOrEmpty(fld.Caption))
            {
              text = fld.Caption;
            }
            else if (!string.IsNullOrEmpty(fld.mlCode))
            {
              text = Localization.GetString(fld.mlCode, fld.Name);
            }

            newField.Text = text;
            newField.Tag = fld.Name;
            newField.Checked = false;
            this.listViewFields.Items.Insert(0, newField);
          }

          if (levelF != null && levelF.Count > 0)
          {
            Field fld = levelF[0];
            ListViewItem newField = new ListViewItem();

            string text = fld.Name;
            if (!string.IsNullOrEmpty(fld.Caption))
            {
              text = fld.Caption;
            }
            else if (!string.IsNullOrEmpty(fld.mlCode))
            {
              text = Localization.GetString(fld.mlCode, fld.Name);
            }

            newField.Text = text;
            newField.Tag = fld.Name;
            newField.Checked = false;
            this.listViewFields.Items.Insert(1, newField);
          }
        }
      }
      else if (@group == "Mechanical")
      {
        // Mechanical fields follow the Level row when Common is checked, the Department row when
        // Architectural is checked, and otherwise start at the top.
        if (filterSelected.Groups.Any(x => x == "Common"))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            if (item.Tag.ToString() == "Level")
            {
              InsertInListViewAfterIndex(listViewFields, item.Index, @group, filter);
              break;
            }
          }
        }
        else if (filterSelected.Groups.Any(x => x == "Architectural"))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            if (item.Tag.ToString() == "Department")
            {
              InsertInListViewAfterIndex(listViewFields, item.Index, @group, filter);
              break;
            }
          }
        }
        else
        {
          foreach (Field it in filter.Fields)
          {
            if (it.GroupCollection.Any(x => x == @group))
            {
              InsertInListViewAfterIndex(listViewFields, -1, @group, filter);
              break;
            }
          }
        }
      }
      else if (@group == "Architectural")
      {
        // Architectural fields follow Space Number when Mechanical is checked, and Level when
        // Common is checked; Mechanical is tested first.
        if (filterSelected.Groups.Any(x => x == "Mechanical"))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            if (item.Tag.ToString() == "Space Number")
            {
              InsertInListViewAfterIndex(listViewFields, item.Index, @group, filter);
              break;
            }
          }
        }
        else if (filterSelected.Groups.Any(x => x == "Common"))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            // A row with a null Tag throws on ToString; the empty catch skips that row and the
            // search goes on.
            try
            {
              if (item.Tag.ToString() == "Level")
              {
                InsertInListViewAfterIndex(listViewFields, item.Index, @group, filter);
                break;
              }
            }
            catch
            {
            }
          }
        }
        else
        {
          foreach (Field it in filter.Fields)
          {
            if (it.GroupCollection.Any(x => x == @group))
            {
              InsertInListViewAfterIndex(listViewFields, -1, @group, filter);
              break;
            }
          }
        }
      }
      else if (@group == "Host")
      {
        // Host fields go after Level (Common), then System Type (Mechanical), then Department
        // (Architectural), in that order of precedence.
        if (filterSelected.Groups.Any(x => x == "Common"))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            if (item.Tag.ToString() == "Level")
            {
              InsertInListViewAfterIndex(listViewFields, item.Index, @group, filter);
              break;
            }
          }
        }
        else if (filterSelected.Groups.Any(x => x == "Mechanical"))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            if (item.Tag.ToString() == "System Type")
            {
              InsertInListViewAfterIndex(listViewFields, item.Index, @group, filter);
              break;
            }
          }
        }
        else if (filterSelected.Groups.Any(x => x == "Architectural"))
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            if (item.Tag.ToString() == "Department")
            {
              InsertInListViewAfterIndex(listViewFields, item.Index, @group, filter);
              break;
            }
          }
        }
        else
        {
          foreach (Field it in filter.Fields)
          {
            if (it.GroupCollection.Any(x => x == @group))
            {
              InsertInListViewAfterIndex(listViewFields, -1, @group, filter);
              break;
            }
          }
        }
      }
      else
      {
        // Any other group (Costs, Assembly, Selected Parameters and so on) is appended at the end
        // through AddNewField, leaving out the quantity parameter named in GlobalConstants.
        foreach (Field f in filter.Fields)
        {
          if (f.GroupCollection.Any(x => x == @group))
          {
            if (f.Name != GlobalConstants.ParameterName_res_Quantity)
            {
              AddNewField(f, false);
            }
          }
        }
      }

      // Checks the rows whose Tag appears in filterSelected.Fields; rows that are not listed keep
      // their current check state.
      SelectSelected(filterSelected);
    }


    /// <summary>
    /// Выбираем выделеные в listViewFields
    /// </summary>
    private void SelectSelected(ElementFilterSelected filterSelected)
    {
      // Matches on Tag, which holds the field name, so translated captions do not affect the
      // match.
      foreach (ListViewItem it in this.listViewFields.Items)
      {
        if (filterSelected.Fields.Any(x => x == it.Tag.ToString()))
        {
          it.Checked = true;
        }
      }
    }

    /// <summary>
    /// Inserts the group's fields, except Level and Document, in filter order directly after index.
    /// For example, with index 4 the first field goes to row 5 and the next to row 6, because index
    /// is pre-incremented for each insert. With -1 the fields fill rows 0, 1, 2 and so on. There is
    /// no duplicate check.
    /// </summary>
    private void InsertInListViewAfterIndex(ListView listViewFields, int index, string groupName, ElementFilter filter)
    {
      foreach (Field it in filter.Fields)
      {
        if (it.GroupCollection.Any(x => x == groupName) && it.Name != "Level" && it.Name != "Document")
        {
          ListViewItem newField = new ListViewItem();
          string text = it.Name;
          if (!string.IsNullOrEmpty(it.Caption))
          {
            text = it.Caption;
          }
          else if (!string.IsNullOrEmpty(it.mlCode))
          {
            text = Localization.GetString(it.mlCode, it.Name);
          }
          newField.Text = text;
          newField.Tag = it.Name;
          newField.Checked = false;
          // Inserting into this.listViewFields; the listViewFields parameter is the same control
          // when called from this class.
          this.listViewFields.Items.Insert(++index, newField);
          AutoResizeColumns();
        }
      }
    }

    /// <summary>
    /// Handles one group row being checked or unchecked. RefreshFieldData calls it after it has
    /// rebuilt filterSelected.Groups from the checked group rows, so the counts below already
    /// include or exclude this group.
    /// </summary>
    public void FillFieldsListView(ElementFilter filter, ElementFilterSelected filterSelected, ListViewItem selectedGroupItem)
    {
      string group = selectedGroupItem.Tag.ToString();
      bool check = selectedGroupItem.Checked;
      if (filterSelected.Groups.Count == 0)
      {
        this.listViewFields.Items.Clear();
        foreach (Field it in filter.Fields)
        {
          AddNewField(it, false);
        }
        SelectSelected(filterSelected);
        return;
      }

      // An unchecked group has its field rows removed; only the eight group names listed below are
      // handled.
      if (check == false) // Delete
      {
        if (group == "Common")
        {
          RemoveFormListView(filter, group, "globalCaptionCommon");
        }

        if (group == "Mechanical")
        {
          RemoveFormListView(filter, group, "globalCaptionMechanical");
        }

        if (group == "Architectural")
        {
          RemoveFormListView(filter, group, "globalCaptionArchitectural");
        }

        if (group == "Host")
        {
          RemoveFormListView(filter, group, "globalCaptionHost");
        }

        if (group == "Costs")
        {
          RemoveFormListView(filter, group, "globalCaptionCosts");
        }

        if (group == "Selected Parameters")
        {
          RemoveFormListView(filter, group, "globalCaptionSelectedParemeters");
        }

        if (group == "Child")
        {
          RemoveFormListView(filter, group, "globalCaptionChild");
        }

        if (group == "Assembly")
        {
          RemoveFormListView(filter, group, "globalCaptionAssembly");
        }
      }
      else // Insert
      {
        // A count of 1 means the group just checked is the only one, so the list is cleared and
        // rebuilt from that group alone.
        if (filterSelected.Groups.Count == 1)
        {
          this.listViewFields.Items.Clear();
        }
        if (filterSelected.Groups.Count == 0)
        {
          this.listViewFields.Items.Clear();
        }

        InsertIntoListView(group, filter, filterSelected);
      }
    }

    /// <summary>
    /// Builds the field rows in a fixed group order, not in the order of filterSelected.Groups.
    /// AddFieldEPP2 skips names that are already present, so a field in several groups appears
    /// once. Check state comes from _filterSelected, which Init sets to the same object as
    /// filterSelected.
    /// </summary>
    public virtual void FillFieldsListView(ElementFilter filter, ElementFilterSelected filterSelected)
    {
      // Добавляет элементы в listViewFields (чекбоксы)
      if (filterSelected.Groups.Any(x => x == "Common"))
      {
        // Add Level and Document
        Field levelField = filter.GetField("Level");
        Field docField = filter.GetField("Document");
        // Document and Level are added first so that they head the list when Common is selected.
        AddFieldEPP2(docField); //doc field
        AddFieldEPP2(levelField);

        if (filterSelected.Groups.Any(x => x == "Mechanical"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Mechanical"))
            {
              AddFieldEPP2(field);
            }
          }
        }
        if (filterSelected.Groups.Any(x => x == "Architectural"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Architectural"))
            {
              AddFieldEPP2(field);
            }
          }
        }
        if (filterSelected.Groups.Any(x => x == "Common"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Common"))
            {
              if (field.Name != "Level" || field.Name != "Document")
              {
                AddFieldEPP2(field);
                // Host fields are added right after the Common field named Id, so in this branch
                // they appear only when the Common group contains an Id field.
                if (field.Name == "Id")
                {
                  if (filterSelected.Groups.Any(x => x == "Host"))
                  {
                    if (filterSelected.Groups.Any(x => x == "Host"))
                    {
                      foreach (Field field2 in filter.Fields)
                      {
                        if (field2.GroupCollection.Any(x => x == "Host"))
                        {
                          AddFieldEPP2(field2);
                        }
                      }
                    }
                  }
                }
              }
            }
          }
        }

        if (filterSelected.Groups.Any(x => x == "Costs"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Costs"))
            {
              AddFieldEPP2(field);
            }
          }
        }

        if (filterSelected.Groups.Any(x => x == "Selected Parameters"))
        {
          foreach (Field field in filter.Fields)
          {
            // Quantity and the quantity constant are left out of Selected Parameters; the name
            // test sits inside the Any lambda but has the same effect as testing outside it.
            if (field.GroupCollection.Any(x => x == "Selected Parameters" && field.Name != "Quantity" && field.Name != GlobalConstants.ParameterName_res_Quantity))
            {
              AddFieldEPP2(field);
            }
          }
        }



        if (filterSelected.Groups.Any(x => x == "Assembly"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Assembly"))
            {
              AddFieldEPP2(field);
            }
          }
        }
      }
      else
      {
        // Without Common, each selected group is added in the order Mechanical, Architectural,
        // Host, Costs, Selected Parameters, Assembly.
        if (filterSelected.Groups.Any(x => x == "Mechanical"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Mechanical"))
            {
              AddFieldEPP2(field);
            }
          }
        }

        if (filterSelected.Groups.Any(x => x == "Architectural"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Architectural"))
            {
              AddFieldEPP2(field);
            }
          }
        }


        if (filterSelected.Groups.Any(x => x == "Host"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Host"))
            {
              AddFieldEPP2(field);
            }
          }
        }

        if (filterSelected.Groups.Any(x => x == "Costs"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Costs"))
            {
              AddFieldEPP2(field);
            }
          }
        }

        if (filterSelected.Groups.Any(x => x == "Selected Parameters"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Selected Parameters" && field.Name != "Quantity" && field.Name != GlobalConstants.ParameterName_res_Quantity))
            {
              AddFieldEPP2(field);
            }
          }
        }

        if (filterSelected.Groups.Any(x => x == "Assembly"))
        {
          foreach (Field field in filter.Fields)
          {
            if (field.GroupCollection.Any(x => x == "Assembly"))
            {
              AddFieldEPP2(field);
            }
          }
        }
      }
    }

    /// <summary>
    /// Uses only the first element of the list, so the list must hold at least one item. Otherwise
    /// it behaves like AddFieldEPP2.
    /// </summary>
    public void AddFieldEPP(List<Field> document)
    {
      if (document != null)
      {
        Field field = document[0];
        if (_filterSelected.Fields.Any(x => x == field.Name) && !ContainsField(field.Name))
        {
          AddNewField(field, true);
        }
        if (!ContainsField(field.Name))
        {
          AddNewField(field, false);
        }
      }
    }

    /// <summary>
    /// Adds a row for the field at most once, matched by Tag. The first test adds it checked when
    /// its name is in _filterSelected.Fields. The second test then adds it unchecked only if it is
    /// still missing.
    /// </summary>
    public virtual void AddFieldEPP2(Field field)
    {
      if (_filterSelected.Fields.Any(x => x == field.Name) && !ContainsField(field.Name))
      {
        AddNewField(field, true);
      }
      if (!ContainsField(field.Name))
      {
        AddNewField(field, false);
      }
    }

    /// <summary>
    /// If Groups is null or lacks Common, Groups is replaced by a new list holding only Common,
    /// which drops any other groups. In every case Level is put into Fields when Fields is null or
    /// empty.
    /// </summary>
    private void EnforceCommonGroup(ElementFilterSelected selectedFilter)
    {
      if (selectedFilter.Groups != null)
      {
        bool common = false;
        foreach (string it in selectedFilter.Groups)
        {
          if (!string.IsNullOrWhiteSpace(it) && it == "Common")
          {
            // Фиксируем что есть группа Common
            AddLevelField(selectedFilter);
            common = true;
          }
        }
        if (!common)
        {
          // Добавляем группу Common и Level
          selectedFilter.Groups = new List<string>() { "Common" };
          AddLevelField(selectedFilter);
        }
      }
      else
      {
        // Добавляем группу Common и Level
        selectedFilter.Groups = new List<string>() { "Common" };
        AddLevelField(selectedFilter);
      }
    }

    /// <summary>
    /// Level is added only to an empty or null Fields list, so calling this once per Common entry
    /// cannot add it twice.
    /// </summary>
    private static void AddLevelField(ElementFilterSelected selectedFilter)
    {
      if (selectedFilter.Fields != null)
      {
        if (selectedFilter.Fields.Count == 0)  // Поле Level
        {
          selectedFilter.Fields.Add("Level");
        }
      }
      else
      {
        selectedFilter.Fields = new List<string>() { "Level" };
      }
    }

    /// <summary>
    /// Runs EnforceCommonGroup before the lists are saved, so the saved originals already contain
    /// Common and Level. The saved values are list references, and RefreshFieldData later assigns
    /// new lists rather than changing these.
    /// </summary>
    public void Init(ElementFilter filter, ElementFilterSelected filterSelected)
    {
      EnforceCommonGroup(filterSelected);
      // Handlers stay inactive while the rows are built, because the field and group events would
      // otherwise rewrite the selection during filling.
      _isLoaded = false;
      this._filterSelected = filterSelected;
      this._filter = filter;
      // save
      originalSelectedFields = filterSelected.Fields;
      originalSelectedGroups = filterSelected.Groups;
      // Clear
      this.listViewFields.Items.Clear();
      this.listViewGroups.Items.Clear();

      // FromXml returns false only when FromXmlOld finds no saved all-fields data or no selection.
      // In that case the rows are built from the selected groups.
      if (!FromXml())
      {
        this.listViewFields.Items.Clear();
        this.FillFieldsListView(this._filter, this._filterSelected);
        // Добавляем группы
        this.AddGroups(filter, filterSelected);
        RefreshSelectedParametersFields(filter, filterSelected);
      }
      else
      {
        RefreshSelectedParametersFields(filter, filterSelected);
        // The saved positions are applied again after RefreshSelectedParametersFields, which may
        // have removed or inserted rows.
        this.AddSelectedFieldsWithIndexes(this._filterSelected);
      }
      // Starts the move buttons disabled, because no row is selected yet.
      this.SetMoveButtons();
    }

    /// <summary>
    /// Добавляем группы
    /// </summary>
    private void AddGroups(ElementFilter filter, ElementFilterSelected filterSelected)
    {
      // Selected groups are added first and checked, in their stored order. A name that GetGroup
      // cannot resolve throws, and the empty catch skips it.
      foreach (var gr in filterSelected.Groups)
      {
        try
        {
          var group = filter.GetGroup(gr);
          ListViewItem newGroup = new ListViewItem();
          newGroup.Text = Localization.GetString(group.mlCode, group.Name);
          newGroup.Tag = group.Name;
          newGroup.Checked = true;
          listViewGroups.Items.Add(newGroup);
        }
        catch
        {
        }
      }
      // The filter's remaining groups follow, unchecked, skipping any already added by Tag.
      if (_filter.Groups != null)
      {
        foreach (var group in _filter.Groups)
        {
          try
          {
            if (!ContainsGroup(group.Name))
            {
              ListViewItem newGroup = new ListViewItem();
              newGroup.Text = Localization.GetString(group.mlCode, group.Name);
              newGroup.Tag = group.Name;
              listViewGroups.Items.Add(newGroup);
            }
          }
          catch
          {
          }
        }
      }
    }

    /// <summary>
    /// View - Update (все выбранные параметры в списке Group)
    /// </summary>
    private void RefreshSelectedParametersFields(ElementFilter filter, ElementFilterSelected filterSelected)
    {
      // Runs only when the group row whose Text equals the localized Selected Parameters caption
      // is checked. Rows are matched to fields by display Text, and InsertIntoListView then adds
      // that group's fields back at its anchor.
      foreach (ListViewItem it in this.listViewGroups.Items)
      {
        if (it.Text == Localization.GetString("globalCaptionSelectedParemeters") && it.Checked == true)
        {
          foreach (ListViewItem item in this.listViewFields.Items)
          {
            bool shoudDelete = true;
            // The loop looks for the field whose name matches the row's text. If that field is in
            // Selected Parameters, the row is marked for removal, otherwise the row is kept. A row
            // with no matching field is removed.
            foreach (Field it2 in _filter.Fields)
            {
              if (item.Text == it2.Name && it2.GroupCollection.Any(x => x == "Selected Parameters"))
              {
                shoudDelete = true;
                break;
              }
              else if (item.Text == it2.Name)
              {
                shoudDelete = false;
                break;
              }
            }
            if (shoudDelete)
            {
              this.listViewFields.Items.Remove(item);
            }

          }

          // Добавить отсутствующие выбранные параметры 
          InsertIntoListView(it.Tag.ToString(), filter, filterSelected);
        }
      }
    }

    /// <summary>
    /// СНАЧАЛА ДОБАВИТЬ ВСЕ ПОЛЯ а потом выделенные !!! (_filterSelected.Fields)
    /// </summary>
    private bool FromXmlOld()
    {
      // Все поля
      ElementFilterSelected allFields = _filter.DeserializeAllFields();
      // allFields holds the saved list of every field name and every group in saved order. The
      // value returned by DeserializeSelected is not used here.
      _filter.DeserializeSelected();
      ElementFilterSelected selFields = _filterSelected;

      if (allFields == null || selFields == null)
      {
        return false;
      }

      // Rows follow the saved order. A name that no longer resolves gives a null field, and the
      // empty catch skips it.
      foreach (string fieldName in allFields.Fields)
      {
        Field field = _filter.GetField(fieldName);
        try
        {
          if (_filterSelected.Fields.Any(x => x == field.Name) && !ContainsField(field.Name))
          {
            AddNewField(field, true);
          }
          if (!ContainsField(field.Name))
          {
            AddNewField(field, false);
          }
        }
        catch
        {
        }
      }

      if (allFields.Groups != null)
      {
        foreach (string groupName in allFields.Groups)
        {
          try
          {
            Group group = _filter.GetGroup(groupName);
            if (!ContainsGroup(group.Name))
            {
              ListViewItem item = new ListViewItem();
              item.Text = Localization.GetString(group.mlCode, group.Name);
              item.Tag = group.Name;
              // Saved groups are checked only if they are in the current selection. Filter groups
              // missing from the saved list get no row here.
              if (selFields.Groups.Any(x => x == group.Name))
              {
                item.Checked = true;
              }
              this.listViewGroups.Items.Add(item);
            }
          }
          catch
          {
          }
        }
      }
      return true;
    }

    /// <summary>
    /// Saved positions are trusted only when there is one index per selected field; otherwise the
    /// older layout from FromXmlOld is used.
    /// </summary>
    private bool FromXml()
    {
      if ((_filterSelected.Indexes != null) && (_filterSelected.Indexes.Count == _filterSelected.Fields.Count))
      {
        listViewFields.Items.Clear();
        FillFieldsListView(_filter, _filterSelected);
        AddGroups(_filter, _filterSelected);
        AddSelectedFieldsWithIndexes(_filterSelected);
        return true;
      }
      else
      {
        return FromXmlOld();
      }
    }

    /// <summary>
    /// Moves each selected field to its saved row, in filter order. For example, with Fields
    /// [Level, Area] and Indexes [2, 0], Level moves to row 2 and then Area to row 0. A later move
    /// can shift a row placed earlier. Errors from a short index list are swallowed.
    /// </summary>
    private void AddSelectedFieldsWithIndexes(ElementFilterSelected _filterSelected)
    {
      foreach (Field field in _filter.Fields)
      {
        try
        {
          if (_filterSelected.Fields.Any(x => x == field.Name) && ContainsField(field.Name))
          {
            SelectField(field.Name, _filterSelected.Indexes[_filterSelected.Fields.IndexOf(field.Name)]);
          }
        }
        catch
        {
        }
      }
    }

    private void SelectField(string name, int newIndex)
    {
      int countIndex = this.listViewFields.Items.Count;

      // Clamps the target to the last row: with 5 rows, a saved index of 9 becomes 4.
      if (newIndex >= countIndex)
      {
        newIndex = countIndex - 1;
      }

      int index = -1;

      // If several rows share the name, the last one is moved.
      foreach (ListViewItem item in this.listViewFields.Items)
      {
        string tagStr = item.Tag as string;
        if (tagStr == name)
        {
          index = item.Index;
        }
      }

      if (index != -1)
        if (index != newIndex)
        {
          ListViewItem item = this.listViewFields.Items[index];
          this.listViewFields.Items.RemoveAt(index);
          this.listViewFields.Items.Insert(newIndex, item);
        }
    }

    /// <summary>
    /// Display text is Caption, otherwise the localized mlCode with Name as fallback, otherwise
    /// Name. The row is skipped when ListViewItemsConains reports a match, and that test compares
    /// existing row Text with the field name.
    /// </summary>
    public void AddNewField(Field field, bool itemChecked)
    {
      ListViewItem newField = new ListViewItem();

      string text = field.Name;
      if (!string.IsNullOrEmpty(field.Caption))
      {
        text = field.Caption;
      }
      else if (!string.IsNullOrEmpty(field.mlCode))
      {
        text = Localization.GetString(field.mlCode, field.Name);
      }

      newField.Text = text;
      newField.Tag = field.Name;
      newField.Checked = itemChecked;
      if (!ListViewItemsConains(newField.Tag as string))
      {
        this.listViewFields.Items.Add(newField);
      }
      AutoResizeColumns();
    }

    /// <summary>
    /// Compares row Text (the caption) rather than Tag, so it matches only rows whose caption
    /// equals the value.
    /// </summary>
    public bool ListViewItemsConains(string value)
    {
      foreach (ListViewItem it in this.listViewFields.Items)
      {
        if (it.Text == value)
        {
          return true;
        }
      }
      return false;
    }

    private void AddNewFieldString(string field, bool itemChecked)
    {
      ListViewItem newField = new ListViewItem();

      string text = field;
      newField.Text = text;
      newField.Tag = field;
      newField.Checked = itemChecked;
      if (ListViewItemsConains(newField.Tag as string))
      {
        this.listViewFields.Items.Add(newField);
      }
    }

    /// <summary>
    /// Matches on Tag, the field name, whatever caption the row shows.
    /// </summary>
    public bool ContainsField(string name)
    {
      foreach (ListViewItem item in this.listViewFields.Items)
      {
        string tagStr = item.Tag as string;
        if (tagStr == name)
        {
          return true;
        }
      }
      return false;
    }
    
    private bool ContainsGroup(string name)
    {
      foreach (ListViewItem item in this.listViewGroups.Items)
      {
        string tagStr = item.Tag as string;
        if (tagStr == name)
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Unchecking Common is undone at once. Setting Checked raises this event again with the row
    /// checked, and that second call changes nothing. Any other group rebuilds the field rows, and
    /// if no field is left checked, the last row tagged Level is checked.
    /// </summary>
    public virtual void listViewGroups_ItemChecked(object sender, ItemCheckedEventArgs e)
    {
      try
      {

        if (_isLoaded)
        {
          string itemName = e.Item.Tag as string;
          // Common group stays checked
          if (!(string.IsNullOrWhiteSpace(itemName)) && itemName == "Common")
          {
            if (!(e.Item.Checked))
            {
              e.Item.Checked = true;
            }
          }
          else
          {
            RefreshFieldData(e.Item);
            // If no Checked items chek Level
            if (this.listViewFields.CheckedItems.Count == 0)
            {
              ListViewItem levelItem = null;
              // Find Leve
              foreach (ListViewItem item in this.listViewFields.Items)
              {
                string itemTag = item.Tag as string;
                if (!(string.IsNullOrWhiteSpace(itemTag)) && itemTag == "Level")
                {
                  levelItem = item;
                }
              }
              // Select Level
              if (levelItem != null)
              {
                this.listViewFields.Items[this.listViewFields.Items.IndexOf(levelItem)].Checked = true;
              }
            }
          }
        }
      }
      catch
      {
      }
    }

    /// <summary>
    /// Copies the checked field and group rows into new lists in their current row order, replacing
    /// _filterSelected.Fields and Groups. It then adds or removes the changed group's fields.
    /// </summary>
    public void RefreshFieldData(ListViewItem selectedGroupItem)
    {
      List<string> fieldNames = new List<string>();

      foreach (ListViewItem item in this.listViewFields.Items)
      {
        if (item.Checked)
        {
          fieldNames.Add(item.Tag as string);
        }
      }

      List<string> groupNames = new List<string>();

      foreach (ListViewItem item in this.listViewGroups.Items)
      {
        if (item.Checked)
        {
          groupNames.Add(item.Tag as string);
        }
      }

      this._filterSelected.Fields = fieldNames;
      this._filterSelected.Groups = groupNames;

      this.FillFieldsListView(_filter, _filterSelected, selectedGroupItem);
    }

    private void RemoveNotChecked()
    {
      foreach (ListViewItem item in this.listViewFields.Items)
      {
        if (!item.Checked)
        {
          this.listViewFields.Items.Remove(item);
        }
        else
        {
          List<string> groupsCheked = new List<string>();
          foreach (ListViewItem item2 in this.listViewGroups.Items)
          {
            if (item2.Checked)
            {
              groupsCheked.Add(item2.Tag as string);
            }
          }

          if (groupsCheked.Count > 0)
          {
            foreach (string gc in groupsCheked)
            {
              foreach (Field f in this._filter.Fields)
              {
                if (f.Name == item.Tag.ToString())
                {
                  bool exists = false;
                  if (f.GroupCollection.Count > 0)
                  {
                    for (int i = 0; i < f.GroupCollection.Count; i++)
                    {
                      if (f.GroupCollection[i] == gc)
                      {
                        exists = true;
                      }
                    }
                  }
                  if (!exists)
                  {
                    listViewFields.Items.Remove(item);
                  }
                  else
                  {
                    listViewFields.Items.Remove(item);
                  }
                }
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Нажата кнопка вверх
    /// </summary>
    private void btMoveUp_Click(object sender, EventArgs e)
    {
      // Moves each selected row up by one, working from top to bottom. Rows 2 and 3 become 1 and
      // 2; a row already at 0 stays. Setting Selected on the reinserted row keeps it selected for
      // the next click.
      foreach (ListViewItem selGroup in listViewFields.SelectedItems)
      {
        if (selGroup.Index > 0)
        {
          int index = selGroup.Index;
          ListViewItem item = selGroup;
          listViewFields.Items.RemoveAt(index);
          listViewFields.Items.Insert(index - 1, item).Selected = true;
        }
      }
      SetMoveButtons();
    }

    /// <summary>
    /// Нажата кнопка вниз
    /// </summary>
    private void btMoveDown_Click(object sender, EventArgs e)
    {
      // Works from the bottom up so that a lower row moves first and makes room. With rows 3 and 4
      // selected out of 6, row 4 goes to 5 and then row 3 goes to 4.
      for (int i = listViewFields.SelectedItems.Count - 1; i >= 0; i--)
      {
        ListViewItem item = listViewFields.SelectedItems[i];
        if (item.Index < this.listViewFields.Items.Count - 1)
        {
          int index = item.Index;
          ListViewItem item2 = item;
          this.listViewFields.Items.RemoveAt(index);
          this.listViewFields.Items.Insert(index + 1, item2).Selected = true;
        }
      }
      SetMoveButtons();
    }

    /// <summary>
    /// Устанавливает доступность кнопок
    /// </summary>
    public void SetMoveButtons()
    {
      // Both buttons are enabled and then switched off: both when nothing is selected, Up when any
      // selected row is first, Down when any is last.
      buttonMoveDown.Enabled = true;
      buttonMoveUp.Enabled = true;
      // Select
      if (listViewFields.SelectedItems.Count == 0)
      {
        buttonMoveDown.Enabled = false;
        buttonMoveUp.Enabled = false;
      }
      else
      {
        foreach (ListViewItem item in listViewFields.SelectedItems)
        {
          if (item.Index == 0)
          {
            buttonMoveUp.Enabled = false;
          }

          if (item.Index == this.listViewFields.Items.Count - 1)
          {
            buttonMoveDown.Enabled = false;
          }
        }
      }
    }

    /// <summary>
    /// Нажата кнопка ОК
    /// </summary>
    private void btOK_Click(object sender, EventArgs e)
    {
      // Saves the current rows of both lists. The all-fields list is saved only when the positions
      // are missing or do not match the field count, the same condition that sends FromXml to
      // FromXmlOld.
      _filter.SerializeSelected(this.listViewFields, this.listViewGroups);
      if (_filterSelected.Indexes == null || (_filterSelected.Indexes.Count != _filterSelected.Fields.Count))
      {
        _filter.SerializeAllFields(this.listViewFields, this.listViewGroups);
      }
      // The selection object gets back the lists saved at Init, so the saved data rather than
      // _filterSelected records the user's choice.
      this._filterSelected.Fields = originalSelectedFields;
      this._filterSelected.Groups = originalSelectedGroups;
      Form form = this.FindForm();
      // Assumes the control is hosted on a form; the form closes with the OK result.
      form.DialogResult = System.Windows.Forms.DialogResult.OK;
      form.Close();
    }


    private List<string> originalSelectedFields;
    private List<string> originalSelectedGroups;

    /// <summary>
    /// Keeps the move buttons in step with each change in selection.
    /// </summary>
    public virtual void listViewFields_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
    {
      SetMoveButtons();
    }

    /// <summary>
    /// ItemCheck fires before the change, so CurrentValue is the old state and CheckedItems still
    /// counts the row being unchecked. A row being checked becomes the only selected row.
    /// </summary>
    public virtual void listViewFields_ItemCheck(object sender, ItemCheckEventArgs e)
    {
      try
      {
        foreach (ListViewItem it in this.listViewFields.SelectedItems)
        {
          it.Selected = false;
        }

        if (e.CurrentValue == CheckState.Unchecked && _isLoaded)
        {
          this.listViewFields.Items[e.Index].Selected = true;
        }
        else if (_isLoaded)
        {
          string tagText = listViewFields.Items[e.Index].Tag as string;
          if (!(string.IsNullOrWhiteSpace(tagText)))
          {
            if (tagText == "Level")
            {
              // Level cannot be unchecked while it is the only checked row; setting NewValue
              // cancels the change.
              if (e.NewValue == CheckState.Unchecked && listViewFields.CheckedItems.Count == 1)
              {
                e.NewValue = CheckState.Checked;
              }
            }
            else
            {
              // When the last checked non-Level row is unchecked, the last row tagged Level is
              // checked so that at least one field stays checked.
              if (listViewFields.CheckedItems.Count == 1 && e.NewValue == CheckState.Unchecked)
              {
                ListViewItem levelItem = null;
                // Find Leve
                foreach (ListViewItem item in this.listViewFields.Items)
                {
                  string itemText = item.Tag as string;
                  if (!(string.IsNullOrWhiteSpace(itemText)) && itemText == "Level")
                  {
                    levelItem = item;
                  }
                }
                // Select Level
                if (levelItem != null)
                {
                  this.listViewFields.Items[this.listViewFields.Items.IndexOf(levelItem)].Checked = true;
                }
              }
            }
          }
        }
      }
      catch
      {
      }
    }

    private void ElementFilterControl_Load(object sender, EventArgs e)
    {
      _sys = true;

      // Sizes the single column to its content once the control is shown.
      AutoResizeColumns(); ;

    }

    private void AutoResizeColumns()
    {
      try
      {
        // A width of -1 makes the ListView size the column to its longest item. The empty catch
        // covers a list with no columns.
        this.listViewFields.Columns[0].Width = -1;
      }
      catch
      {

      }
    }

    private void listViewGroups_SelectedIndexChanged(object sender, EventArgs e)
    {
    }

    private void listViewGroups_Click(object sender, EventArgs e)
    {
      _sys = false;
    }

    /// <summary>
    /// Restores the lists saved at Init without saving anything, then closes the form.
    /// </summary>
    private void btCancel_Click(object sender, EventArgs e)
    {
      this._filterSelected.Fields = originalSelectedFields;
      this._filterSelected.Groups = originalSelectedGroups;
      this.FindForm().Close();
    }

    /// <summary>
    /// Builds the child controls, then replaces control texts with localized strings when not in
    /// design mode.
    /// </summary>
    public ElementFilterControlModify2()
    {
      this.InitializeComponent();
      if (!DesignMode)
      {
        Localization.SetControlsText(this);
      }
    }

    private void bottomnPanel_Paint(object sender, PaintEventArgs e)
    {

    }

    /// <summary>
    /// The split container takes the panel's width only above 168, the control's designed width;
    /// narrower widths leave it as it is.
    /// </summary>
    private void tableLayoutPanel2_Resize(object sender, EventArgs e)
    {
      if (this.tableLayoutPanel2.Width > 168)
      {
        this.splitContainer1.Width = this.tableLayoutPanel2.Width;
      }
    }

    private void listViewGroups_Click_1(object sender, EventArgs e)
    {
      listViewGroups_SelectedIndexChanged(sender, e);
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    /// <summary>
    /// Lays out the field list above the group list and buttons in a horizontal split. The field
    /// list has check boxes and one header-less column in Details view, and it is wired to the
    /// ItemCheck and ItemSelectionChanged handlers. The group list is wired to ItemChecked.
    /// </summary>
    private void InitializeComponent()
    {
      this.splitContainer1 = new System.Windows.Forms.SplitContainer();
      this.tableLayoutPanel3 = new System.Windows.Forms.TableLayoutPanel();
      this.listViewFields = new System.Windows.Forms.ListView();
      this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
      this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
      this.listViewGroups = new System.Windows.Forms.ListView();
      this.bottomnPanel = new System.Windows.Forms.Panel();
      this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
      this.buttonMoveUp = new System.Windows.Forms.Button();
      this.buttonCancel = new System.Windows.Forms.Button();
      this.buttonMoveDown = new System.Windows.Forms.Button();
      this.buttonOK = new System.Windows.Forms.Button();
      this.tlpMain = new System.Windows.Forms.TableLayoutPanel();
      ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
      this.splitContainer1.Panel1.SuspendLayout();
      this.splitContainer1.Panel2.SuspendLayout();
      this.splitContainer1.SuspendLayout();
      this.tableLayoutPanel3.SuspendLayout();
      this.tableLayoutPanel1.SuspendLayout();
      this.bottomnPanel.SuspendLayout();
      this.tableLayoutPanel2.SuspendLayout();
      this.tlpMain.SuspendLayout();
      this.SuspendLayout();
      // 
      // splitContainer1
      // 
      this.splitContainer1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
      this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
      this.splitContainer1.Location = new System.Drawing.Point(3, 3);
      this.splitContainer1.Name = "splitContainer1";
      this.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
      // 
      // splitContainer1.Panel1
      // 
      this.splitContainer1.Panel1.Controls.Add(this.tableLayoutPanel3);
      this.splitContainer1.Panel1.RightToLeft = System.Windows.Forms.RightToLeft.No;
      // 
      // splitContainer1.Panel2
      // 
      this.splitContainer1.Panel2.Controls.Add(this.tableLayoutPanel1);
      this.splitContainer1.Panel2.RightToLeft = System.Windows.Forms.RightToLeft.No;
      this.splitContainer1.Panel2MinSize = 100;
      this.splitContainer1.Size = new System.Drawing.Size(162, 453);
      this.splitContainer1.SplitterDistance = 241;
      this.splitContainer1.TabIndex = 6;
      // 
      // tableLayoutPanel3
      // 
      this.tableLayoutPanel3.AutoSize = true;
      this.tableLayoutPanel3.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
      this.tableLayoutPanel3.ColumnCount = 1;
      this.tableLayoutPanel3.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
      this.tableLayoutPanel3.Controls.Add(this.listViewFields, 0, 0);
      this.tableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill;
      this.tableLayoutPanel3.Location = new System.Drawing.Point(0, 0);
      this.tableLayoutPanel3.Name = "tableLayoutPanel3";
      this.tableLayoutPanel3.RowCount = 1;
      this.tableLayoutPanel3.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
      this.tableLayoutPanel3.Size = new System.Drawing.Size(162, 241);
      this.tableLayoutPanel3.TabIndex = 6;
      // 
      // listViewFields
      // 
      this.listViewFields.CheckBoxes = true;
      this.listViewFields.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1});
      this.listViewFields.Dock = System.Windows.Forms.DockStyle.Fill;
      this.listViewFields.FullRowSelect = true;
      this.listViewFields.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
      this.listViewFields.HideSelection = false;
      this.listViewFields.Location = new System.Drawing.Point(3, 3);
      this.listViewFields.Name = "listViewFields";
      this.listViewFields.Size = new System.Drawing.Size(156, 235);
      this.listViewFields.TabIndex = 4;
      this.listViewFields.UseCompatibleStateImageBehavior = false;
      this.listViewFields.View = System.Windows.Forms.View.Details;
      this.listViewFields.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.listViewFields_ItemCheck);
      this.listViewFields.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this.listViewFields_ItemSelectionChanged);
      // 
      // columnHeader1
      // 
      this.columnHeader1.Width = 25;
      // 
      // tableLayoutPanel1
      // 
      this.tableLayoutPanel1.AutoSize = true;
      this.tableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
      this.tableLayoutPanel1.ColumnCount = 1;
      this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tableLayoutPanel1.Controls.Add(this.listViewGroups, 0, 0);
      this.tableLayoutPanel1.Controls.Add(this.bottomnPanel, 0, 1);
      this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
      this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
      this.tableLayoutPanel1.Name = "tableLayoutPanel1";
      this.tableLayoutPanel1.RowCount = 2;
      this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      this.tableLayoutPanel1.Size = new System.Drawing.Size(162, 208);
      this.tableLayoutPanel1.TabIndex = 1;
      // 
      // listViewGroups
      // 
      this.listViewGroups.CheckBoxes = true;
      this.listViewGroups.Dock = System.Windows.Forms.DockStyle.Fill;
      this.listViewGroups.FullRowSelect = true;
      this.listViewGroups.HideSelection = false;
      this.listViewGroups.Location = new System.Drawing.Point(3, 3);
      this.listViewGroups.Name = "listViewGroups";
      this.listViewGroups.Size = new System.Drawing.Size(156, 144);
      this.listViewGroups.TabIndex = 4;
      this.listViewGroups.UseCompatibleStateImageBehavior = false;
      this.listViewGroups.View = System.Windows.Forms.View.List;
      this.listViewGroups.ItemChecked += new System.Windows.Forms.ItemCheckedEventHandler(this.listViewGroups_ItemChecked);
      this.listViewGroups.SelectedIndexChanged += new System.EventHandler(this.listViewGroups_SelectedIndexChanged);
      this.listViewGroups.Click += new System.EventHandler(this.listViewGroups_SelectedIndexChanged);
      // 
      // bottomnPanel
      // 
      this.bottomnPanel.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
      this.bottomnPanel.AutoSize = true;
      this.bottomnPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
      this.bottomnPanel.Controls.Add(this.tableLayoutPanel2);
      this.bottomnPanel.Location = new System.Drawing.Point(0, 150);
      this.bottomnPanel.Margin = new System.Windows.Forms.Padding(0);
      this.bottomnPanel.Name = "bottomnPanel";
      this.bottomnPanel.Size = new System.Drawing.Size(162, 58);
      this.bottomnPanel.TabIndex = 5;
      // 
      // tableLayoutPanel2
      // 
      this.tableLayoutPanel2.AutoSize = true;
      this.tableLayoutPanel2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
      this.tableLayoutPanel2.ColumnCount = 2;
      this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
      this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
      this.tableLayoutPanel2.Controls.Add(this.buttonMoveUp, 0, 0);
      this.tableLayoutPanel2.Controls.Add(this.buttonCancel, 1, 1);
      this.tableLayoutPanel2.Controls.Add(this.buttonMoveDown, 1, 0);
      this.tableLayoutPanel2.Controls.Add(this.buttonOK, 0, 1);
      this.tableLayoutPanel2.Location = new System.Drawing.Point(0, 0);
      this.tableLayoutPanel2.Margin = new System.Windows.Forms.Padding(0);
      this.tableLayoutPanel2.Name = "tableLayoutPanel2";
      this.tableLayoutPanel2.RowCount = 2;
      this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle());
      this.tableLayoutPanel2.Size = new System.Drawing.Size(162, 58);
      this.tableLayoutPanel2.TabIndex = 2;
      // 
      // buttonMoveUp
      // 
      this.buttonMoveUp.AutoSize = true;
      this.buttonMoveUp.Location = new System.Drawing.Point(3, 3);
      this.buttonMoveUp.MinimumSize = new System.Drawing.Size(75, 23);
      this.buttonMoveUp.Name = "buttonMoveUp";
      this.buttonMoveUp.Size = new System.Drawing.Size(75, 23);
      this.buttonMoveUp.TabIndex = 0;
      this.buttonMoveUp.Text = "btMoveUp";
      this.buttonMoveUp.UseVisualStyleBackColor = true;
      this.buttonMoveUp.Click += new System.EventHandler(this.btMoveUp_Click);
      // 
      // buttonCancel
      // 
      this.buttonCancel.AutoSize = true;
      this.buttonCancel.Location = new System.Drawing.Point(84, 32);
      this.buttonCancel.MinimumSize = new System.Drawing.Size(75, 23);
      this.buttonCancel.Name = "buttonCancel";
      this.buttonCancel.Size = new System.Drawing.Size(75, 23);
      this.buttonCancel.TabIndex = 1;
      this.buttonCancel.Text = "Cancel";
      this.buttonCancel.UseVisualStyleBackColor = true;
      this.buttonCancel.Click += new System.EventHandler(this.btCancel_Click);
      // 
      // buttonMoveDown
      // 
      this.buttonMoveDown.AutoSize = true;
      this.buttonMoveDown.Location = new System.Drawing.Point(84, 3);
      this.buttonMoveDown.MinimumSize = new System.Drawing.Size(75, 23);
      this.buttonMoveDown.Name = "buttonMoveDown";
      this.buttonMoveDown.Size = new System.Drawing.Size(75, 23);
      this.buttonMoveDown.TabIndex = 0;
      this.buttonMoveDown.Text = "btMoveDo";
      this.buttonMoveDown.UseVisualStyleBackColor = true;
      this.buttonMoveDown.Click += new System.EventHandler(this.btMoveDown_Click);
      // 
      // buttonOK
      // 
      this.buttonOK.AutoSize = true;
      this.buttonOK.Location = new System.Drawing.Point(3, 32);
      this.buttonOK.MinimumSize = new System.Drawing.Size(75, 23);
      this.buttonOK.Name = "buttonOK";
      this.buttonOK.Size = new System.Drawing.Size(75, 23);
      this.buttonOK.TabIndex = 0;
      this.buttonOK.Text = "OK";
      this.buttonOK.UseVisualStyleBackColor = true;
      this.buttonOK.Click += new System.EventHandler(this.btOK_Click);
      // 
      // tlpMain
      // 
      this.tlpMain.ColumnCount = 1;
      this.tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
      this.tlpMain.Controls.Add(this.splitContainer1, 0, 0);
      this.tlpMain.Dock = System.Windows.Forms.DockStyle.Fill;
      this.tlpMain.Location = new System.Drawing.Point(0, 0);
      this.tlpMain.Name = "tlpMain";
      this.tlpMain.RowCount = 1;
      this.tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 394F));
      this.tlpMain.Size = new System.Drawing.Size(168, 459);
      this.tlpMain.TabIndex = 7;
      // 
      // ElementFilterControlModify2
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.tlpMain);
      this.Margin = new System.Windows.Forms.Padding(3, 3, 3, 0);
      this.Name = "ElementFilterControlModify2";
      this.Size = new System.Drawing.Size(168, 459);
      this.Load += new System.EventHandler(this.ElementFilterControl_Load);
      this.splitContainer1.Panel1.ResumeLayout(false);
      this.splitContainer1.Panel1.PerformLayout();
      this.splitContainer1.Panel2.ResumeLayout(false);
      this.splitContainer1.Panel2.PerformLayout();
      ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
      this.splitContainer1.ResumeLayout(false);
      this.tableLayoutPanel3.ResumeLayout(false);
      this.tableLayoutPanel1.ResumeLayout(false);
      this.tableLayoutPanel1.PerformLayout();
      this.bottomnPanel.ResumeLayout(false);
      this.bottomnPanel.PerformLayout();
      this.tableLayoutPanel2.ResumeLayout(false);
      this.tableLayoutPanel2.PerformLayout();
      this.tlpMain.ResumeLayout(false);
      this.ResumeLayout(false);
    }

    private System.ComponentModel.IContainer components;
    private TableLayoutPanel tableLayoutPanel1;
    /// <summary>
    /// Group rows: Tag holds the group name and Text its localized caption.
    /// </summary>
    internal ListView listViewGroups;
    internal Panel bottomnPanel;
    private TableLayoutPanel tableLayoutPanel2;
    private Button buttonMoveUp;
    private Button buttonCancel;
    private Button buttonMoveDown;
    private Button buttonOK;
    private TableLayoutPanel tableLayoutPanel3;
    /// <summary>
    /// Field rows: Tag holds the field name used for matching and saving, and Text holds the shown
    /// caption.
    /// </summary>
    public ListView listViewFields;
    private TableLayoutPanel tlpMain;
    public SplitContainer splitContainer1;
    public ColumnHeader columnHeader1;
  }
}

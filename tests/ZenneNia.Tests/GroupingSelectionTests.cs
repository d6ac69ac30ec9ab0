/*
 * Tests choosing a browser's grouping groups and fields, and their order, as saved in its grouping
 * file. Filter builds an ElementFilter with a Common group of four fields and a Mechanical group
 * with one field, saved under "grouping_sp_Walls.xml". Each test first saves a selection with
 * SerializeSelected, then drives ElementFilterControlModify2 or FormConfgirueGrouping and reads
 * back what was saved. Other tests call ElementFilterSelected's static setters directly, or
 * GroupUtils.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using ZenneNia.Extentions.BIDGUI.Forms;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Common.Controls.DataSerializations;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>Choosing the grouping fields of a browser and their order, kept in its grouping file.</summary>
  [Collection("ApplicationData")]
  public class GroupingSelectionTests : TempSettingsFolder
  {
    private static ElementFilter Filter()
    {
      // SerializationName names the file in ApplicationData that SerializeSelected writes; the
      // third test opens that same file.
      var filter = new ElementFilter { Fields = new List<Field>(), Groups = new List<Group>(), SerializationName = "grouping_sp_Walls.xml" };
      filter.Groups.Add(new Group { Name = GlobalConstantsBid.GroupingCategory_Common, mlCode = "globalCaptionCommon" });
      filter.Groups.Add(new Group { Name = GlobalConstantsBid.GroupingCategory_Mechanical, mlCode = "globalCaptionMechanical" });
      foreach (string name in new[] { "Document", "Level", "Category", "Family" })
        filter.Fields.Add(new Field { Name = name, GroupCollection = new List<string> { GlobalConstantsBid.GroupingCategory_Common } });
      filter.Fields.Add(new Field { Name = "System Name", GroupCollection = new List<string> { GlobalConstantsBid.GroupingCategory_Mechanical } });
      return filter;
    }

    private static List<string> Items(ElementFilterControlModify2 control)
    {
      // Each item becomes its field name, with "+" added when it is checked: a checked Level gives
      // "Level+".
      return control.listViewFields.Items.Cast<ListViewItem>().Select(x => x.Tag + (x.Checked ? "+" : "")).ToList();
    }

    [Fact]
    public void CheckedFieldsAreSavedInTheDialogsOrderKeepingTheConfigurationNameAndComeBackInThatOrder()
    {
      ElementFilter filter = Filter();
      filter.SerializeSelected(new ElementFilterSelected
      {
        Fields = new List<string> { "Level" }, Groups = new List<string> { "Common" }, ConfigurationName = "Walls A", UID = "u1"
      });

      using (var form = new Form())
      {
        var control = new ElementFilterControlModify2();
        form.Controls.Add(control);
        control.Init(filter, filter.DeserializeSelected());
        form.Show();
        // Only the Common fields are listed because the saved Groups hold only "Common", and Level
        // is checked as saved.
        Assert.Equal(new[] { "Document", "Level+", "Category", "Family" }, Items(control));
        ListViewItem family = control.listViewFields.Items.Cast<ListViewItem>().Single(x => (string)x.Tag == "Family");
        family.Checked = true;
        family.Selected = true;
        Button up = (Button)control.Controls.Find("buttonMoveUp", true)[0];
        // Two moves take Family from position 3 to 2, then to 1, giving Document, Family, Level,
        // Category.
        up.PerformClick();
        up.PerformClick();
        ((Button)control.Controls.Find("buttonOK", true)[0]).PerformClick();
      }

      ElementFilterSelected saved = filter.DeserializeSelected();
      // Only the checked fields are saved, in list order, and Indexes holds their positions in
      // that list: Family 1, Level 2.
      Assert.Equal(new[] { "Family", "Level" }, saved.Fields);
      Assert.Equal(new[] { 1, 2 }, saved.Indexes);
      Assert.Equal(new[] { "Common" }, saved.Groups);
      Assert.Equal("Walls A", saved.ConfigurationName);
      Assert.Equal("u1", saved.UID);
      // The grouping had no rows saved yet, so the dialog's whole list is kept beside it.
      Assert.Equal(new[] { "Document", "Family", "Level", "Category" }, filter.DeserializeAllFields().Fields);

      using (var form = new Form())
      {
        var control = new ElementFilterControlModify2();
        form.Controls.Add(control);
        control.Init(filter, filter.DeserializeSelected());
        // The reopened control shows the moved order, with both fields checked again.
        Assert.Equal(new[] { "Document", "Family+", "Level+", "Category" }, Items(control));
      }
    }

    [Fact]
    public void AGroupCheckedInTheBidDataGroupingDialogOffersItsFieldsAndIsSavedWithThem()
    {
      ElementFilter filter = Filter();
      filter.SerializeSelected(new ElementFilterSelected { Fields = new List<string> { "Level" }, Groups = new List<string> { "Common" } });

      using (var form = new FormConfgirueGrouping(filter, filter.DeserializeSelected()))
      {
        form.Show();
        ListView groups = (ListView)form.Controls.Find("listViewGroups", true)[0];
        ListView fields = (ListView)form.Controls.Find("listViewFields", true)[0];
        // Mechanical is not checked yet, so System Name is not offered.
        Assert.Equal(new[] { "Document", "Level", "Category", "Family" }, fields.Items.Cast<ListViewItem>().Select(x => (string)x.Tag));
        groups.Items.Cast<ListViewItem>().Single(x => (string)x.Tag == "Mechanical").Checked = true;
        // Checking the Mechanical group adds its fields to the list straight away.
        Assert.Contains("System Name", fields.Items.Cast<ListViewItem>().Select(x => (string)x.Tag));
        fields.Items.Cast<ListViewItem>().Single(x => (string)x.Tag == "System Name").Checked = true;
        ((Button)form.Controls.Find("buttonOK", true)[0]).PerformClick();
      }
      ElementFilterSelected saved = filter.DeserializeSelected();
      // The newly checked field is saved after the one already saved, and its group after Common.
      Assert.Equal(new[] { "Level", "System Name" }, saved.Fields);
      Assert.Equal(new[] { "Common", "Mechanical" }, saved.Groups);
    }

    [Fact]
    public void NamingASavedConfigurationKeepsItsGroupingAndAMissingFileStaysMissing()
    {
      string path = ApplicationData.GetFileName("grouping_sp_Walls.xml");
      // Naming a grouping whose file does not exist leaves it missing rather than creating it.
      ElementFilterSelected.SetConfigurationName(path, "Walls A");
      Assert.False(File.Exists(path));

      Filter().SerializeSelected(new ElementFilterSelected { Fields = new List<string> { "Level", "Family" }, Groups = new List<string> { "Common" } });
      ElementFilterSelected.SetConfigurationName(path, "Walls B");
      // The name and UID setters each change only their own value: the saved fields survive both
      // calls.
      ElementFilterSelected.SetConfigurationUID(path, "u2");
      ElementFilterSelected saved = ElementFilterSelected.DeserializeXml(path);
      Assert.Equal("Walls B", saved.ConfigurationName);
      Assert.Equal("u2", saved.UID);
      Assert.Equal(new[] { "Level", "Family" }, saved.Fields);
    }

    [Fact]
    public void AGroupingSavedWithoutGroupsTakesTheGroupsOfItsFields()
    {
      // Groups is empty, so the groups are worked out from the fields; "Unknown" belongs to no
      // field of Filter().
      var selected = new ElementFilterSelected { Fields = new List<string> { "Level", "System Name", "Unknown" }, Groups = new List<string>() };
      // Level gives Common and System Name gives Mechanical, combined as flags; Unknown adds
      // nothing.
      Assert.Equal(TelveTor.Global.ElementFieldGroups.Common | TelveTor.Global.ElementFieldGroups.Mechanical,
        GroupUtils.GetAgregattedGroupsFromFields(selected, Filter()));
    }
  }
}

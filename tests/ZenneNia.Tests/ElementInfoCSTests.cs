/*
 * Builds ElementInfoCS for elements of house.xml and checks the classification, level, phase, mark
 * and host fields it gathers. It also checks lookups by display name and the DataTable made from a
 * set of infos.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using Xunit;

namespace ZenneNia.Tests
{
  public class ElementInfoCSTests
  {
    [Fact]
    public void GathersClassificationLevelAndHostOfAnElement()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;
      ElementInfoCS info = new ElementInfoCS(document.GetElement(new ElementId(902)), true);

      Assert.Equal(902, info.Id);
      Assert.Equal("Windows : 1200 x 1500mm", info.FamilyTypeName);
      Assert.Equal("Fixed", info.Family);
      Assert.Equal("1200 x 1500mm", info.Type);
      Assert.Equal("Level 1", info.Level);
      Assert.Equal("New Construction", info.Phase);
      Assert.Equal("2", info.Mark);
      // Window 902 is hosted by wall 702, so the host fields come from that wall.
      Assert.Equal("702", info.HostID);
      Assert.Equal("Basic Wall", info.HostFamily);
      Assert.Equal("Generic - 200mm", info.HostType);
      Assert.Equal("W-02", info.HostMark);
      Assert.Equal("Level 1", ElementInfoCS.GetValueString(info, "Level", null));
      Assert.Equal("702", ElementInfoCS.GetValueString(info, "Host ID", null));
      // "Fire Rating" is not one of the fields above, yet the lookup still returns the element's
      // value.
      Assert.Equal("EI 30", ElementInfoCS.GetValueString(info, "Fire Rating", null));
    }

    [Fact]
    public void TableHasOneRowPerInfoWithEmptyTextAsNull()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;
      // Floor 801 has no host, which leaves its host text empty.
      var infos = new HashSet<ElementInfoCS> { new ElementInfoCS(document.GetElement(new ElementId(801)), true) };

      DataTable table = ElementInfoCS.ElementInfoList2DataTable(infos);

      DataRow row = table.Rows[0];
      Assert.Equal(801, row["Id"]);
      Assert.Equal("Floors : Floor : Generic 300mm", row["Name"]);
      // Empty text is stored as DBNull, not as an empty string.
      Assert.Equal(DBNull.Value, row["HostID"]);
      // The Element column holds the same Element object, not a copy.
      Assert.Same(document.GetElement(new ElementId(801)), row["Element"]);
    }
  }
}

/*
 * Round-trips the TelveTor storage classes through XmlSerializer and checks which fields survive.
 * Stored fields come back, while the live Revit objects come back null.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using TelveTor.ElementExtentions;
using TelveTor.ElementExtentions.StorageClasses;
using Xunit;

namespace ZenneNia.Tests
{
  /// <summary>The TelveTor storage classes that grid layouts and opening files keep as XML.</summary>
  public class ElementStorageSerializationTests
  {
    /// <summary>
    /// Serializes to a string and reads it back with the same serializer, giving a new object built
    /// only from the XML.
    /// </summary>
    private static T RoundTrip<T>(T value)
    {
      var serializer = new XmlSerializer(typeof(T));
      using (var writer = new StringWriter())
      {
        serializer.Serialize(writer, value);
        using (var reader = new StringReader(writer.ToString()))
          return (T)serializer.Deserialize(reader);
      }
    }

    [Fact]
    public void ParameterInfoKeepsItsFieldsButNotTheLiveParameter()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;
      Parameter sill = document.GetElement(new ElementId(902)).get_Parameter(BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM);
      var info = new ParameterInfo(sill, true);

      // The list also holds the Mark parameter info, so a list of two is serialized, and only the
      // first is checked.
      ParameterInfo copy = RoundTrip(new List<ParameterInfo> { info, ParameterInfo.GetMarkParameterInfo() })[0];

      // The live Parameter does not come back, while IsEqual still matches the original on the
      // stored fields.
      Assert.Null(copy.P);
      Assert.True(copy.IsEqual(info));
      Assert.True(copy.IsBuiltinParameter);
      Assert.Equal(BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM, copy.BuiltinParam);
      Assert.Equal(StorageType.Double, copy.StorageType);
      Assert.Equal(info.Value, copy.Value);
      Assert.Equal(DisplayUnitType.DUT_MILLIMETERS, copy.DisplayUnitType);
    }

    [Fact]
    public void OpeningHostAndKeyValuesRoundTrip()
    {
      Document document = TestModel.Open("house.xml").ActiveUIDocument.Document;
      Element wall = document.GetElement(new ElementId(702));

      HostElement host = RoundTrip(new HostElement(wall) { PairGuid = "pair-1" });
      List<KeyValue> filter = RoundTrip(new List<KeyValue> { new KeyValue("Level", "Level 1") });

      // The Element is dropped as well. The wall's id, its UniqueId under GUID, and PairGuid all
      // come back.
      Assert.Null(host.oElement);
      Assert.Equal(702, host.Id);
      Assert.Equal(wall.UniqueId, host.GUID);
      Assert.Equal("pair-1", host.PairGuid);
      Assert.Equal("Level 1", filter[0].Value);
    }
  }
}

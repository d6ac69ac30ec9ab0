/*
 * Checks the XML serializer helpers with a small record holding a point and a dimensions value. It
 * covers a round trip through a string, a round trip through a file whose folders do not exist
 * yet, and the two outcomes for a missing file.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using TelveTor.Utilities;
using TelveTor.Utilities.SerializationUtils;
using Xunit;

namespace ZenneNia.Tests
{
  public class SerializerTests
  {
    public class OpeningRecord
    {
      public XYZPoint InsertedPoint;
      public DimensionsInfo Dimentions;
    }

    private static OpeningRecord Record()
    {
      // Dim2 is passed as null; AssertSameRecord expects it to read back as 0.
      return new OpeningRecord { InsertedPoint = new XYZPoint(new XYZ(1.5, -2, 3.25)), Dimentions = new DimensionsInfo(0.5, null, 0.01) };
    }

    private static void AssertSameRecord(OpeningRecord record)
    {
      Assert.True(record.InsertedPoint.GetXYZ().IsAlmostEqualTo(new XYZ(1.5, -2, 3.25)));
      Assert.Equal(0.5, record.Dimentions.Dim1);
      Assert.Equal(0, record.Dimentions.Dim2);
      Assert.Equal(0.01, record.Dimentions.Thickness);
    }

    [Fact]
    public void RecordRoundTripsThroughAString()
    {
      string xml = Serializer.SerializeXmlToString(Record(), new XmlSerializer(typeof(OpeningRecord)));

      AssertSameRecord((OpeningRecord)Serializer.DeserializeXml(xml, typeof(OpeningRecord)));
      // A lone unclosed start tag is malformed XML, so reading it must fail with
      // InvalidOperationException or a type derived from it.
      Assert.ThrowsAny<InvalidOperationException>(() => Serializer.DeserializeXml("<OpeningRecord>", typeof(OpeningRecord)));
    }

    [Fact]
    public void RecordRoundTripsThroughAFileInANewFolder()
    {
      string folder = Path.Combine(Path.GetTempPath(), "t2-serializer-" + Guid.NewGuid().ToString("N"));
      // The file sits two folders below a fresh folder, so saving must create both folders. The
      // finally block removes the whole tree even when an assertion fails.
      string file = Path.Combine(folder, "sub", "opening.xml");
      try
      {
        Serializer.SerializeXMLToFile(Record(), file, new XmlSerializer(typeof(OpeningRecord)));

        AssertSameRecord((OpeningRecord)Serializer.DeserializeXml(typeof(OpeningRecord), file));
      }
      finally
      {
        Directory.Delete(folder, true);
      }
    }

    [Fact]
    public void MissingFileThrowsUnlessAskedForNull()
    {
      string missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xml");

      Assert.ThrowsAny<Exception>(() => Serializer.DeserializeXml(typeof(OpeningRecord), missing));
      // Passing false as the third argument turns the missing file into a null result instead of
      // an exception.
      Assert.Null(Serializer.DeserializeXml(typeof(OpeningRecord), missing, false));
    }
  }
}

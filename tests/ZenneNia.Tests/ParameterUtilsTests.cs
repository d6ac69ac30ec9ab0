/*
 * Checks how ParameterUtils reads and writes the parameters of radiator 40 in elements.xml, by
 * storage type, in internal or display units, and from the instance or its type. Values are set
 * inside a committed transaction and then read back.
 */
using System.Globalization;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;
using Xunit;

namespace ZenneNia.Tests
{
  /// <summary>Parameter reading and writing of TelveTor.ElementUtils (samples elements.xml and house.xml, lengths shown in mm).</summary>
  public class ParameterUtilsTests
  {
    /// <summary>
    /// Opens a sample and returns its active document.
    /// </summary>
    private static Document Open(string sample)
    {
      return TestModel.Open(sample).ActiveUIDocument.Document;
    }

    [Fact]
    public void SetsValuesByStorageTypeAndRefusesWhatCannotBeSet()
    {
      Document document = Open("elements.xml");
      Element radiator = document.GetElement(new ElementId(40));
      using (Transaction transaction = new Transaction(document, "set"))
      {
        transaction.Start();
        // Each storage type converts the value it is given: the double 7.5 becomes text, the
        // string "3.5" is parsed to a double in internal units, 14.6 goes into an integer, false
        // into a yes/no and 20 into an element id.
        Assert.True(ParameterUtils.SetParameterValue(radiator, "Comments", 7.5));
        Assert.True(ParameterUtils.SetParameterValue(radiator, "Offset", "3.5"));
        Assert.True(ParameterUtils.SetParameterValue(radiator, "Sections", 14.6));
        Assert.True(ParameterUtils.SetParameterValue(radiator, "Size Lock", false));
        Assert.True(ParameterUtils.SetParameterValue(radiator, "Phase Ref", 20));
        // Refusals return false instead of throwing: Surface cannot be set here, and a missing
        // name or an unparsable string is refused too.
        Assert.False(ParameterUtils.SetParameterValue(radiator, "Surface", 1.0));
        Assert.False(ParameterUtils.SetParameterValue(radiator, "No Such Parameter", 1.0));
        Assert.False(ParameterUtils.SetParameterValue(radiator, "Offset", "high"));
        transaction.Commit();
      }

      Assert.Equal("7.5", ParameterUtils.GetParameterValue(radiator, "Comments"));
      Assert.Equal(3.5, (double)ParameterUtils.GetParameterValue(radiator, "Offset"));
      // 14.6 is stored as 15, so the value is rounded, not truncated to 14.
      Assert.Equal(15, ParameterUtils.GetParameterValue(radiator, "Sections"));
      Assert.False(ParameterUtils.GetParameterValueAsBooleanNotNullable(radiator, "Size Lock"));
      // An element id parameter reads back as an ElementId.
      Assert.Equal(new ElementId(20), ParameterUtils.GetParameterValue(radiator, "Phase Ref"));
    }

    [Fact]
    public void NonApiValuesAreInTheProjectsDisplayUnits()
    {
      Document document = Open("elements.xml");
      Parameter offset = document.GetElement(new ElementId(40)).get_Parameter("Offset");
      using (Transaction transaction = new Transaction(document, "set"))
      {
        transaction.Start();
        // The NonApi setter takes display units, millimetres in this sample: 914.4 mm / 304.8 =
        // 3.0 ft internal.
        Assert.True(ParameterUtils.SetParameterValueNonApi(document, offset, 914.4));
        Assert.Equal(3.0, offset.AsDouble(), 9);
        // A string takes the same path: "609.6" mm becomes 2.0 ft.
        Assert.True(ParameterUtils.SetParameterValueNonApi(document, offset, "609.6"));
        transaction.Commit();
      }

      Assert.Equal(2.0, offset.AsDouble(), 9);
      // Read with false, the value is the display number formatted in the current culture. The
      // expected text is therefore built the same way instead of written as a literal.
      Assert.Equal(609.6.ToString(CultureInfo.CurrentCulture), ParameterUtils.GetParameterValueString(offset, false));
    }

    [Fact]
    public void ValueStringsAreTextForTextAndDisplayValuesOtherwise()
    {
      Element radiator = Open("elements.xml").GetElement(new ElementId(40));

      Assert.Equal("under window", ParameterUtils.GetParameterValueString(radiator, "Comments"));
      // For a parameter that is not text, the string is the parameter's own value string.
      Assert.Equal(radiator.get_Parameter("Offset").AsValueString(), ParameterUtils.GetParameterValueString(radiator, "Offset"));
      // The stored offset is 0.5 ft internal, shown as 152.4 mm.
      Assert.Equal(152.4.ToString(CultureInfo.CurrentCulture), ParameterUtils.GetParameterValueString(radiator.get_Parameter("Offset"), false));
      // An element id reads as the name of the element it points to.
      Assert.Equal("New Construction", ParameterUtils.GetParameterValueString(radiator, "Phase Ref"));
      // An absent parameter gives null, not an exception.
      Assert.Null(ParameterUtils.GetParameterValueString(radiator, "No Such Parameter"));
    }

    [Fact]
    public void InstanceOrTypeTakesTheInstancesParameterFirst()
    {
      Element radiator = Open("elements.xml").GetElement(new ElementId(40));
      // Starts true, so the false after the first call shows that the method writes the flag.
      bool isTypeParameter = true;

      // Sections exists on the instance, so it is taken from there and the flag becomes false.
      Assert.Equal(12, ParameterUtils.GetParameter_InstanceOrType(radiator, "Sections", ref isTypeParameter).AsInteger());
      Assert.False(isTypeParameter);
      // Manufacturer is found only through the type, so the flag turns true.
      Assert.Equal("Acme", ParameterUtils.GetParameter_InstanceOrType(radiator, "Manufacturer", ref isTypeParameter).AsString());
      Assert.True(isTypeParameter);
      Assert.Equal("Acme", ParameterUtils.GetParameterValueInstaceOrType(radiator, "Manufacturer"));
      // Neither the instance nor the type has this parameter, so the result is null.
      Assert.Null(ParameterUtils.GetParameter_InstanceOrType(radiator, "No Such Parameter", ref isTypeParameter));
    }
  }
}

/*
 * Tests recalculating a parameter from the formula stored on each selected element, and how
 * ProgramData resolves library files. The constructor writes a definitions file to Normatives/EN
 * under a temporary library path; it maps "Heat Loss" to the "Heat Loss Formula" parameter that
 * holds each element's formula data. Store serialises a formula with its U and A values onto an
 * element, and must run inside an open transaction. Dispose clears both library paths and deletes
 * the folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.FormulaCalculator;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>Parameters recalculated from each element's stored formula, with the definitions of the project's standard.</summary>
  [Collection("Dialogs")]
  public class FormulaDataTests : IDisposable
  {
    private readonly string folder = Path.Combine(Path.GetTempPath(), "calc-formulas-" + Guid.NewGuid().ToString("N"));

    public FormulaDataTests()
    {
      AddinSettings.LibraryPath = folder;
      // EN is the standard folder that GetFullPath picks for the formulas.xml model in the second
      // test.
      string standard = Path.Combine(folder, "Normatives", "EN");
      Directory.CreateDirectory(standard);
      var definitions = new FormulaCalculator();
      definitions.FormulaDataList.Add(new FormulaData { ParameterName = "Heat Loss", FormulaDataParameterName = "Heat Loss Formula" });
      Serializer.SerializeXml(definitions, Path.Combine(standard, FormulaDataCommand.DefinitionsFileName));
    }

    public void Dispose()
    {
      AddinSettings.LibraryPath = null;
      // The second test sets ProgramData.LibraryPath, so it is cleared here as well.
      ProgramData.LibraryPath = null;
      Directory.Delete(folder, true);
    }

    private static void Store(Document document, int id, string formula, double u, double area)
    {
      var data = new FormulaData
      {
        ParameterName = "Heat Loss", FormulaDataParameterName = "Heat Loss Formula", Formula = formula,
        NormativeData = new NormativeData { NormativeDataItems = new List<NormativeDataItem> { new NormativeDataItem { Name = "U", Value = u }, new NormativeDataItem { Name = "A", Value = area } } }
      };
      // Serialize returns whether the data was written to the element.
      Assert.True(data.Serialize(document.GetElement(new ElementId(id))));
    }

    [Fact]
    public void EachSelectedElementGetsItsOwnFormulasValue()
    {
      // Elements 31 and 32 are opened as the selection the command works on.
      UIApplication application = TestModel.Open("formulas.xml", 31, 32);
      Document document = application.ActiveUIDocument.Document;
      using (Transaction transaction = new Transaction(document, "Formulas"))
      {
        transaction.Start();
        Store(document, 31, "[U]*[A]", 0.3, 12);
        // Element 31 gives 0.3 * 12 = 3.6, and element 32 gives 0.5 * 4 + 1 = 3.0.
        Store(document, 32, "[U]*[A]+1", 0.5, 4);
        transaction.Commit();
      }
      string message = "";

      Result result = new FormulaDataCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet());

      Assert.Equal(Result.Succeeded, result);
      Assert.Equal(3.6, document.GetElement(new ElementId(31)).get_Parameter("Heat Loss").AsDouble(), 9);
      Assert.Equal(3.0, document.GetElement(new ElementId(32)).get_Parameter("Heat Loss").AsDouble(), 9);
      // After the command, the formula data stored on element 31 can still be read with its items.
      Assert.Equal("U", FormulaData.Deserialize(document.GetElement(new ElementId(31)), "Heat Loss Formula").GetItem("U").Name);
    }

    [Fact]
    public void TheDefinitionsOfTheProjectsStandardComeFirst()
    {
      Document document = TestModel.Open("formulas.xml").ActiveUIDocument.Document;
      // The file only needs to exist, so it is left empty.
      File.WriteAllText(Path.Combine(folder, "Normatives", "other.xml"), "");
      ProgramData.LibraryPath = folder;

      // A file found in the standard's folder is returned from there, before the Normatives root.
      Assert.Equal(Path.Combine(folder, "Normatives", "EN", FormulaDataCommand.DefinitionsFileName), ProgramData.GetFullPath(typeof(FormulaData).Assembly, document, FormulaDataCommand.DefinitionsFileName));
      Assert.Equal(Path.Combine(folder, "Normatives", "other.xml"), ProgramData.GetFullPath(typeof(FormulaData).Assembly, document, "other.xml"));
      // A file found nowhere resolves to a path directly under the library folder.
      Assert.Equal(Path.Combine(folder, "missing.xml"), ProgramData.GetFullPath(typeof(FormulaData).Assembly, document, "missing.xml"));
    }
  }
}

/*
 * Tests the commands that turn IFC placeholder elements into ducts and pipes. AnswerMessageBoxes
 * starts a timer that finds each message box this thread opens, records its texts and answers it
 * from a queue. It must be called before the command runs, and it returns a list that fills only
 * while the command runs. Each test opens a model with one placeholder selected, then checks what
 * was created and whether the placeholder was deleted.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>IFC placeholders turned into ducts and pipes from the commands.</summary>
  public class IfcInsertElementsTests
  {
    /// <summary>Answers the message boxes the test's thread opens next, in order; returns their texts.</summary>
    internal static List<string> AnswerMessageBoxes(params DialogResult[] answers)
    {
      var texts = new List<string>();
      // Answers are used in the order the boxes appear: the first box gets the first answer.
      var queue = new Queue<DialogResult>(answers);
      var timer = new Timer { Interval = 50 };
      timer.Tick += (s, e) =>
      {
        Form box;
        try
        {
          // InvokeRequired excludes forms owned by other threads, so boxes opened by tests running
          // in parallel are left alone.
          box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm" && f.Visible && !f.InvokeRequired);
        }
        catch (System.InvalidOperationException)
        {
          return; // forms of other tests' threads opened or closed meanwhile: look again next tick
        }
        // Once every answer has been used, later boxes are left unanswered.
        if (box == null || queue.Count == 0)
          return;
        // The text is each child control's text joined with spaces, followed by the box's caption.
        texts.Add(string.Join(" ", box.Controls.Cast<Control>().Select(c => c.Text)) + " " + box.Text);
        box.DialogResult = queue.Dequeue();
        // The timer stops itself after the last answer, so a test passes exactly as many answers
        // as it expects boxes.
        if (queue.Count == 0)
        {
          timer.Stop();
          timer.Dispose();
        }
      };
      timer.Start();
      // The list is still empty here; it fills as boxes are answered during the command.
      return texts;
    }

    private static Result Run(IExternalCommand command, UIApplication application)
    {
      string message = "";
      return command.Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    [Fact]
    public void ASelectedDuctPlaceholderBecomesADuctAlongItsLongEdgesAndIsDeleted()
    {
      UIApplication application = TestModel.Open("ifc-placeholders.xml", 3001);
      Document document = application.ActiveUIDocument.Document;
      // Yes answers the command's question and OK the message that follows.
      AnswerMessageBoxes(DialogResult.Yes, DialogResult.OK);

      Result result = Run(new IfcToDuctsCommand(), application);

      Assert.Equal(Result.Succeeded, result);
      Assert.Null(document.GetElement(new ElementId(3001)));
      Duct duct = new FilteredElementCollector(document).OfClass(typeof(Duct)).Cast<Duct>().Single();
      Assert.Equal(500, duct.GetTypeId().IntegerValue);
      Line line = (Line)((LocationCurve)duct.Location).Curve;
      XYZ[] ends = { line.GetEndPoint(0), line.GetEndPoint(1) };
      // Each end is checked without assuming the line's direction.
      Assert.Contains(ends, p => p.IsAlmostEqualTo(new XYZ(0, 2, 8.25)));
      Assert.Contains(ends, p => p.IsAlmostEqualTo(new XYZ(10, 2, 8.25)));
      // Metric duct sizes are rounded to 10 mm: 1 ft (304.8 mm) gives 300 mm, 0.5 ft 150 mm.
      Assert.Equal(300 / 304.8, duct.get_Parameter(BuiltInParameter.RBS_CURVE_WIDTH_PARAM).AsDouble(), 6);
      Assert.Equal(150 / 304.8, duct.get_Parameter(BuiltInParameter.RBS_CURVE_HEIGHT_PARAM).AsDouble(), 6);
      // The duct is placed on level 311.
      Assert.Equal(311, duct.ReferenceLevel.Id.IntegerValue);
    }

    [Fact]
    public void ARoundPipePlaceholderBecomesAPipeOfItsDiameterAlongItsAxis()
    {
      UIApplication application = TestModel.Open("ifc-placeholders.xml", 3003);
      Document document = application.ActiveUIDocument.Document;
      AnswerMessageBoxes(DialogResult.Yes, DialogResult.OK);

      Assert.Equal(Result.Succeeded, Run(new IfcToPipesCommand(), application));

      Assert.Null(document.GetElement(new ElementId(3003)));
      Pipe pipe = new FilteredElementCollector(document).OfClass(typeof(Pipe)).Cast<Pipe>().Single();
      Line line = (Line)((LocationCurve)pipe.Location).Curve;
      XYZ[] ends = { line.GetEndPoint(0), line.GetEndPoint(1) };
      Assert.Contains(ends, p => p.IsAlmostEqualTo(new XYZ(0, 10, 8)));
      Assert.Contains(ends, p => p.IsAlmostEqualTo(new XYZ(10, 10, 8)));
      // 0.5 ft is 152.4 mm, rounded to whole millimetres.
      Assert.Equal(152 / 304.8, pipe.get_Parameter(BuiltInParameter.RBS_PIPE_DIAMETER_PARAM).AsDouble(), 6);
    }

    [Fact]
    public void NothingChangesWhenTheQuestionIsCancelledOrNoTypeFitsTheShape()
    {
      UIApplication application = TestModel.Open("ifc-placeholders.xml", 3001);
      AnswerMessageBoxes(DialogResult.Cancel);
      // Cancelling the question returns Cancelled and keeps the placeholder.
      Assert.Equal(Result.Cancelled, Run(new IfcToDuctsCommand(), application));
      Assert.NotNull(application.ActiveUIDocument.Document.GetElement(new ElementId(3001)));

      // A box-shaped pipe placeholder is rectangular, and no pipe type is: the batch is rolled back.
      application = TestModel.Open("ifc-placeholders.xml", 3002);
      Document document = application.ActiveUIDocument.Document;
      List<string> texts = AnswerMessageBoxes(DialogResult.Yes, DialogResult.OK);
      Assert.Equal(Result.Cancelled, Run(new IfcToPipesCommand(), application));
      // Both boxes still appear even though no pipe is created.
      Assert.Equal(2, texts.Count);
      Assert.NotNull(document.GetElement(new ElementId(3002)));
      Assert.Empty(new FilteredElementCollector(document).OfClass(typeof(Pipe)));
    }
  }
}

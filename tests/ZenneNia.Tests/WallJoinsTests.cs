/*
 * Tests the wall-join commands on rooms.xml. WallJoinsConfigurationCommand saves the end choice
 * and gap. WallJoinsCommand shortens selected wall ends to the other wall's face plus the gap and
 * disjoins them. ChangeWallGapCommand re-applies a new gap, ReverseWallEndsCommand pushes a
 * shortened end through to the other wall's outer face, and RestoreWallEndsCommand brings ends and
 * joins back. Configure writes the configuration file straight into the temporary settings folder
 * the base class provides, so commands read it without the dialog.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Tallenex.Mui;
using Xunit;
using ZenneNia.Extentions.BID.WallJoins.Configuration;
using ZenneNia.Extentions.BID.WallJoins.Enums;
using ZenneNia.Extentions.Start;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Tests
{
  /// <summary>The wall-join gap, and wall ends disjoined with it, reversed, re-gapped and restored (rooms.xml: walls 200 mm wide).</summary>
  [Collection("Dialogs")]
  public class WallJoinsTests : TempSettingsFolder
  {
    /// <summary>
    /// 100 mm in feet, half the 200 mm wall width: the distance from a wall's centre line to its
    /// face.
    /// </summary>
    private const double HalfWidth = 0.328083989501312;

    private static void Configure(WallShorteningType type, double gap)
    {
      ApplicationData.SerializeXml(new WallJoinsConfiguration { ShorteringType = type, GapDistanceInFeet = gap }, "WallJoinsConfiguration.xml");
    }

    private static Result Run(IExternalCommand command, UIApplication application)
    {
      string message = "";
      return command.Execute(Session.CreateCommandData(application), ref message, new ElementSet());
    }

    private static Curve Line(UIApplication application, int id)
    {
      return ((LocationCurve)application.ActiveUIDocument.Document.GetElement(new ElementId(id)).Location).Curve;
    }

    private static void AssertPoint(double x, double y, XYZ point)
    {
      // Three decimals in feet is about 0.3 mm, enough to tell the 0.1 and 0.3 ft gaps apart.
      Assert.Equal(x, point.X, 3);
      Assert.Equal(y, point.Y, 3);
    }

    [Fact]
    public void TheDialogShowsTheSavedEndsOrBothAndOKKeepsThemWithTheGapTypedInTheProjectsUnit()
    {
      UIApplication application = TestModel.Open("rooms.xml");
      string shown = null;
      OpenDialog.Answer<FormGetValueComboBoxEPP>(form =>
      {
        // With no saved configuration the dialog starts at a zero gap; the end choice it shows is
        // checked after the run.
        Assert.Equal("0", form.tbValue.Text);
        shown = form.comboBoxValues.Text;
        form.tbValue.Text = "50";
        ((Button)form.AcceptButton).PerformClick();
      });

      Assert.Equal(Result.Succeeded, Run(new WallJoinsConfigurationCommand(), application));
      Assert.Equal(Localization.GetString("globalCaptionBothEnds"), shown);
      Assert.Equal(WallShorteningType.AtBothEnds, WallJoinsConfiguration.GetConfiguration().ShorteringType);
      // The gap is typed in the project's unit, millimetres, and stored in feet: 50 mm is about
      // 0.164 ft.
      Assert.Equal(50 / 304.8, WallJoinsConfiguration.GetConfiguration().GapDistanceInFeet, 9);

      Configure(WallShorteningType.AtStartPoint, 0.1);
      OpenDialog.Answer<FormGetValueComboBoxEPP>(form =>
      {
        shown = form.comboBoxValues.Text;
        ((Button)form.AcceptButton).PerformClick();
      });
      // Only the shown text and the kept end choice matter here, so the result is not checked.
      Run(new WallJoinsConfigurationCommand(), application);
      Assert.Equal(Localization.GetString("globalCaptionStartPoint"), shown);
      Assert.Equal(WallShorteningType.AtStartPoint, WallJoinsConfiguration.GetConfiguration().ShorteringType);
    }

    [Fact]
    public void EndsMeetingWallSidesAreShortenedToTheGapRegappedAndRestored()
    {
      UIApplication application = TestModel.Open("rooms.xml", 705);
      Configure(WallShorteningType.AtBothEnds, 0.1);

      Assert.Equal(Result.Succeeded, Run(new WallJoinsCommand(), application));
      // Wall 705 runs along x = 15 from y 0 to 20. Its start stops at the face 0.328 ft away plus
      // the 0.1 ft gap, near 0.428.
      AssertPoint(15, HalfWidth + 0.1, Line(application, 705).GetEndPoint(0));
      AssertPoint(15, 20 - HalfWidth - 0.1, Line(application, 705).GetEndPoint(1));
      // An empty join list at the start shows the end was disjoined as well as shortened.
      Assert.True(((LocationCurve)application.ActiveUIDocument.Document.GetElement(new ElementId(705)).Location).get_ElementsAtJoin(0).IsEmpty);

      Configure(WallShorteningType.AtBothEnds, 0.3);
      Assert.Equal(Result.Succeeded, Run(new ChangeWallGapCommand(), application));
      // Re-gapping moves the ends from the original wall faces, not from the already shortened
      // ends, so 0.3 replaces 0.1 instead of adding to it.
      AssertPoint(15, HalfWidth + 0.3, Line(application, 705).GetEndPoint(0));
      AssertPoint(15, 20 - HalfWidth - 0.3, Line(application, 705).GetEndPoint(1));

      Assert.Equal(Result.Succeeded, Run(new RestoreWallEndsCommand(), application));
      AssertPoint(15, 0, Line(application, 705).GetEndPoint(0));
      AssertPoint(15, 20, Line(application, 705).GetEndPoint(1));
      // Restore must rejoin the end as well as bring back its full length.
      Assert.False(((LocationCurve)application.ActiveUIDocument.Document.GetElement(new ElementId(705)).Location).get_ElementsAtJoin(0).IsEmpty);
    }

    [Fact]
    public void AShortenedCornerEndIsReversedToReachTheOtherWallsOuterFace()
    {
      UIApplication application = TestModel.Open("rooms.xml", 701);
      Configure(WallShorteningType.AtStartPoint, 0.1);

      Run(new WallJoinsCommand(), application);
      AssertPoint(0, HalfWidth + 0.1, Line(application, 701).GetEndPoint(0));
      // AtStartPoint leaves the end at y 20 untouched.
      AssertPoint(0, 20, Line(application, 701).GetEndPoint(1));

      Assert.Equal(Result.Succeeded, Run(new ReverseWallEndsCommand(), application));
      // Reversing turns the 0.428 ft gap into a 0.328 ft overshoot past y 0, reaching the far face
      // of the wall it met.
      AssertPoint(0, -HalfWidth, Line(application, 701).GetEndPoint(0));
    }

    [Fact]
    public void WithoutSelectedWallsNothingIsDisjoined()
    {
      string message = "";
      // A failing command sets its message through the ref parameter; that text is what is
      // checked.
      Assert.Equal(Result.Failed, new WallJoinsCommand().Execute(Session.CreateCommandData(TestModel.Open("rooms.xml", 801)), ref message, new ElementSet()));
      Assert.Equal("Select the walls.", message);
    }
  }
}

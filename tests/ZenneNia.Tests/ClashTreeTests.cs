/*
 * Runs ClashTreeCommand and reads the crossing tree off the dialog it shows, first as opened and
 * then with the Reverse box ticked. Crossings walks every node under the first root node and keeps
 * the instance nodes that have children. It maps each one's id to the sorted ids of its children.
 * A model with no crossings shows another form instead and cancels.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitStandIn;
using Xunit;
using ZenneNia.Extentions.Common.Controls;
using ZenneNia.Extentions.Start;

namespace ZenneNia.Tests
{
  /// <summary>The crossings of the pipes 5001 and 5002 with the wall 2001 of clash-tree.xml as a tree, both ways.</summary>
  [Collection("Dialogs")]
  public class ClashTreeTests
  {
    /// <summary>The texts of the nodes under the instance nodes ("type;  ID : n") of the tree, by their parents' ids.</summary>
    private static Dictionary<string, List<string>> Crossings(MODIFY2_TEST form)
    {
      // Only nodes whose text carries "ID : " and that have child nodes count, so childless
      // instance nodes and grouping nodes drop out.
      return Descendants(form.elementBrowser.bidBrowser.treeView.Nodes[0])
        .Where(n => n.Text.Contains("ID : ") && n.Nodes.Count > 0)
        .ToDictionary(n => Id(n.Text), n => n.Nodes.Cast<TreeNode>().Select(c => Id(c.Text)).OrderBy(s => s).ToList());
    }

    private static string Id(string text)
    {
      // The 5 skips the length of "ID : ", so "Pipe;  ID : 5001" gives "5001".
      return text.Substring(text.IndexOf("ID : ") + 5);
    }

    private static IEnumerable<TreeNode> Descendants(TreeNode node)
    {
      // Depth-first and parent before children: each node is followed by all of its own
      // descendants.
      return node.Nodes.Cast<TreeNode>().SelectMany(n => new[] { n }.Concat(Descendants(n)));
    }

    [Fact]
    public void TheTreeListsEachPipeWithTheWallItCrossesAndReversedTheWallWithBothPipes()
    {
      UIApplication application = TestModel.Open("clash-tree.xml");
      // The Reverse box starts as the last clash tree of the session left it.
      BidBrowserModify2.ClashDependenceSessionValue = false;
      // Both maps are filled inside the dialog callback and checked only after Execute has
      // returned.
      Dictionary<string, List<string>> forward = null, reverse = null;
      OpenDialog.Answer<MODIFY2_TEST>(form =>
      {
        try
        {
          forward = Crossings(form);
          form.elementBrowser.bidBrowser.CheckBoxInverseTreeDependence.Checked = true;
          reverse = Crossings(form);
        }
        finally
        {
          // Closing in finally lets Execute return even when reading the tree throws inside the
          // callback.
          form.Close();
        }
      });
      string message = "";
      Assert.Equal(Result.Succeeded, new ClashTreeCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));

      // Forward, each pipe is an instance node with the wall under it. Reversed, the wall is the
      // only instance node, with both pipes under it.
      Assert.Equal(2, forward.Count);
      Assert.Equal(new[] { "2001" }, forward["5001"]);
      Assert.Equal(new[] { "2001" }, forward["5002"]);
      Assert.Single(reverse);
      Assert.Equal(new[] { "5001", "5002" }, reverse["2001"]);
    }

    [Fact]
    public void AModelWithoutCrossingsSaysSoAndShowsNoTree()
    {
      UIApplication application = TestModel.Open("sample.xml");
      bool said = false;
      OpenDialog.Answer<Form>(form =>
      {
        // Any form other than the tree dialog counts as the notice that there are no crossings.
        said = !(form is MODIFY2_TEST);
        form.Close();
      });
      string message = "";
      Assert.Equal(Result.Cancelled, new ClashTreeCommand().Execute(Session.CreateCommandData(application), ref message, new ElementSet()));
      Assert.True(said);
    }
  }
}

/*
 * Carries the data shown by a tree node, namely field name, value, caption, opening and change
 * type, along with the style used to draw it. ApplyStyleToNode copies that style onto a node.
 */
using System.Drawing;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Openings;
using ZenneNia.Extentions.CutOpening;
using TelveTor.Utilities;

namespace ZenneNia.Extentions.Common.Controls.Modify3.Classes
{
  public class TreeViewTag
  {
    public string FieldName;
    public object FieldValue;
    public string Caption;
    public string NodeName;
    public OpeningInfo OpeningInf;
    public ElementChangeType ChangeType;

    public TreeViewNodeStyle Style = new TreeViewNodeStyle();

    public TreeViewTag()
    {
    }

    public TreeViewTag(string fieldName, object fieldValue, string caption = null)
    {
      FieldName = fieldName;
      FieldValue = fieldValue;
      Caption = caption;
      // Caption may be null. The text colour is set to black.
      Style.TextColor = Color.Black;
    }

    public TreeViewTag(string fieldName, object fieldValue, string caption, Color color)
    {
      FieldName = fieldName;
      FieldValue = fieldValue;
      Caption = caption;
      Style.TextColor = color;
    }

    public TreeViewTag(string fieldName, object fieldValue, string caption, TreeViewNodeStyle nodeStyle)
    {
      FieldName = fieldName;
      FieldValue = fieldValue;
      Caption = caption;
      // Keeps the caller's style instance, so later changes to it show here too.
      Style = nodeStyle;
    }

    public void ApplyStyleToNode(TreeNode node)
    {
      if (node != null)
      {
        try
        {
          node.ForeColor = Style.TextColor;
          // The font turns bold when the style asks for it or when ChangeType is None. A node not
          // yet in a tree has no TreeView font; the exception this raises is swallowed after the
          // colour has been set.
          if (Style.Bold || ChangeType == ElementChangeType.None)
          {
            node.NodeFont = new Font(node.TreeView.Font, FontStyle.Bold);
            // Assigning the text again makes the TreeView re-measure the node for the bold font.
            node.Text = node.Text;
          }
        }
        catch
        {
        }
      }
    }
  }
}

using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Revit.DB;

namespace Tallenex.Gui.Controls.SearchControl.BackgroundGroupingProgress
{
    /// <summary>
    /// A "dynamic section box" check box on a panel: while it is checked, the caller cuts the active
    /// 3D view to the elements it shows (SetSectionBox).
    /// </summary>
    public class DynamicSectionBoxCreator
    {
        public CheckBox CheckBox { get; private set; }

        public DynamicSectionBoxCreator(Control panel)
        {
            CheckBox = new CheckBox
            {
                Name = "checkBoxDynamicSectionBox",
                Text = Mui.Localization.GetString("checkBoxDynamicSectionBox", "Dynamic section box"),
                AutoSize = true
            };
            panel.Controls.Add(CheckBox);
        }

        public bool IsActive
        {
            get { return CheckBox.Checked; }
        }

        /// <summary>Cuts the 3D view to the elements' box, one foot wider on every side; in a transaction of its own when none is open.</summary>
        public static void SetSectionBox(View3D view, IEnumerable<Element> elements)
        {
            if (view == null)
                return;
            XYZ min = null, max = null;
            foreach (Element element in elements)
            {
                BoundingBoxXYZ box = element.get_BoundingBox(null);
                if (box == null)
                    continue;
                min = min == null ? box.Min : new XYZ(System.Math.Min(min.X, box.Min.X), System.Math.Min(min.Y, box.Min.Y), System.Math.Min(min.Z, box.Min.Z));
                max = max == null ? box.Max : new XYZ(System.Math.Max(max.X, box.Max.X), System.Math.Max(max.Y, box.Max.Y), System.Math.Max(max.Z, box.Max.Z));
            }
            if (min == null)
                return;
            BoundingBoxXYZ sectionBox = new BoundingBoxXYZ { Min = min - new XYZ(1, 1, 1), Max = max + new XYZ(1, 1, 1) };
            if (view.Document.IsModifiable)
            {
                view.SetSectionBox(sectionBox);
                return;
            }
            using (Transaction transaction = new Transaction(view.Document, Mui.Localization.GetString("checkBoxDynamicSectionBox", "Dynamic section box")))
            {
                transaction.Start();
                view.SetSectionBox(sectionBox);
                transaction.Commit();
            }
        }
    }
}

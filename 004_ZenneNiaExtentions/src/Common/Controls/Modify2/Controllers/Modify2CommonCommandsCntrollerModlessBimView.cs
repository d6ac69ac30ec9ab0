/*
 * Subclass of Modify2CommonCommandsCntroller that overrides InitController with an empty body.
 */
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.Geometry;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Windows.Forms;
using ZenneNia.Extentions.Common.Controls;

using System.Security.Permissions;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Architecture;

namespace ZenneNia.Extentions.Common.Controls.Modify2.Controllers
{
    public class Modify2CommonCommandsCntrollerModlessBimView : Modify2CommonCommandsCntroller
    {
        /// <summary>
        /// Does not call the base implementation and leaves the passed browser unchanged.
        /// </summary>
        public override void InitController( ref ElementBrowserModify2 elementBrowser )
        {
        }

    }

}

using System;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
    /// <summary>The compass orientation of a family instance: where its facing side points, relative to true north.</summary>
    public static partial class OrientationServices
    {
        /// <summary>Writes the compass point (N, NNE ... NNW) the instance faces into its text parameter; false when it has no facing or no such parameter.</summary>
        public static bool SaveElementOrientation(Element element, string parameterName)
        {
            Orientation orientation = GetOrientation(element);
            if (orientation == Orientation.INVALID)
                return false;
            Parameter parameter = ParameterUtils.GetParameter_InstanceOrType(element, parameterName);
            return parameter != null && parameter.StorageType == StorageType.String && parameter.Set(orientation.ToString());
        }

        /// <summary>The compass point of the instance's facing direction (project north turned by the project's angle to true north).</summary>
        public static Orientation GetOrientation(Element element)
        {
            FamilyInstance instance = element as FamilyInstance;
            if (instance == null || instance.FacingOrientation == null)
                return Orientation.INVALID;
            XYZ facing = instance.FacingOrientation;
            double angle = Math.Atan2(facing.X, facing.Y) * 180 / Math.PI;
            ProjectPosition position = element.Document.ActiveProjectLocation.GetProjectPosition(XYZ.Zero);
            angle -= position.Angle * 180 / Math.PI;
            angle = ((angle % 360) + 360) % 360;
            return (Orientation)((int)Math.Round(angle / 22.5) % 16 + 1);
        }
    }
}

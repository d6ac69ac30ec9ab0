/*
 * Contract for a host object's profile: a read-only outline, curve and plane, plus a settable
 * outline that includes openings.
 */
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Calculate.Profile
{
    public interface IHostObjectProfile
    {
        CurveArray ProfileWithOpenings { get; set; }

        CurveArray Profile { get; }

        Curve ProfileCurve { get; }

        Plane ProfilePlane { get; }

        Curve GetCurrentLayerCurve();

        Plane GetProfilePlane();
    }
}

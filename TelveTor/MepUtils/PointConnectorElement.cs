namespace TelveTor.MepUtils
{
    /// <summary>
    /// An element joined to a connector at a point (a damper keeps those it is connected to). The
    /// callers only list them, so it carries nothing more yet.
    /// </summary>
    public class PointConnectorElement
    {
    }
}

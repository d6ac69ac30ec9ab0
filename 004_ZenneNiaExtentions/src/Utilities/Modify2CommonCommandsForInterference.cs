using ZenneNia.Extentions.Common.Controls.Modify2.Controllers;

namespace ZenneNia.Extentions.Utilities
{
    /// <summary>The commands of a modeless browser of interference (clash and opening) results.</summary>
    public class Modify2CommonCommandsForInterference : Modify2CommonCommandsCntrollerModless
    {
    }
}

using Autodesk.Revit.UI;

namespace ZenneNia.Extentions.Start
{
  /// <summary>
  /// The add-in's start: puts a ribbon button for each command on the ZenneNia panel.
  /// </summary>
  public class ZenneNiaApplication : IExternalApplication
  {
    public Result OnStartup(UIControlledApplication application)
    {
      RibbonPanel panel = application.CreateRibbonPanel("ZenneNia");
      string assembly = typeof(ZenneNiaApplication).Assembly.Location;
      panel.AddItem(new PushButtonData(nameof(ConvertToFaceBasedCommand), "Wall-based to\nface-based", assembly, typeof(ConvertToFaceBasedCommand).FullName));
      return Result.Succeeded;
    }

    public Result OnShutdown(UIControlledApplication application)
    {
      return Result.Succeeded;
    }
  }
}

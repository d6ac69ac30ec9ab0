using System.IO;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ZenneNia.Extentions.InsertElements.VirtualGrid;

namespace ZenneNia.Extentions.Start
{
  /// <summary>
  /// The add-in's start: puts a ribbon button for each command on the ZenneNia panel.
  /// </summary>
  public class ZenneNiaApplication : IExternalApplication
  {
    /// <summary>The application's id in the manifest.</summary>
    public static readonly AddInId AddInId = new AddInId(new System.Guid("3f1d6c52-8a0e-4b7e-9a51-2d9f0c6e7a10"));

    public Result OnStartup(UIControlledApplication application)
    {
      RibbonPanel panel = application.CreateRibbonPanel("ZenneNia");
      AddButton<ConvertToFaceBasedCommand>(panel, "Wall-based to\nface-based");
      AddButton<CalculationStandardCommand>(panel, "Calculation\nstandard");
      AddButton<IfcToDuctsCommand>(panel, "IFC to\nducts");
      AddButton<IfcToPipesCommand>(panel, "IFC to\npipes");
      AddButton<IfcConfigureCommand>(panel, "IFC\nsettings");
      AddButton<SchemaManagerCommand>(panel, "Schema\nmanager");
      AddButton<RevitExtensionsDynamicUpdateCommand>(panel, "Dynamic updates\noff");
      AddButton<KeyboardShortcutsCommand>(panel, "Keyboard\nshortcuts");
      AddButton<VersionCheckCommand>(panel, "Check for\nupdates");
      AddButton<SortMarkCommand>(panel, "Sort\nmark");
      AddButton<ModifyCommand>(panel, "Modify");
      AddButton<ModifyModelessCommand>(panel, "Modify\n(modeless)");
      AddButton<AnalyseQuantitiesCommand>(panel, "Analyse\nquantities");
      AddButton<BidDataCommand>(panel, "BID data");
      AddButton<BidDataModelessCommand>(panel, "BID data\n(modeless)");
      AddButton<UValueCommand>(panel, "U-value");
      AddButton<CutOpeningsCommand>(panel, "Cut\nopenings");
      AddButton<ImportOpeningsCommand>(panel, "Import\nopenings");
      AddButton<UpdateOpeningsCommand>(panel, "Update\nopenings");
      AddButton<StructuralOpeningsCommand>(panel, "Structural\nopenings");
      AddButton<ClashTreeCommand>(panel, "Clash\ntree");
      AddButton<TypeMappingCommand>(panel, "Type\nmapping");
      AddButton<WallJoinsConfigurationCommand>(panel, "Wall join\ngap");
      AddButton<WallJoinsCommand>(panel, "Disjoin\nwall ends");
      AddButton<ReverseWallEndsCommand>(panel, "Reverse\nwall ends");
      AddButton<RestoreWallEndsCommand>(panel, "Restore\nwall ends");
      AddButton<ChangeWallGapCommand>(panel, "Change\nwall gap");
      AddButton<RadiatorsUnderWindowsCommand>(panel, "Radiators under\nwindows");
      AddButton<OpeningAreasCommand>(panel, "Opening\nareas");
      AddButton<FloorElevationsCommand>(panel, "Floor\nelevations");
      AddButton<AreaSettingsCommand>(panel, "Area\nsettings");
      AddButton<FormulaDataCommand>(panel, "Recalculate\nformulas");
      AddButton<VirtualGridInSpaceCommand>(panel, "Virtual grid\nin space");
      AddButton<VirtualGridOnWallCommand>(panel, "Virtual grid\non wall");
      AddButton<VirtualGridEditCommand>(panel, "Edit virtual\ngrid");
      AddButton<VirtualGridRefreshCommand>(panel, "Refresh virtual\ngrids");
      AddButton<VirtualGridSelectCommand>(panel, "Select virtual\ngrid members");
      AddButton<DiffusersOnVirtualGridCommand>(panel, "Diffusers on\nvirtual grid");
      AddButton<SprinklersOnVirtualGridCommand>(panel, "Sprinklers on\nvirtual grid");
      AddButton<PlanningOriginCommand>(panel, "Load planning\norigin");
      AddButton<SmartHangersCommand>(panel, "Hangers\ngrid");
      AddButton<UpdateHangersCommand>(panel, "Update\nhangers");
      AddButton<InsertByCategoryCommand>(panel, "Insert by\ncategory rules");
      AddButton(panel, "ZenneNia.Extentions.VB.Start.InsertComponentsCommand", "Insert\ncomponents");
      AddButton(panel, "ZenneNia.Extentions.VB.Start.InsertElementsCommand", "Element\ntable");
      AddButton(panel, "ZenneNia.Extentions.VB.Start.AnalyzeQuantitiesCommand", "Quantities per\ntype");
      VirtualGridUpdater.Register(AddInId);
      return Result.Succeeded;
    }

    public Result OnShutdown(UIControlledApplication application)
    {
      VirtualGridUpdater.Unregister(AddInId);
      return Result.Succeeded;
    }

    /// <summary>A button for a command of the Visual Basic part, beside this assembly.</summary>
    private static void AddButton(RibbonPanel panel, string className, string text)
    {
      string assembly = Path.Combine(Path.GetDirectoryName(typeof(ZenneNiaApplication).Assembly.Location), "ZenneNia.Extentions.VB.dll");
      panel.AddItem(new PushButtonData(className.Substring(className.LastIndexOf('.') + 1), text, assembly, className));
    }

    private static void AddButton<TCommand>(RibbonPanel panel, string text) where TCommand : IExternalCommand
    {
      panel.AddItem(new PushButtonData(typeof(TCommand).Name, text, typeof(TCommand).Assembly.Location, typeof(TCommand).FullName));
    }
  }
}

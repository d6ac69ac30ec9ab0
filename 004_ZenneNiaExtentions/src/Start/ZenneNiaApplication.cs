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
      AddButton<CutOpeningsCommand>(panel, "Cut\nopenings");
      AddButton<ImportOpeningsCommand>(panel, "Import\nopenings");
      AddButton<UpdateOpeningsCommand>(panel, "Update\nopenings");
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
      return Result.Succeeded;
    }

    public Result OnShutdown(UIControlledApplication application)
    {
      return Result.Succeeded;
    }

    private static void AddButton<TCommand>(RibbonPanel panel, string text) where TCommand : IExternalCommand
    {
      panel.AddItem(new PushButtonData(typeof(TCommand).Name, text, typeof(TCommand).Assembly.Location, typeof(TCommand).FullName));
    }
  }
}

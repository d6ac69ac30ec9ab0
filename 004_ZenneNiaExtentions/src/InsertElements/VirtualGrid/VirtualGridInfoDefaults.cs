using Autodesk.Revit.DB;
using TelveTor.ElementUtils;
using ZenneNia.Extentions.Utilities;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    /// <summary>
    /// The settings a new virtual grid starts with, one set for grids in a space and one for grids
    /// on a wall, each kept in its settings file once saved (lengths in feet).
    /// </summary>
    public class VirtualGridInfoDefaults
    {
        private const string SpaceFileName = "VirtualGridDefaultsSpace.xml";
        private const string WallFileName = "VirtualGridDefaultsWall.xml";

        public double Distance_X = 13.123359580039999;
        public double Distance_Y = 13.123359580039999;
        public double Distances_Round_To = 0.1640419947505;
        public double Min_Distance_From_Wall;
        public double Diffuser_Elevation = 5.905511811018;
        public int MaximumCountX = GlobalParametersVG.VirtualGridMaxXYCount;
        public int MaximumCountY = GlobalParametersVG.VirtualGridMaxXYCount;

        /// <summary>The saved defaults for grids in a space, else the built-in ones.</summary>
        public static VirtualGridInfoDefaults GetVirtualGridDefaultsSpace(Document doc)
        {
            return Read(SpaceFileName);
        }

        /// <summary>The saved defaults for grids on a wall, else the built-in ones.</summary>
        public static VirtualGridInfoDefaults GetVirtualGridDefaultsWall(Document doc)
        {
            return Read(WallFileName);
        }

        public static void SetVirtualGridDefaultsSpace(VirtualGridInfoDefaults defaults)
        {
            ApplicationData.SerializeXml(defaults, SpaceFileName);
        }

        public static void SetVirtualGridDefaultsWall(VirtualGridInfoDefaults defaults)
        {
            ApplicationData.SerializeXml(defaults, WallFileName);
        }

        private static VirtualGridInfoDefaults Read(string fileName)
        {
            return ApplicationData.DeserializeXml(typeof(VirtualGridInfoDefaults), fileName, true) as VirtualGridInfoDefaults
                ?? new VirtualGridInfoDefaults();
        }
    }
}

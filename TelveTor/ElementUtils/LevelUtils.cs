using System;
using System.Linq;
using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils
{
    /// <summary>The level an element stands on, and levels by elevation.</summary>
    public static class LevelUtils
    {
        private const double Tolerance = 1e-6;

        /// <summary>
        /// The element's level: a room's or space's, a duct's or pipe's reference level, its own, else its
        /// host's (a beam's host is its reference level); null when none.
        /// </summary>
        public static Level Level(Element element)
        {
            if (element == null) return null;
            SpatialElement spatialElement = element as SpatialElement;
            if (spatialElement != null && spatialElement.Level != null) return spatialElement.Level;
            MEPCurve mepCurve = element as MEPCurve;
            if (mepCurve != null && mepCurve.ReferenceLevel != null) return mepCurve.ReferenceLevel;
            Level level = element as Level ?? element.Document.GetElement(element.LevelId) as Level;
            if (level != null) return level;
            FamilyInstance instance = element as FamilyInstance;
            return instance != null && instance.Host != null && instance.Host.Id != element.Id ? Level(instance.Host) : null;
        }

        public static Level GetLevel(this Element element)
        {
            return Level(element);
        }

        public static string GetLevelName(Element element)
        {
            Level level;
            return GetLevelName(element, out level);
        }

        /// <summary>The name of the element's level, which is also returned; null when it has none.</summary>
        public static string GetLevelName(Element element, out Level level)
        {
            level = Level(element);
            return level == null ? null : level.Name;
        }

        /// <summary>
        /// The highest level at or below the elevation (below true), else the nearest level; null when the
        /// document has none below and lowestWhenNoneBelow is false.
        /// </summary>
        public static Level GetLevelByElevation(double elevation, bool below, Document document, bool lowestWhenNoneBelow = false)
        {
            var levels = new FilteredElementCollector(document).OfClass(typeof(Level)).Cast<Level>().OrderBy(l => l.Elevation).ToList();
            if (levels.Count == 0) return null;
            if (!below) return levels.OrderBy(l => Math.Abs(l.Elevation - elevation)).First();
            Level found = levels.LastOrDefault(l => l.Elevation <= elevation + Tolerance);
            return found ?? (lowestWhenNoneBelow ? levels[0] : null);
        }
    }
}

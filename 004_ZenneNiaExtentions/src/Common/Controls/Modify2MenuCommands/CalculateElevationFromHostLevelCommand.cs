/*
 * Computes how high a hosted element sits above its host's level and writes that height into a
 * named parameter; the file also builds the menu item for the command and has a helper that binds
 * shared parameters. The height comes from projecting the element's location point onto the host's
 * location curve and subtracting the elevation of the host's level. NaN marks any case where this
 * cannot be done. The list overload passes each element to the single-element writer, which
 * converts to display units only when the target is a string. CreateSharedParameters switches the
 * application's shared parameter file for a time, reads the definitions in it and creates them for
 * the given categories.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Tallenex.Mui;
using ZenneNia.Extentions.Utilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.ElementUtils.GeometryUtils;
using TelveTor.Geometry;
using Autodesk.Revit.DB;
using ZenneNia.UnitUtilities;

namespace ZenneNia.Extentions.Common.Controls.Modify2MenuCommands
{
  public class CalculateElevationFromHostLevelCommand
  {
    public static ToolStripMenuItem GetToolStripItem()
    {
      ToolStripMenuItem item = new ToolStripMenuItem();

      item = new ToolStripMenuItem();
      item.Name = "menuItemCalcElevationFromHostLevel";
      item.Size = new System.Drawing.Size(203, 22);
      item.Text = Localization.GetString("menuItemCalcElevationFromHostLevel");
      return item;
    }

    /// <summary>
    /// Each element is handled by the overload below, which catches its own exceptions, so one
    /// failing element does not stop the rest.
    /// </summary>
    public static void CalculateElevation(List<Element> elements, string parameterName, StorageType st = StorageType.String)
    {
      try
      {
        if (elements != null && !string.IsNullOrWhiteSpace(parameterName))
        {
          foreach (Element el in elements)
            CalculateElevation(el, parameterName, st);
        }
      }
      catch
      {
      }
    }

    public static void CalculateElevation(Element el, string parameterName, StorageType st = StorageType.String)
    {
      try
      {
        if (el != null && !string.IsNullOrWhiteSpace(parameterName))
        {
          double elevation = CalculateElevation(el);

          // NaN means no elevation could be found, and the parameter is left unchanged.
          if (!double.IsNaN(elevation))
          {
            // String parameters get the value converted from internal units to the document's
            // length display units with rounding, then formatted by ToString in the current
            // culture. Other storage types receive the raw internal value.
            if (st == StorageType.String)
            {
              elevation = elevation.ConvertFromApiWithRounding(el.Document.GetDisplayUnitType(UnitType.UT_Length), UnitType.UT_Length, el.Document);
              ParameterUtils.SetParameterValue(el, parameterName, elevation.ToString());
            }
            else
            ParameterUtils.SetParameterValue(el, parameterName, elevation);
          }
        }
      }
      catch
      {
      }
    }

    /// <summary>
    /// Returns NaN when the element, its location point, its host, the host's location curve or the
    /// host's level is missing, or when any step throws.
    /// </summary>
    public static double CalculateElevation(Element el)
    {
      double elevation = double.NaN;
      try
      {
        if (el != null)
        {
          XYZ point = el.GetLocationPointPoint();

          if (point != null)
          {
            Element host = el.GetHostElement();

            if (host != null)
            {
              Curve cu = host.GetLocationCurveCurveRecalculated();

              if (cu != null)
              {
                Level l = host.GetLevel();

                if (l != null)
                {
                  XYZ projectedPoint = cu.GetPointProjected(point);
                  // For example, a point projected to Z = 12.0 on a host whose level is at 10.0
                  // gives 2.0, in internal units.
                  elevation = projectedPoint.Z - l.Elevation;
                }
              }
            }
          }
        }
      }
      catch
      {
      }
      return elevation;
    }

    public static void CreateSharedParameters(Document doc, List<Category> categories, string fullFileName, string oriShared,
      BuiltInParameterGroup pg = BuiltInParameterGroup.PG_DATA)
    {
      if (categories != null && categories.Count > 0)
      {
        try
        {
          // Nothing happens unless categories is non-empty and the file exists. Exceptions are
          // swallowed.
          if (File.Exists(fullFileName))
          {
            Dictionary<string, Dictionary<string, SharedParameters.Definition>> definitionsByGroups = new Dictionary<string, Dictionary<string, SharedParameters.Definition>>();

            #region categories

            CategorySet elementsCategories = new CategorySet();
            categories.ForEach(x => elementsCategories.Insert(x));
            #endregion categories

            // Points the application at the given file so that OpenSharedParameterFile reads it.
            // The original file name is restored after creation.
            doc.Application.SharedParametersFilename = fullFileName;

            DefinitionFile df = doc.Application.OpenSharedParameterFile();

            if (df != null)
            {
              foreach (DefinitionGroup dg in df.Groups)
              {
                // There is one inner dictionary per group, keyed by parameter name, and a repeated
                // name in a group overwrites the earlier entry. Every definition gets the same
                // categories and parameter group.
                definitionsByGroups.Add(dg.Name, new Dictionary<string, SharedParameters.Definition>());
                foreach (Definition de in dg.Definitions)
                {
                  ExternalDefinition ed = de as ExternalDefinition;
                  if (ed != null)
                  {
                    definitionsByGroups[dg.Name][ed.Name] = new SharedParameters.Definition(
                      ed.Name,
                      ed.ParameterType,
                      elementsCategories,
                      pg,
                      true,
                      false
                      );
                  }
                }
              }
            }

            string s = string.Empty;
            if (elementsCategories != null && elementsCategories.Size > 0)
            {
              foreach (KeyValuePair<string, Dictionary<string, SharedParameters.Definition>> item in definitionsByGroups)
              {
                // Each group is created separately, with rebinding on and family, project and
                // table bindings off.
                SharedParameters.CreateSharedParametersNew(doc, fullFileName, item.Key, item.Value, createFamilyParameterBinding: false, createProjectParameterBinding: false,
                  rebind: true, force: false, addToGroundFloorConstruction: false, assignToTableColumns: false);
              }

              s = SharedParameters.CreatedParameters;
            }
            doc.Application.SharedParametersFilename = oriShared;
          }
        }
        catch
        {
        }
      }
    }
  }
}

/*
 * Writes a value back to an element's parameter, the reverse of
 * SMParameterReader.GetParameterValueAsDBValue. The parameter is found by InternalName on the
 * instance, or failing that on its type element, and a DBNull value clears it.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Architecture;
using Microsoft.VisualBasic;
using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using ZenneNia.Extentions.Common.Controls.SortMark.Config.Enums;
using ZenneNia.UnitUtilities;
using TelveTor.ElementUtils;
using TelveTor.Geometry;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Controllers
{
    public class SMParameterWriter
    {
        public static void SetParameterValueFromDBValue(Element element, SMParameter param, object value)
        {
            // Only InternalName is used, so the entry's Source and Type are ignored and the lookup
            // always targets this element and its type.
            Parameter p = element.GetParameter(param.InternalName);
            if (p == null)
            {
                // A failure to reach the type element, including a null type, is swallowed, and
                // nothing is written.
                try
                {
                    p = element.GetObjectTypeAsElement().GetParameter(param.InternalName);
                }
                catch
                {
                }
            }
            if (p != null)
            {
                if (Information.IsDBNull(value))
                {
                    // DBNull is passed to Set as a null string, whatever the parameter's storage
                    // type.
                    p.Set(Convert.ToString(null));
                }
                else
                {
                    // Conversion follows the found parameter's own storage type. Convert.ToInt32
                    // rounds to even, so 2.5 writes 2 and 3.5 writes 4, and ElementId or None
                    // storage is left unchanged.
                    switch (p.StorageType)
                    {
                        case StorageType.Integer:
                            {
                                p.Set(Convert.ToInt32(value));
                                break;
                            }
                        case StorageType.Double:
                            {
                                p.Set(Convert.ToDouble(value));
                                break;
                            }
                        case StorageType.String:
                            {
                                p.Set(Convert.ToString(value));
                                break;
                            }
                        default:
                            break;
                    }
                }
            }
        }
    }
}

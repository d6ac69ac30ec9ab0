/*
 * Builds the list of parameters a user can pick for sorting or marking a set of Revit elements.
 * CollectParameters first thins the input to one element per GetElementUniqueSpecificId value,
 * keeping extra rebars whose shape is new. It then merges each survivor's integer, double, string
 * and element-id instance and type parameters with the config's predefined entries. For each
 * survivor it also probes the predefined and sort-mark entries against the instance, type, family,
 * host, host type or space, setting their Exists flag and, where allowed, their display name. The
 * list is filtered only after the loop, so a flag set by any one element counts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using ZenneNia.Extentions.Common.Controls.SortMark.Config.Enums;
using TelveTor.Geometry;
using TelveTor.ElementUtils;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Controllers
{
    /// <summary>
    /// Static helpers with no state of their own, though CollectParameters sets flags on
    /// SMParameter objects held by the config it receives, so those changes outlive the call.
    /// </summary>
    class SMParameterAnalizer
    {
        /// <summary>
        /// Keeps the first element for each GetElementUniqueSpecificId value, in input order, and
        /// also keeps a rebar with an already-seen id when its shape has not appeared yet. Example:
        /// rebars A (id 1, shape S1), B (id 1, shape S2) and C (id 1, shape S1) give A and B. An
        /// empty input gives an empty list.
        /// </summary>
        public static List<Element> GetElementsWithUniqueObjectTypes(List<Element> elements)
        {
            var uniqueElementsList = new List<Element>();
            var globalIds = new HashSet<string>();
            // Holds the shapes seen so far and is filled only by rebars that have a shape, whether
            // or not their id was new.
            var globalShapeIds = new ElementSet();

            foreach (var el in elements)
            {
                var globalId = el.GetElementUniqueSpecificId();
                if (el is Rebar)
                {
                    var rebar = el as Rebar;
                    var rebarShape = rebar.GetRebarShape();
                    if (rebarShape != null)
                    {
                        if (!globalIds.Contains(globalId))
                        {
                            uniqueElementsList.Add(el);
                            globalIds.Add(globalId);
                            // The shape is recorded even when the id is new, so a later rebar with
                            // the same id and shape is skipped.
                            if (!globalShapeIds.Contains(rebarShape)) globalShapeIds.Insert(rebarShape);
                        }
                        else
                        {
                            if (!globalShapeIds.Contains(rebarShape))
                            {
                                uniqueElementsList.Add(el);
                                globalShapeIds.Insert(rebarShape);
                            }
                        }
                    }
                    else
                    {
                        if (!globalIds.Contains(globalId))
                        {
                            uniqueElementsList.Add(el);
                            globalIds.Add(globalId);
                        }
                    }
                }
                else
                {
                    if (!globalIds.Contains(globalId))
                    {
                        uniqueElementsList.Add(el);
                        globalIds.Add(globalId);
                    }
                }
            }
            return uniqueElementsList;
        }

        /// <summary>
        /// The localized prefixes are fetched once and passed down, with the English text as the
        /// fallback. The predefined parameters from the config seed the list, and each unique
        /// element then adds its instance and type parameters without duplicates.
        /// </summary>
        public static SMParameters CollectParameters(SMConfig config, List<Element> elements)
        {
            string prefixInstance = Tallenex.Mui.Localization.GetString("SortMark_ParameterPrefix_Instance", "Instance");
            string prefixType = Tallenex.Mui.Localization.GetString("SortMark_ParameterPrefix_Type", "Type");
            string prefixFamily = Tallenex.Mui.Localization.GetString("SortMark_ParameterPrefix_Family", "Family");
            string prefixHost = Tallenex.Mui.Localization.GetString("SortMark_ParameterPrefix_Host", "Host");
            string prefixSpace = Tallenex.Mui.Localization.GetString("SortMark_ParameterPrefix_Space", "Space");

            List<Element> uniqueElementsList = GetElementsWithUniqueObjectTypes(elements);
            SMParameters predefinedParameters = config.GetBuildInParameters();
            // Holds only the sort-mark entry. It is probed like the predefined ones so that its
            // Exists flag and display name are set on the config, but this collection itself is
            // not merged into the result.
            SMParameters checkPredefinedParameters = new SMParameters();
            checkPredefinedParameters.Add(config.PredefinedParameters.ParameterSortMark);

            SMParameters allParams = new SMParameters();
            allParams.AddRangeIfNotContains(predefinedParameters);
            foreach (Element element in uniqueElementsList)
            {
                allParams.AddRangeIfNotContains(CollectElementPublicParameters(config, element, SMParameter.ParameterSource.Instance, prefixInstance, prefixType, prefixFamily, prefixHost, prefixSpace));
                Element elementType = element.GetObjectTypeAsElement();
                // Elements without a type element contribute only their instance parameters.
                if (elementType != null) allParams.AddRangeIfNotContains(CollectElementPublicParameters(config, elementType, SMParameter.ParameterSource.Type, prefixInstance, prefixType, prefixFamily, prefixHost, prefixSpace));
                // This runs per element, so a predefined entry counts as existing once any unique
                // element can supply it with the expected storage type.
                CollectCheckPredefinedParams(element, predefinedParameters, prefixInstance, prefixType, prefixFamily, prefixHost, prefixSpace);
                CollectCheckPredefinedParams(element, checkPredefinedParameters, prefixInstance, prefixType, prefixFamily, prefixHost, prefixSpace);

                // The three room entries are marked existing and added for any element without
                // being probed. With an empty input they are neither marked nor added here.
                config.PredefinedParameters.ParameterRoomNumber.Exists = true;
                allParams.AddIfNotContains(config.PredefinedParameters.ParameterRoomNumber);
                config.PredefinedParameters.ParameterRoomName.Exists = true;
                allParams.AddIfNotContains(config.PredefinedParameters.ParameterRoomName);
                config.PredefinedParameters.ParameterRoomId.Exists = true;
                allParams.AddIfNotContains(config.PredefinedParameters.ParameterRoomId);
            }
            // Must follow the loop, because the Exists flags are final only after every element
            // has been probed.
            allParams.RemoveNotExisting();
            return allParams;
        }

        /// <summary>
        /// Turns each qualifying parameter of one element into a new SMParameter tagged with the
        /// given source. The prefix switch covers every source, but CollectParameters passes only
        /// Instance and Type, giving names such as "Instance: Mark" or "Type: Width".
        /// </summary>
        private static SMParameters CollectElementPublicParameters(SMConfig config, Element element, SMParameter.ParameterSource source, string prefixInstance, string prefixType, string prefixFamily, string prefixHost, string prefixSpace)
        {
            SMParameters public_parameters = new SMParameters();
            foreach (Parameter parameter in element.ParametersSet())
            {
                // Because | binds tighter than &&, this reads as (integer or double or string or
                // element id) and the name is not "Level". Any other storage type is skipped.
                if (parameter.StorageType == StorageType.Integer | parameter.StorageType == StorageType.Double | parameter.StorageType == StorageType.String | parameter.StorageType == StorageType.ElementId && parameter.Definition.Name != "Level")
                {
                    SMParameter res = new SMParameter();
                    res.Type = SMParameter.ParameterType.Parameter;
                    res.InternalName = parameter.Definition.Name;
                    res.Source = source;
                    switch (res.Source)
                    {
                        case SMParameter.ParameterSource.Instance:
                            res.DisplayName = prefixInstance + ": " + parameter.Definition.Name;
                            break;
                        case SMParameter.ParameterSource.Type:
                            res.DisplayName = prefixType + ": " + parameter.Definition.Name;
                            break;
                        case SMParameter.ParameterSource.Family:
                            res.DisplayName = prefixFamily + ": " + parameter.Definition.Name;
                            break;
                        case SMParameter.ParameterSource.Host:
                            res.DisplayName = prefixInstance + ": " + prefixHost + " - " + parameter.Definition.Name;
                            break;
                        case SMParameter.ParameterSource.HostType:
                            res.DisplayName = prefixInstance + ": " + prefixHost + " - " + parameter.Definition.Name;
                            break;
                        case SMParameter.ParameterSource.Space:
                            res.DisplayName = prefixInstance + ": " + prefixSpace + " - " + parameter.Definition.Name;
                            break;
                        default:
                            break;
                    }
                    
                    // The cast is by numeric value, so SMParameter.ParameterStorageType must keep
                    // the same numbers as Revit's StorageType.
                    res.StorageType = (SMParameter.ParameterStorageType)parameter.StorageType;
                    // Element-id parameters keep ElementId storage but are shown as strings.
                    // SMParameterReader then returns the referenced element's name for them.
                    res.DisplayType = (parameter.StorageType == StorageType.ElementId) ? SMParameter.ParameterStorageType.String : (SMParameter.ParameterStorageType)parameter.StorageType;
                    
                    res.Exists = true;
                    public_parameters.Add(res);
                }
            }
            return public_parameters;
        }

        /// <summary>
        /// Probes each entry against the element its Source points to and updates the entry in
        /// place. A failed probe leaves Exists untouched, so a success from an earlier element is
        /// kept.
        /// </summary>
        private static void CollectCheckPredefinedParams(Element element,  SMParameters parametersToCheck, string prefixInstance, string prefixType, string prefixFamily, string prefixHost, string prefixSpace)
        {
            foreach (SMParameter param in parametersToCheck)
            {
                // Stays null for a non-family instance under Family, a missing host or a missing
                // space, which skips the entry for this element.
                Element el = null;
                switch (param.Source)
                {
                    case SMParameter.ParameterSource.Instance:
                        el = element;
                        break;
                    case SMParameter.ParameterSource.Type:
                        el = element.GetObjectTypeAsElement();
                        break;
                    case SMParameter.ParameterSource.Family:
                        if (element is FamilyInstance)
                        {
                            var instance = element as FamilyInstance;
                            if (instance.Symbol != null)
                            {
                                el = instance.Symbol.Family;
                            }
                        }
                        break;
                    case SMParameter.ParameterSource.Host:
                        ElementInfoCS elemInfo1 = ElementInfoCS.GetHostData(element);
                        el = elemInfo1.HostElement;
                        break;
                    case SMParameter.ParameterSource.HostType:
                        ElementInfoCS elemInfo2 = ElementInfoCS.GetHostData(element);
                        if (elemInfo2.HostElement != null)
                        {
                            el = elemInfo2.HostElement.GetObjectTypeAsElement();
                        }
                        break;
                    case SMParameter.ParameterSource.Space:
                        ElementInfoCS e = new ElementInfoCS(element);
                        el = e.Space;
                        break;
                    default:
                        break;
                }
                if (el != null)
                {
                    Parameter p = null;
                    switch (param.Type)
                    {
                        case SMParameter.ParameterType.Parameter:
                            p = el.GetParameter(param.InternalName);
                            break;
                        case SMParameter.ParameterType.BuiltInParameter:
                            // Enum.Parse throws when InternalName is not a BuiltInParameter name,
                            // and nothing here catches it, so the exception leaves
                            // CollectParameters.
                            BuiltInParameter bip = (BuiltInParameter)Enum.Parse(typeof(BuiltInParameter), param.InternalName);
                            p = el.GetParameter(bip);
                            break;
                    }
                    // The storage type must also match the configured one, so a same-named
                    // parameter with another storage type does not count. The comparison casts by
                    // numeric value.
                    if (p != null && p.StorageType == (StorageType)param.StorageType)
                    {
                        // Display names are rebuilt from the found parameter's own name only for
                        // entries with UseDefaultName, so custom names are left alone.
                        switch (param.Source)
                        {
                            case SMParameter.ParameterSource.Instance:
                                if (param.UseDefaultName) param.DisplayName = prefixInstance + ": " + p.Definition.Name;
                                break;
                            case SMParameter.ParameterSource.Type:
                                if (param.UseDefaultName) param.DisplayName = prefixType + ": " + p.Definition.Name;
                                break;
                            case SMParameter.ParameterSource.Family:
                                if (param.UseDefaultName) param.DisplayName = prefixFamily + ": " + p.Definition.Name;
                                break;
                            case SMParameter.ParameterSource.Host:
                                if (param.UseDefaultName) param.DisplayName = prefixInstance + ": " + prefixHost + " - " + p.Definition.Name;
                                break;
                            case SMParameter.ParameterSource.HostType:
                                if (param.UseDefaultName) param.DisplayName = prefixInstance + ": " + prefixHost + " - " + p.Definition.Name;
                                break;
                            case SMParameter.ParameterSource.Space:
                                if (param.UseDefaultName) param.DisplayName = prefixInstance + ": " + prefixSpace + " - " + p.Definition.Name;
                                break;
                            default:
                                break;
                        }
                        param.Exists = true;
                    }
                }
            }
        }
    }
}

/*
 * Switches off the dynamic-update settings held in an extensible-storage entity on a document's
 * Project Information element. The schema is found by a fixed GUID. If it is not loaded, or the
 * element carries no valid entity of it, nothing is written. Otherwise the boolean field is set
 * false, the map field is replaced by a map of four named keys all set false, and the entity is
 * stored back.
 */
using System;
using System.Collections.Generic;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace ZenneNia.Extentions.Common.REX
{
    public class RevitExtensionsDynamicUpdate
    {
        public static string ExtensionsDynamicUpdateSchemaGUID = "a374c6a6-0384-41a3-b052-7947262d222f";

        public static string FieldEnableDynamicUpdate = "EnableDynamicUpdate";

        public static string FieldEnableDynamicUpdateExtensions = "DynamicUpdateExtensions";


        /// <summary>
        /// SetEntity changes the document, so this must run inside an open transaction. Any
        /// exception, including one from a missing transaction, is swallowed and leaves the stored
        /// entity unchanged.
        /// </summary>
        public static void TurnOffRevitExtensionsDynamicUpdate(Document doc)
        {
            try
            {
                Schema revitExtensionsDynamicUpdateSchema = GetRevitExtensionsDynamicUpdateSchema();

                if (revitExtensionsDynamicUpdateSchema != null && doc != null && doc.ProjectInformation != null)
                {
                    Entity revitExtensionsDynamicUpdateEntity = doc.ProjectInformation.GetEntity(revitExtensionsDynamicUpdateSchema);
                    if (revitExtensionsDynamicUpdateEntity != null && revitExtensionsDynamicUpdateEntity.IsValid())
                    {
                        revitExtensionsDynamicUpdateEntity.Set<bool>(FieldEnableDynamicUpdate, false);
                        // A new map is written, so any keys stored earlier that are not listed
                        // here are dropped from the field.
                        IDictionary<string, bool> revitExtensionsDynamicUpdateFuturesDictionary = new Dictionary<string, bool>();

                        revitExtensionsDynamicUpdateFuturesDictionary["DReinfBeam"] = false;
                        revitExtensionsDynamicUpdateFuturesDictionary["DReinfColumn"] = false;
                        revitExtensionsDynamicUpdateFuturesDictionary["DReinfFootingSpread"] = false;
                        revitExtensionsDynamicUpdateFuturesDictionary["DReinfWall"] = false;
                        
                        revitExtensionsDynamicUpdateEntity.Set<IDictionary<string, bool>>(RevitExtensionsDynamicUpdate.FieldEnableDynamicUpdateExtensions, revitExtensionsDynamicUpdateFuturesDictionary);

                        doc.ProjectInformation.SetEntity(revitExtensionsDynamicUpdateEntity);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Schema.Lookup returns null when no schema with this GUID is in memory, which the caller
        /// treats as nothing to do.
        /// </summary>
        public static Schema GetRevitExtensionsDynamicUpdateSchema()
        {
            return Schema.Lookup(new Guid(ExtensionsDynamicUpdateSchemaGUID));
        }
    }
}

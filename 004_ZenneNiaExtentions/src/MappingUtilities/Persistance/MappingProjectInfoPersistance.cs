/*
 * Stores one MappingInfo as XML in a row of the project-information data table kept by
 * ProjectInfoPersistence, keyed by CodeID. InitPersistance creates and loads an instance for the
 * given schema identifiers. InitIfExists does so only when the project information already holds a
 * value for that field. SetOpeningInfo then adds or overwrites the row, and GetMappingInfo reads
 * it back.
 */
using System;
using System.Data;
using ZenneNia.Extentions.Common.Persistence;

namespace ZenneNia.Extentions.MappingUtilities.Persistance
{
    public class MappingProjectInfoPersistance : ProjectInfoPersistence
    {



        public static MappingProjectInfoPersistance InitPersistance(Autodesk.Revit.DB.Document document, string Mapping_SchemaName, string Mapping_FieldName, string Mapping_Documentation, Guid Mapping_Persistance_GUID)
        {


            try
            {
                MappingProjectInfoPersistance MIPP = new MappingProjectInfoPersistance();
                // InitData takes the GUID before the field name, unlike this method's own
                // parameter order; any exception yields null.
                MIPP.InitData(document, Mapping_SchemaName, Mapping_Persistance_GUID, Mapping_FieldName, Mapping_Documentation);
                return MIPP;
            }
            catch { }

            return null;


        }

        public static MappingProjectInfoPersistance InitIfExists(Autodesk.Revit.DB.Document document, string Mapping_SchemaName, string Mapping_FieldName, string Mapping_Documentation, Guid Mapping_Persistance_GUID)
        {



            try
            {
                // The schema is created if it is missing, even though this method only checks for
                // existing data.
                Autodesk.Revit.DB.ExtensibleStorage.Schema extensibleStorageSchema = TelveTor.ElementUtils.ExtensibleStorageUtils.SchemaUtils.GetOrCreateSchema(Mapping_SchemaName, Mapping_Persistance_GUID, Mapping_FieldName, Mapping_Documentation);
                if (extensibleStorageSchema != null)
                {
                    string jsoninProjectInf = TelveTor.ElementUtils.ExtensibleStorageUtils.SchemaUtils.GetEntityValueString(extensibleStorageSchema, document.ProjectInformation, Mapping_FieldName);

                    // A blank or whitespace value counts as no data, so null is returned and no
                    // instance is built.
                    if (!string.IsNullOrWhiteSpace(jsoninProjectInf))
                    {
                        return InitPersistance(document, Mapping_SchemaName, Mapping_FieldName, Mapping_Documentation, Mapping_Persistance_GUID);
                    }

                }
            }
            catch (Exception Ex)
            {
                TelveTor.DebugUtilities.DebugUtils.WriteLine(" aaaa  ", Ex);

            }

            return null;

        }



        /// <summary>
        /// Defaults kept on the instance; CodeID is the row key that SetOpeningInfo and
        /// GetMappingInfo both use.
        /// </summary>
        public string Mapping_SchemaName = "CutOpeningMappingDataSchema";
        public string Mapping_FieldName = "CutOpeningMappingDataField";
        public string Mapping_Documentation = "Schema for CutOpening element types mapping";
        public Guid Mapping_Persistance_GUID = new Guid("A490E546-E9B4-4E22-98D1-7A069B7724C8");

        public string CodeID = "E2D22849-8F60-47E6-906F-A97E8921A74A";




        public void SetOpeningInfo(MappingInfo mappingInfo)
        {


            // Nothing is written when no table is loaded or when the view cannot be built.
            if (_dataTable == null) return;

            System.Data.DataView dataView = GetDataView(CodeID);
            if (dataView == null) return;

            // With no matching row, one is added holding CodeID and the XML; with exactly one, its
            // value is replaced; with two or more, the table stays unchanged.
            if (dataView.Count == 0)
            {
                _dataTable.Rows.Add(new object[] { CodeID, ZenneNia.Extentions.Utilities.Serializer.SerializeXml(mappingInfo) });
            }
            else if (dataView.Count == 1)
            {
                dataView[0][ZenneNia.Extentions.Common.Persistence.ProjectInfoPersistence.Value_FieldName] = ZenneNia.Extentions.Utilities.Serializer.SerializeXml(mappingInfo);
            }


        }



        public MappingInfo GetMappingInfo()
        {

            System.Data.DataTable table = GetDataTableMain();

            foreach (System.Data.DataRow row in table.Rows)
            {

                // The first row whose code matches wins; a blank value or XML that fails to parse
                // returns null without checking later rows.
                if (row[ZenneNia.Extentions.Common.Persistence.ProjectInfoPersistence.Code_FieldName].ToString() == CodeID)
                {

                    MappingInfo openingInfo = null;
                    try

                    {

                        if (!string.IsNullOrWhiteSpace(row[ZenneNia.Extentions.Common.Persistence.ProjectInfoPersistence.Value_FieldName].ToString()))
                        {


                            openingInfo = (TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(row[ZenneNia.Extentions.Common.Persistence.ProjectInfoPersistence.Value_FieldName].ToString(), typeof(MappingInfo)) as MappingInfo);
                        }
                    }
                    catch { }

                    return openingInfo;

                }


            }


            // Null when no row carries CodeID.
            return null;


        }



    }
}

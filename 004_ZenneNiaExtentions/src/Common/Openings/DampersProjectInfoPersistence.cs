/*
 * Keeps fire damper records in the project's extensible storage. It reuses the base class's
 * XML-backed Main table and adds a DamperInfo column that holds each damper's DamperInfo as XML,
 * keyed by its unique id in the Code column. Init loads or creates that table and collects
 * information on the documents behind the Revit link instances. Callers read rows with the
 * GetDamperInfo overloads and GetAllDamperInfo, change them with SetDamperInfo and
 * RemoveDamperInfo, and write them back through the base Serialize or RefreshSerialization.
 */
namespace ZenneNia.Extentions.Common.Openings
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Data;
    using ZenneNia.Extentions.Common.Persistence;
    using TelveTor.DebugUtilities;
    using TelveTor.ElementExtentions;
    using TelveTor.ElementUtils;
    using TelveTor.ElementUtils.ExtensibleStorageUtils;
    using TelveTor.Utilities.SerializationUtils;
    using Autodesk.Revit.DB;
    using Autodesk.Revit.DB.ExtensibleStorage;

    public class DampersProjectInfoPersistence : ZenneNia.Extentions.Common.Persistence.ProjectInfoPersistence
    { 
        //Inserted FireDamper SchemaName
        public static string FireDamper_SchemaName = "CutOpeningFireDamperDataSchema";

        //Inserted FireDamper Guid
        public static Guid FireDamper_Persistance_GUID = new Guid("E2D20935-D4C0-429F-BD52-5D73AA1EA4A9");

        //Inserted FireDamper FieldName
        public static string FireDamper_FieldName = "CutOpeningFireDamperDataField";

        //Documentation
        public static string FireDamper_Documentation = "Schema for inserted fire dampers and assotia";

        /// <summary>
        /// Column added next to Code and Value; each cell holds one DamperInfo as XML, and a blank
        /// cell counts as no info.
        /// </summary>
        private static string DamperInfo_FieldName = "DamperInfo";

        
        //list of documents that contain connecto models to subject document (that contains current schema)
        public List<DocumentInfo> LinkedDocumentInformationData;

        /// <summary>
        /// Builds the instance by loading the table through the base InitData, adding the
        /// DamperInfo column and gathering linked-document information. Any exception is logged.
        /// initNewOnFailure then picks between null and an empty instance; that instance has a null
        /// table, so SetDamperInfo does nothing on it.
        /// </summary>
        public static DampersProjectInfoPersistence Init(Document document, bool initNewOnFailure)
        {
            try
            {
                DampersProjectInfoPersistence data = new DampersProjectInfoPersistence();

                data.InitData(document, FireDamper_SchemaName, FireDamper_Persistance_GUID, FireDamper_FieldName,
                               FireDamper_Documentation);

                // A fresh table from InitData has only Code and Value, and stored XML need not
                // contain this column, so it is added before any row uses it.
                if (!data._dataTable.Columns.Contains(DamperInfo_FieldName))
                {
                    data._dataTable.Columns.Add(DamperInfo_FieldName, typeof(string));
                }



                //get linked documents
                FilteredElementCollector rs = new FilteredElementCollector(document);

                //get all elements that are rs link instances
                IList<Element> allRevitLinks =
                    rs.OfCategory(BuiltInCategory.OST_RvtLinks)
                        .OfClass(typeof(Instance)).ToElements();

                // Resolves the link instances collected above to their documents and records their
                // information relative to this document.
                data.LinkedDocumentInformationData =
                    DocumentInfo.GetLinkedDocumentsInformation(document,
                                                               DocumentUtils.GetLinkedDocumentsFromLinkElements(allRevitLinks, document));

                return data;
            }

            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
            if (initNewOnFailure)
            {
                return new DampersProjectInfoPersistence();
            }
            return null;

        }

        /// <summary>
        /// Calls Init only when the project information already holds a non-blank string in the
        /// damper field. Documents without damper data, and any error, give null instead of a new
        /// empty table.
        /// </summary>
        public static DampersProjectInfoPersistence InitIfExists(Document document)
        {
            try
            {
                Schema schema = SchemaUtils.GetOrCreateSchema(FireDamper_SchemaName, FireDamper_Persistance_GUID, FireDamper_FieldName, FireDamper_Documentation);
                if (schema != null &&
                    !String.IsNullOrWhiteSpace(SchemaUtils.GetEntityValueString(schema, document.ProjectInformation, FireDamper_FieldName)))
                {
                    return Init(document, false);

                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
            return null;
        }


        
        /// <summary>
        /// Stores the info as XML in the row whose Code equals damperUID. With no match, a row is
        /// added with values in column order Code, Value (empty) and DamperInfo. With one match,
        /// its DamperInfo cell is overwritten. Two or more matches leave the table unchanged.
        /// Nothing reaches the document until Serialize runs.
        /// </summary>
        public void SetDamperInfo(string damperUID, DamperInfo damperInfo)
        {
            if (_dataTable == null)
                return;
            
            DataView dataView = GetDataView(damperUID);
            if (dataView == null)
                return;

            if (dataView.Count == 0)
            {
                _dataTable.Rows.Add(damperUID, "", Utilities.Serializer.SerializeXml(damperInfo));
                return;
            }
            if (dataView.Count == 1)
            {
                dataView[0][DamperInfo_FieldName] = Utilities.Serializer.SerializeXml(damperInfo);
            }

           
        }

        
        /// <summary>
        /// Scans the rows in order for the first Code equal to damperUID. Null comes back when no
        /// row matches, when the cell is blank, or when deserialization fails, since that error is
        /// swallowed.
        /// </summary>
        public DamperInfo GetDamperInfo(string damperUID)
        {
            DataTable table = GetDataTableMain();
            foreach (DataRow dataRow in table.Rows)
            {
                if (dataRow[Common.Persistence.ProjectInfoPersistence.Code_FieldName].ToString() == damperUID)
                {
                    DamperInfo s = null;
                    try
                    {
                        if (!String.IsNullOrWhiteSpace(dataRow[DamperInfo_FieldName].ToString()))
                        {
                            s = Serializer.DeserializeXml(dataRow[DamperInfo_FieldName].ToString(),
                                                              typeof(DamperInfo)) as DamperInfo;
                        }
                    }
                    catch { }

                    return s;
                }


            }
            return null;
        }

        /// <summary>
        /// Matches on the damperID stored inside the XML rather than on the row key, so rows are
        /// deserialized one by one until a hit. Blank or unreadable rows are skipped. A stored
        /// damperID of -1 never matches, so asking for -1 gives null.
        /// </summary>
        public DamperInfo GetDamperInfo(int openingID)
        {
            DataTable table = GetDataTableMain();

            if (table != null)
            {
                try
                {
                    foreach (DataRow dataRow in table.Rows)
                    {

                        DamperInfo s = null;
                        try
                        {
                            if (!String.IsNullOrWhiteSpace(dataRow[DamperInfo_FieldName].ToString()))
                            {
                                s = Serializer.DeserializeXml(dataRow[DamperInfo_FieldName].ToString(),
                                                                  typeof(DamperInfo)) as DamperInfo;
                            }
                        }
                        catch { }

                        if (s != null)
                        {
                           if (s.damperID != -1)
                            if (s.damperID == openingID)
                                return s;
                        }
                    }
                }
                catch { }
            }

            return null;

        }

        /// <summary>
        /// Collects every row whose DamperInfo cell deserializes, leaving out blank or failing
        /// ones. A null table gives an empty list, not null.
        /// </summary>
        public List<DamperInfo> GetAllDamperInfo()
        {
            DataTable table = GetDataTableMain();
            List <DamperInfo> damperInfos = new List<DamperInfo>();


            if (table != null)
            {
                try
                {
                    foreach (DataRow dataRow in table.Rows)
                    {

                        DamperInfo s = null;
                        try
                        {
                            if (!String.IsNullOrWhiteSpace(dataRow[DamperInfo_FieldName].ToString()))
                            {
                                s = Serializer.DeserializeXml(dataRow[DamperInfo_FieldName].ToString(),
                                                                  typeof(DamperInfo)) as DamperInfo;
                            }
                        }
                        catch { }

                        if (s != null)
                        {
                            damperInfos.Add(s);
                        }
                    }
                }
                catch { }
            }
            return damperInfos;
         

        }

        /// <summary>
        /// deletes element and put its uniqueId to deletedUids
        /// </summary>
        public void DeleteElement(Element damper, ref List<string> deletedUids)
        {
            try
            {
                // The unique id is read before deletion, since a deleted element can no longer be
                // queried. If deletion throws, the id is not added. The collected ids go to
                // RefreshSerialization to drop their rows.
                string radUID = damper.UniqueId;
                DocumentUtils.DeleteElement(damper);
                deletedUids.Add(radUID);
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
        }



        /// <summary>
        /// Removes the first row whose Code equals damperInfo.damperUID. The loop breaks right
        /// after because the row collection has just changed and continuing to enumerate it would
        /// fail.
        /// </summary>
        public void RemoveDamperInfo(DamperInfo damperInfo)
        {
            DataTable table = GetDataTableMain();
            if (table != null)
            {
                foreach (DataRow dataRow in table.Rows)
                {
                    try
                    {
                        if (dataRow[Common.Persistence.ProjectInfoPersistence.Code_FieldName].ToString() == damperInfo.damperUID)
                        {
                            table.Rows.Remove(dataRow);
                            break;
                        }
                    }
                    catch { }
                }


            }
        }
    }
}

/*
 * Persists a DataSet as one XML string in an extensible storage field on the document's
 * ProjectInformation element. InitData or InitDataIfExists records the schema settings and then
 * loads the data. Stored XML is deserialized; an empty field instead gives a new DataSet named
 * Data holding a Main table with Code and Value columns, to which subclasses add their own
 * columns. Edits happen on the in-memory table, and nothing reaches the document until Serialize
 * writes the whole DataSet back and regenerates the document. RefreshSerialization combines row
 * deletion with that write after elements are deleted.
 */
namespace ZenneNia.Extentions.Common.Persistence
{
    using System;
    using System.Collections.Generic;
    using TelveTor.DebugUtilities;
    using TelveTor.Utilities.SerializationUtils;
    using Autodesk.Revit.DB;
    using System.Data;
    using System.Linq;

    using System.Xml;
    using System.Xml.Serialization;

    using TelveTor.ElementExtentions;
    using TelveTor.ElementUtils;
    using TelveTor.ElementUtils.ExtensibleStorageUtils;


    public class ProjectInfoPersistence
    {
        public static string Code_FieldName = "Code";
        public static string Value_FieldName = "Value";
        public static string Main_TableName = "Main";
        public static string DataSet_Name = "Data";


        protected Document _document;


        /// <summary>
        /// Set to the ProjectInformation element during init; the storage entity holding the XML is
        /// read from and written to it.
        /// </summary>
        protected Element _schemaElement;

        protected Autodesk.Revit.DB.ExtensibleStorage.Schema _schema;
        protected DataSet _dataSet;

        /// <summary>
        /// The Main table of _dataSet; null when init failed or the stored XML has no Main table,
        /// and then Serialize writes nothing.
        /// </summary>
        protected DataTable _dataTable;

        protected string _schemaName;
        protected Guid _schemaGuid;
        protected string _schemaFieldName;
        protected string _schemaDocumentation;






        /// <summary>
        /// Errors are logged, not thrown, so callers must check the table for null afterwards.
        /// </summary>
        public void InitData(Document document, string schemaName, Guid schemaGuid, string schemaFieldName, string schemaDocumentation)
        {
            try
            {
                _schemaName = schemaName;
                _schemaGuid = schemaGuid;
                _schemaFieldName = schemaFieldName;
                _schemaDocumentation = schemaDocumentation;

                _document = document;
                _schemaElement = document.ProjectInformation;
                _schema = SchemaUtils.GetOrCreateSchema(schemaName, schemaGuid, schemaFieldName, schemaDocumentation);
                string xmlData = SchemaUtils.GetEntityValueString(_schema, _schemaElement, schemaFieldName);
                // An empty or missing value starts a fresh table, so a project with no saved data
                // still gets a usable Main table with Code and Value.
                if (string.IsNullOrEmpty(xmlData))
                {
                    _dataSet = new DataSet(DataSet_Name);
                    _dataTable = new DataTable(Main_TableName);
                    _dataTable.Columns.Add(Code_FieldName);
                    _dataTable.Columns.Add(Value_FieldName);

                    _dataSet.Tables.Add(_dataTable);
                }
                else
                {
                    _dataSet = Serializer.DeserializeXml(xmlData, typeof (DataSet)) as DataSet;
                    // If the XML has no Main table, _dataTable keeps its earlier value, which is
                    // null on a new instance.
                    if (_dataSet.Tables.Contains(Main_TableName))
                    {
                        _dataTable = _dataSet.Tables[Main_TableName];
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine("   Init(Document document, string schemaName, Guid schemaGuid, string schemaFieldName, string schemaDocumentation)  ", ex);
            }
        }

        /// <summary>
        /// Same as InitData except that the schema is only looked up by Guid with Schema.Lookup,
        /// which returns null when no such schema is registered, rather than created.
        /// </summary>
        public void InitDataIfExists(Document document, string schemaName, Guid schemaGuid, string schemaFieldName, string schemaDocumentation)
        {
            try
            {
                _schemaName = schemaName;
                _schemaGuid = schemaGuid;
                _schemaFieldName = schemaFieldName;
                _schemaDocumentation = schemaDocumentation;

                _document = document;
                _schemaElement = document.ProjectInformation;
                _schema = Autodesk.Revit.DB.ExtensibleStorage.Schema.Lookup(schemaGuid);
                string xmlData = SchemaUtils.GetEntityValueString(_schema, _schemaElement, schemaFieldName);
                if (string.IsNullOrEmpty(xmlData))
                {
                    _dataSet = new DataSet(DataSet_Name);
                    _dataTable = new DataTable(Main_TableName);
                    _dataTable.Columns.Add(Code_FieldName);
                    _dataTable.Columns.Add(Value_FieldName);

                    _dataSet.Tables.Add(_dataTable);
                }
                else
                {
                    _dataSet = Serializer.DeserializeXml(xmlData, typeof(DataSet)) as DataSet;
                    if (_dataSet.Tables.Contains(Main_TableName))
                    {
                        _dataTable = _dataSet.Tables[Main_TableName];
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine("   Init(Document document, string schemaName, Guid schemaGuid, string schemaFieldName, string schemaDocumentation)  ", ex);
            }
        }





        /// <summary>
        /// Filters the table to rows whose Code equals CodeId, with the filter text built by
        /// GetString4RowFilter. CurrentRows leaves out rows already marked deleted. Errors give
        /// null.
        /// </summary>
        protected DataView GetDataView(string CodeId)
        {
            try
            {
                DataView dataView = new DataView(_dataTable,
                                                    Utilities.DataSetUtilities.GetString4RowFilter(Code_FieldName, CodeId), "",
                                                    DataViewRowState.CurrentRows);

                return dataView;
               
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetDataView(string CodeId)  ", ex);
            }
            return null;
        }

        /// <summary>
        /// Writes the whole DataSet as XML into the storage field, then regenerates the document.
        /// If the schema, DataSet or table is missing, nothing is written unless
        /// forceNullSerialization is true. In that case an empty string is stored, so the next
        /// InitData starts a fresh table.
        /// </summary>
        public void Serialize(bool forceNullSerialization = false)
        {
            try
            {
                if (_schema != null && _dataSet != null && _dataTable != null)
                {
                    string XML_struct = Utilities.Serializer.SerializeXml(_dataSet);
                    SchemaUtils.SetSchemaEntity(_schema, _schemaElement, _schemaFieldName, XML_struct);
                    DocumentRefreshUtils.RegenerateDocument(_document);
                }
                else
                {
                    if (forceNullSerialization)
                    {
                        SchemaUtils.SetSchemaEntity(_schema, _schemaElement, _schemaFieldName, "");
                        DocumentRefreshUtils.RegenerateDocument(_document);
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" Serialize()  ", ex);
            }
        }

        /// <summary>
        /// Returns the live table, not a copy, so row edits made by callers are what Serialize
        /// writes; null when init produced no table.
        /// </summary>
        public DataTable GetDataTableMain()
        {
            try
            {
                return _dataTable;

            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" GetDataTableMain()  ", ex);
            }
            return null;
        }

        /// <summary>
        /// The unique id is read before deletion and then recorded for RefreshSerialization. If
        /// deletion throws, the id is not recorded.
        /// </summary>
        public void DeleteElement(Element radiator, ref List<string> deletedUids)
        {
            try
            {
                string radUID = radiator.UniqueId;
                DocumentUtils.DeleteElement(radiator);
                deletedUids.Add(radUID);
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
        }

        /// <summary>
        /// Deletes a row for each recorded id only when exactly one row matches. AcceptChanges then
        /// removes the rows marked deleted, before Serialize writes the DataSet back. Example: ids
        /// A and B, with one row for A and none for B, removes A's row and skips B.
        /// </summary>
        public void RefreshSerialization(List<string> deletedUids)
        {
            try
            {
                foreach (string deletedUid in deletedUids)
                {
                    DataView radiatorDataView = GetDataView(deletedUid);
                    if (radiatorDataView.Count == 1)
                    {
                        radiatorDataView[0].Delete();
                    }

                }
                _dataTable.AcceptChanges();
                Serialize();
            }
            catch (Exception ex)
            {
                DebugUtils.WriteLine(" aaaa  ", ex);
            }
        }
    }
}

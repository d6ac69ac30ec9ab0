/*
 * Keeps hidden group membership as rows of a data table, stored through ProjectInfoPersistence
 * under a fixed schema name, GUID and field name. Init loads the data and makes sure a column for
 * group element ids (List<int>) and a column for the reference plane id (int) exist. It must run
 * before the setters. SetGroupIds adds or updates a row keyed by group code. GetGroupIds and
 * GetAllGroups read the rows back.
 */
using System;
using System.Linq;
using System.Collections.Generic;

using Autodesk.Revit.DB;
using ZenneNia.Extentions.Common.Persistence; 

namespace ZenneNia.Extentions.InsertElements.Grouping
{
    public class GroupProjectInfoPersistence : ProjectInfoPersistence
	{
		public static string GroupProjectInfoPersistence_SchemaName = "GroupProjectInfoDataSchema";
		public static string GroupProjectInfoPersistence_FieldName = "GroupIDsDataField";
		public static string GroupProjectInfoPersistence_Documentation = "Schema for Hidden Group Support";
		public static string GroupProjectInfoPersistence_GUID = "AF034C16-D0FF-469A-9837-2F8B89F47C1C";

		private static string _groupIds_FieldName = "GroupIds";
		private static string _groupReferencePlaneId_FieldName = "GroupReferencePlaneId";
		 
		/// <summary>
		/// If anything throws, the exception is logged and the method returns a bare instance when
		/// initNewOnFailure is true, otherwise null.
		/// </summary>
		public static GroupProjectInfoPersistence Init(Document document, bool initNewOnFailure)
		{
			try
			{
				GroupProjectInfoPersistence fsp = new GroupProjectInfoPersistence();
				fsp.InitData(document, GroupProjectInfoPersistence_SchemaName, new Guid(GroupProjectInfoPersistence_GUID), GroupProjectInfoPersistence_FieldName, GroupProjectInfoPersistence_Documentation);
				
				// Columns are added only when missing. The setters fill rows by position (code, an
				// empty string, the id list, the plane id), so these two columns must come in this
				// order after the table's first two.
				if (!fsp._dataTable.Columns.Contains(_groupIds_FieldName))
					fsp._dataTable.Columns.Add(_groupIds_FieldName, typeof(List<int>));
				
				if (!fsp._dataTable.Columns.Contains(_groupReferencePlaneId_FieldName))
					fsp._dataTable.Columns.Add(_groupReferencePlaneId_FieldName, typeof(int));

				return fsp;
			}
			catch (Exception ex) { TelveTor.DebugUtilities.DebugUtils.WriteLine(" aaaa  ", ex); }
			return initNewOnFailure ? new GroupProjectInfoPersistence() : null;
		}

		public void SetGroupIds(string groupID, List<int> groupElementIds)
		{
			if (_dataTable == null)
				return;
			System.Data.DataView dv = GetDataView(groupID);
			if (dv == null)
				return;

			// No matching row adds a new row, and exactly one match replaces its id list; two or
			// more matches leave the table unchanged.
			if (dv.Count == 0)
				_dataTable.Rows.Add(groupID, "", groupElementIds);
			else if (dv.Count == 1)
				dv[0][_groupIds_FieldName] = groupElementIds;
		}

		/// <summary>
		/// On an existing row only the id list is replaced; referencePlaneId is stored only when a
		/// new row is created.
		/// </summary>
		public void SetGroupIds(string groupID, List<int> groupElementIds, int referencePlaneId)
		{
			if (_dataTable == null)
				return;
			System.Data.DataView dv = GetDataView(groupID);
			if (dv == null)
				return;

			if (dv.Count == 0)
				_dataTable.Rows.Add(groupID, "", groupElementIds, referencePlaneId);
			else if (dv.Count == 1)
				dv[0][_groupIds_FieldName] = groupElementIds;
		}

		/// <summary>
		/// Returns the id list of the first row whose code matches groupID, or null if no row
		/// matches, the cell is not a List&lt;int&gt;, or reading throws.
		/// </summary>
		public List<int> GetGroupIds(string groupID)
		{
			try
			{
				System.Data.DataTable dt = GetDataTableMain();
				foreach (System.Data.DataRow row in dt.Rows)
				{
					if (row[ProjectInfoPersistence.Code_FieldName].ToString() == groupID)
						return row[_groupIds_FieldName] as List<int>;
				}
			}
			catch
			{ }
			return null;
		} 

		/// <summary>
		/// Rows whose id cell is not a List&lt;int&gt; are skipped, and a missing or non-int plane
		/// id becomes -1. A duplicate code makes Add throw, which ends the loop and returns the
		/// groups collected so far.
		/// </summary>
		public Dictionary<string, Tuple<List<int>, int>> GetAllGroups()
		{
			Dictionary<string, Tuple<List<int>, int>> returnValue = new Dictionary<string, Tuple<List<int>, int>>();
			
			try
			{
				System.Data.DataTable dt = GetDataTableMain();
				foreach (System.Data.DataRow row in dt.Rows)
				{
					List<int> foundItem = (row[_groupIds_FieldName] as List<int>);
					if (foundItem != null)
					{
						int referencePlaneId = -1;
						try
						{
							referencePlaneId = (int)row[_groupReferencePlaneId_FieldName];
						}
						catch
						{ }
						returnValue.Add(row[ProjectInfoPersistence.Code_FieldName].ToString(), new Tuple<List<int>, int>(foundItem, referencePlaneId));
					}
				}
			}
			catch
			{ }
			return returnValue;
		} 
	}
}

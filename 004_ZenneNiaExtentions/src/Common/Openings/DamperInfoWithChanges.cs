/*
 * Bundles a damper's stored DamperInfo with the live elements, new symbol, insertion point and
 * translation needed to apply detected changes. ChangesExist reports whether any recorded change
 * kind is one that DamperInfo supports.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

using Autodesk.Revit.DB;

using TelveTor.MepUtils;
using ZenneNia.Extentions.MappingUtilities.Persistance;
using ZenneNia.Extentions.Common.Openings.Serialization;
using TelveTor.ElementUtils;

namespace ZenneNia.Extentions.Common.Openings
{
	public class DamperInfoWithChanges
	{
		public Element oHostElement;
		public FamilyInstance damperElement;
		public int ProfileShape = -1;

		public FamilySymbol newDamperSymbol;
		public MappingElementInfo newDamperMappingInfo;

		public DamperInfo damperInfo;
		public List<Connector> damperConnectors;

		public XYZ newInsertionPoint;
		public XYZ translation;
		public List<PointConnectorElement> connectedElements;

		private List<ElementChangeType> _elementChangeTypeList;
		public List<ElementChangeType> ElementChangeTypeList
		{
			get
			{
				// Creates the list on first read, so the getter never returns null, even after
				// null has been assigned.
				if (_elementChangeTypeList == null)
				{
					return _elementChangeTypeList = new List<ElementChangeType>();
				}
				else
				{
					return _elementChangeTypeList; 
				}
			}
			set { _elementChangeTypeList = value; }
		}

		public DamperInfoWithChanges() {}

		/// <summary>
		/// Example: a list holding only ChangedType returns true; an empty list, or one with no
		/// entry from SupportedChanges, returns false.
		/// </summary>
		public bool ChangesExist()
		{
			bool res = false;
			try
			{
				foreach (ElementChangeType eType in ElementChangeTypeList)
				{
					if (DamperInfo.SupportedChanges.Contains(eType))
					{
						res = true;
					}
				}
			}
			catch { }
			return res;
		}
	}
}

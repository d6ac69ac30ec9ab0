/*
 * Holds a serializable record of a damper placed at a host with a related MEP curve. It stores
 * unique ids and integer ids for the damper, its host, the host type and the related curves, plus
 * the insertion point. SupportedChanges lists the change kinds that
 * DamperInfoWithChanges.ChangesExist treats as relevant.
 */
using System.Collections.Generic;

using Autodesk.Revit.DB;
using ZenneNia.Extentions.MappingUtilities.Persistance;
using ZenneNia.Extentions.Common.Openings.Serialization;
using System.Xml.Serialization;


namespace ZenneNia.Extentions.Common.Openings
{
	public class DamperInfo
	{
		[XmlIgnore]
		public static List<ElementChangeType> SupportedChanges = new List<ElementChangeType>()
		{
			ElementChangeType.ChangePosition,
			ElementChangeType.ChangedType,
			ElementChangeType.ChangeDimension
		};
        
		public MappingElementInfo damperMappingInfo;
		
		public string damperUID;
		public string hostUID;

		public string mepCurveInitialUID;
		public string mepCurveStartUID;
		public string mepCurveEndUID;

		/// <summary>
		/// -1 marks an id that has not been filled in; the constructor below does not set the start
		/// and end curve ids, so they stay -1 unless assigned elsewhere.
		/// </summary>
		public int damperID = -1;
		public int hostID = -1;
		public int hostTypeId = -1;

		public int mepCurveInitialID = -1;
		public int mepCurveStartID = -1;
		public int mepCurveEndID = -1;


		public PelreLiaCutPoint insertedPosition;
		public PelreLiaCutPoint hostOrigin;

		public DamperInfo() { }

		/// <summary>
		/// damper and oHostElement are dereferenced and must not be null; mepCurveInitial may be
		/// null, leaving its uid and id at their defaults.
		/// </summary>
		public DamperInfo(Element damper, Element oHostElement, Element mepCurveInitial, PelreLiaCutPoint position)
		{
			this.damperUID = damper.UniqueId;
			this.damperID = damper.Id.IntegerValue;
			this.hostUID = oHostElement.UniqueId;
			this.hostID = oHostElement.Id.IntegerValue;

			if (mepCurveInitial != null)
			{
				this.mepCurveInitialUID = mepCurveInitial.UniqueId;
				this.mepCurveInitialID = mepCurveInitial.Id.IntegerValue;
			}
			this.insertedPosition = position;
			ElementId typeId = oHostElement.GetTypeId();
			this.hostTypeId = typeId.IntegerValue;
		}
	}
}

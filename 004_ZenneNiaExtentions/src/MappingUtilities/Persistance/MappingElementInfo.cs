/*
 * Plain snapshot of one element used in mapping, stored as XML inside MappingInfo: identifiers,
 * document, category, family and type names, and the connector profile as an int. Factory methods
 * copy it from ElementInfoCS. Two comparisons decide sameness: Equals against another snapshot and
 * isEquals against the live record.
 */
using System;
using System.Collections.Generic;
using TelveTor.ElementExtentions;

namespace ZenneNia.Extentions.MappingUtilities.Persistance
{
    public class MappingElementInfo
    {

        public  int    Id;
        public string UniqueId;

        public string Document;
        public string FullId;
        public string  FamilyTypeName;

        public string Category ;
        public string Family;
        public string Type;

	/// <summary>
	/// Holds the integer value of the connector profile enum copied from ElementInfoCS.
	/// </summary>
	public   int	connectorProfileType;
        public string   MappingColumnName;

        /// <summary>
        /// Elements this one is mapped to; the factory methods leave it null.
        /// </summary>
        public List<MappingElementInfo> mappedTo;



        public string FamilyAndType
        {
            get
            {
                // Example: Family "M_Pipe" and Type "Standard" give "M_Pipe : Standard"; a null
                // part becomes empty text.
                return  Family + " : " + Type;
            }
        }


        /// <summary>
        /// The family and type: what a combo cell holding this as its value shows under Mono.
        /// </summary>
        public override string ToString()
        {
            return FamilyAndType;
        }

        /// <summary>
        /// Returns the same instance, so a property path can refer to the object as a whole.
        /// </summary>
        public MappingElementInfo MappingElementInfoObject
        {
            get
            {
                return this;
            }
        }

        public MappingElementInfo() { }



        public override bool Equals(object obj)
        {

            bool result = false;
            MappingElementInfo miOther = obj as MappingElementInfo;
            // Equality uses Id, UniqueId, FamilyTypeName, Category, Family and Type. Document,
            // FullId, the connector profile, the column name and mappedTo do not count, so
            // snapshots from different documents with the same ids compare equal.
            if ((miOther != null) &&
            (this.Id == miOther.Id) &&
            (this.UniqueId == miOther.UniqueId) &&

            (this.FamilyTypeName == miOther.FamilyTypeName) &&
            (this.Category== miOther.Category) &&
            (this.Family == miOther.Family) &&
            (this.Type == miOther.Type)

            )
            {


                result = true;


            }

                return result;



        }

        public bool isEquals(ElementInfoCS other)
        {
            bool result = false;

            // Works like Equals but compares against ElementInfoCS and leaves out UniqueId.
            if ((other != null) &&
            (this.Id == other.Id) &&
        
            (this.FamilyTypeName == other.FamilyTypeName) &&
            (this.Category == other.Category) &&
            (this.Family == other.Family) &&
            (this.Type == other.Type)

            )
            {
                result = true;
            }

            return result;
        }

        public static MappingElementInfo CreateMappingElementInfo(ElementInfoCS elementInfoCS)
        {
            MappingElementInfo result = null;

            // A null input, or a record without an Element, yields null.
            if ((elementInfoCS != null) && (elementInfoCS.Element != null))
            {

                result = new MappingElementInfo();

                result.Id = elementInfoCS.Id;
                result.UniqueId = elementInfoCS.Element.UniqueId;

                result.Document = elementInfoCS.Document;
                result.FullId = elementInfoCS.FullId;
                result.FamilyTypeName = elementInfoCS.FamilyTypeName;

                result.Category = elementInfoCS.Category;
                result.Family = elementInfoCS.Family;
                result.Type = elementInfoCS.Type;

                result.connectorProfileType = (int)elementInfoCS.connectorProfileType;

            }

            return result;
        }

        public static List<MappingElementInfo> CreateMappingElementsInfo(List<ElementInfoCS> elementsInfoCS){
            List<MappingElementInfo> result = null;
            // Null or empty input returns null rather than an empty list; entries without an
            // Element are skipped.
            if (elementsInfoCS != null && elementsInfoCS.Count > 0)
            {
                result = new List<MappingElementInfo>();
                foreach (ElementInfoCS elementInfoCS in elementsInfoCS) {
                    if (elementInfoCS != null && elementInfoCS.Element != null)
                    {
                        MappingElementInfo mEI = CreateMappingElementInfo(elementInfoCS);
                        if (mEI != null) {
                            result.Add(mEI);
                        }
                    }
                }
            }

            return result;

        }







    }
}

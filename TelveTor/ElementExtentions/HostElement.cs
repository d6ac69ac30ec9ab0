using System.IO;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using TelveTor.ElementUtils.StorageClasses;

namespace TelveTor.ElementExtentions
{
    /// <summary>The host (wall, floor, beam ...) an opening is cut in, as kept with the opening data (XML).</summary>
    public class HostElement : ISpecialStructWithElementId
    {
        [XmlIgnore]
        public Element oElement;
        public int Id { get; set; }
        /// <summary>The host's unique id.</summary>
        public string GUID;
        /// <summary>The file name of the model the host is in.</summary>
        public string RvtFileName;
        public int OriginalHostId = -1;
        public string PairGuid;

        public HostElement()
        {
        }

        public HostElement(Element element)
        {
            oElement = element;
            if (element == null) return;
            Id = element.Id.IntegerValue;
            GUID = element.UniqueId;
            RvtFileName = Path.GetFileName(element.Document.PathName);
        }
    }

    /// <summary>An element with the document information of the model it is in.</summary>
    public class ElementAndDocumentInformation
    {
        public Element oElement;
        public DocumentInfo DocInfo;

        public ElementAndDocumentInformation(Element element, DocumentInfo documentInfo)
        {
            oElement = element;
            DocInfo = documentInfo;
        }
    }

    /// <summary>An element and one of its parameters (instance or type) to show in a schedule.</summary>
    public class ElementAndParameter
    {
        public Element Element { get; private set; }
        public ElementId ParameterId { get; private set; }
        public bool IsTypeParameter { get; private set; }

        public ElementAndParameter(Element element, ElementId parameterId, bool isTypeParameter)
        {
            Element = element;
            ParameterId = parameterId;
            IsTypeParameter = isTypeParameter;
        }
    }

    /// <summary>The place of a grid field in one group (saved with the field layout).</summary>
    public class FieldOrderParameter
    {
        public string FieldName;
        public string GroupName;
        public int Order;

        public FieldOrderParameter()
        {
        }

        public FieldOrderParameter(string fieldName, string groupName, int order)
        {
            FieldName = fieldName;
            GroupName = groupName;
            Order = order;
        }
    }
}

using Autodesk.Revit.DB;

namespace TelveTor.ElementUtils.StorageClasses
{
    /// <summary>An element with a value computed for it.</summary>
    public class ElementAndObject
    {
        public Element Element { get; private set; }
        public object Value { get; private set; }

        public ElementAndObject(Element element, object value)
        {
            Element = element;
            Value = value;
        }
    }

    /// <summary>An element with one of its parameters and the value to give it.</summary>
    public class ElementParameterAndObject
    {
        public Element Element { get; private set; }
        public Parameter Param { get; private set; }
        public object Value { get; private set; }

        public ElementParameterAndObject(Element element, Parameter parameter, object value)
        {
            Element = element;
            Param = parameter;
            Value = value;
        }
    }

    /// <summary>Data kept beside a model element that knows the element's id.</summary>
    public interface ISpecialStructWithElementId
    {
        int Id { get; set; }
    }
}

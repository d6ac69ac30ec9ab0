using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace TelveTor.ElementUtils
{
    /// <summary>Moving, rotating and copying elements in the model.</summary>
    public static class TransformationUtils
    {
        /// <summary>Moves the element by translation (a zero move makes Revit recompute it); regenerate updates the document after.</summary>
        public static bool MoveElement(Element element, XYZ translation, bool regenerate)
        {
            if (element == null || translation == null) return false;
            ElementTransformUtils.MoveElement(element.Document, element.Id, translation);
            if (regenerate) DocumentRefreshUtils.RegenerateDocument(element.Document);
            return true;
        }

        public static bool RotateElement(Element element, Line axis, double angle, bool regenerate)
        {
            if (element == null) return false;
            return RotateElement(element.Document, element.Id, axis, angle, regenerate);
        }

        public static bool RotateElement(Document document, ElementId id, Line axis, double angle, bool regenerate)
        {
            if (document == null || id == null || axis == null) return false;
            ElementTransformUtils.RotateElement(document, id, axis, angle);
            if (regenerate) DocumentRefreshUtils.RegenerateDocument(document);
            return true;
        }

        /// <summary>
        /// Turns the instance about the vertical through its location point so that its hand orientation
        /// runs along the line, then further by angle.
        /// </summary>
        public static void RotateFamilyInstanceAlongLocationLineAndHandOrientation(UIApplication application, Line line, FamilyInstance instance, double angle)
        {
            LocationPoint location = instance == null ? null : instance.Location as LocationPoint;
            if (location == null || line == null) return;
            XYZ hand = new XYZ(instance.HandOrientation.X, instance.HandOrientation.Y, 0);
            XYZ along = new XYZ(line.Direction.X, line.Direction.Y, 0);
            double turn = angle;
            if (!hand.IsZeroLength() && !along.IsZeroLength())
                turn += hand.Normalize().AngleOnPlaneTo(along.Normalize(), XYZ.BasisZ);
            if (Math.Abs(turn) < 1e-9) return;
            Line axis = Line.CreateBound(location.Point, location.Point + XYZ.BasisZ);
            RotateElement(instance.Document, instance.Id, axis, turn, true);
        }

        /// <summary>
        /// Copies the elements count - 1 times, each copy one translation further (the originals count as
        /// the first member); the copies are not grouped with the originals. Returns the originals and
        /// the copies, member by member.
        /// </summary>
        public static ElementSet ArrayElementsWithoutAssociation(View view, ElementSet elements, int count, XYZ translation)
        {
            ElementSet result = new ElementSet();
            if (elements == null || elements.IsEmpty || count < 2) return result;
            List<ElementId> ids = elements.Cast<Element>().Select(e => e.Id).ToList();
            foreach (Element element in elements) result.Insert(element);
            Document document = elements.Cast<Element>().First().Document;
            for (int i = 1; i < count; i++)
                foreach (ElementId id in ElementTransformUtils.CopyElements(document, ids, translation * i))
                    result.Insert(document.GetElement(id));
            return result;
        }
    }
}

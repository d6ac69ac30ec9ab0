/*
 * ElementFaceList collects ElementFace records, each pairing a Revit Element with one of its
 * Faces, a material name and an optional point on that face. Records are either added ready-made
 * or built from an element, face and material name.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Controls.RoomData.HellperClasses
{
    public class ElementFaceList
    {
        public List<ElementFace> ElementFaces;

        public ElementFaceList()
        {
            ElementFaces = new List<ElementFace>();
        }

        public void Add(ElementFace ef)
        {
            ElementFaces.Add(ef);
        }

 
        public void Add(Element element, Face face, string materialName)
        {
            ElementFaces.Add(new ElementFace(element, face, materialName,null));
        }


    }

    public class ElementFace
    {
        public Face face;
        public Element element;
        public String materialName;

        /// <summary>
        /// Null unless it is passed to the constructor; the three-argument Add always leaves it
        /// null.
        /// </summary>
        public XYZ pointOnFace;

        public ElementFace(Element element, Face face, String materialName, XYZ pointOnFace = null)
        {
            this.element = element;
            this.face = face;
            this.materialName = materialName;

            this.pointOnFace = pointOnFace;
        }
    }

 
}

/*
 * Bundles Revit element ids for a category, a type and, optionally, a family with a preview
 * bitmap, all exposed as read-write properties. NoImage is an independent flag and is not derived
 * from PreviewImage.
 */
using System.Drawing;
using Autodesk.Revit.DB;

namespace ZenneNia.Extentions.Common.Controls
{
    public class TreeNodeTagInfo
    {
            private ElementId _categoryId;
            private Bitmap _previewImage;
            private ElementId _typeId;
            private ElementId _familyId;
            public bool NoImage { get; set; }

            /// <summary>
            /// Leaves FamilyId unassigned, so it stays null until the property is set.
            /// </summary>
            public TreeNodeTagInfo(ElementId catId, ElementId typeId, Bitmap image)
        {
                _categoryId = catId;
                _typeId = typeId;
                _previewImage = image;
            }

        /// <summary>
        /// Same as the three-argument form but also records the family id; note the argument order
        /// is category, family, then type.
        /// </summary>
        public TreeNodeTagInfo(ElementId catId, ElementId famId, ElementId typeId, Bitmap image)
        {
            _categoryId = catId;
            _typeId = typeId;
            _familyId = famId;
            _previewImage = image;
        }

        public ElementId TypeId
        {
            get { return _typeId; }
            set { _typeId = value; }
        }

        public ElementId FamilyId
        {
            get { return _familyId; }
            set { _familyId = value; }
        }

        /// <summary>
        /// Holds the bitmap reference passed in; the setter does not copy the bitmap.
        /// </summary>
        public Bitmap PreviewImage
            {
                get { return _previewImage; }
                set { _previewImage = value; }
            }

            public ElementId CategoryId
            {
                get { return _categoryId; }
                set { _categoryId = value; }
            }
        }
}

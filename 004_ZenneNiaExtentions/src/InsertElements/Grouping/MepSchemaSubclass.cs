using ZenneNia.Extentions.InsertElements.VirtualGrid;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Binding;

namespace ZenneNia.Extentions.InsertElements.Grouping
{
    /// <summary>
    /// Virtual Grid extend schema
    /// </summary>
    public class MepSchemaSubclass
    {
        private bool _locked;
        /// <summary>
        /// -1 marks an element that has no grid position yet, and the parameterless constructor
        /// keeps it.
        /// </summary>
        private int _xIndex = -1;
        private int _yIndex = -1;
        private VirtualGridInfo _gridInfo;
        private LockedGroupExtendInfo _extendInfo;
        public GroupToGroupBinding binding;

        /// <summary>
        /// Rotate fix data
        /// </summary>
        public LockedGroupExtendInfo ExtendInfo
        {
            get { return _extendInfo; }
            set { _extendInfo = value; }
        }

        /// <summary>
        /// Element. MEP specific info for sizing and computing and clash coordination.
        /// </summary>
        public VirtualGridInfo GridInfo
        {
            get { return _gridInfo; }
            set { _gridInfo = value; }
        }

        /// <summary>
        /// Element index [X] at virtual grid.
        /// </summary>
        public int XIndex
        {
            get { return _xIndex; }
            set { _xIndex = value; }
        }

        /// <summary>
        /// Element index [Y] at virtual grid.
        /// </summary>
        public int YIndex
        {
            get { return _yIndex; }
            set { _yIndex = value; }
        }

        /// <summary>
        /// Is element Locked to current place?
        /// </summary>
        public bool Locked
        {
            get { return _locked; }
            set { _locked = value; }
        }

        public MepSchemaSubclass()
        {
        }

        /// <summary>
        /// Grid info and extend info default to null and stay null unless they are passed in.
        /// </summary>
        public MepSchemaSubclass(int x, int y, bool locked = false, VirtualGridInfo gridInfo = null, LockedGroupExtendInfo extendInfo = null)
        {
            _xIndex = x;
            _yIndex = y;
            _locked = locked;
            _gridInfo = gridInfo;
            _extendInfo = extendInfo;
        }
    }
}

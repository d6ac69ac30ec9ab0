using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using TelveTor.DebugUtilities;
using TelveTor.ElementExtentions;
using TelveTor.ElementUtils;
using TelveTor.Utilities;
using ZenneNia.Extentions.InsertElements.Grouping;
using ZenneNia.Extentions.InsertElements.HiddenGroup;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Binding;
using ZenneNia.Extentions.InsertElements.VirtualGrid.Schemas;

namespace ZenneNia.Extentions.InsertElements.VirtualGrid
{
    /// <summary>
    /// A virtual grid read from one of its members: the settings and cell each member keeps (grid
    /// schema, "ElementInfo"), the grid they give in the room or space, and the group the grid is
    /// bound to. It adds, removes and moves members when the settings or the space change, and
    /// brings the bound group along.
    /// </summary>
    public class VirtualGridManager : IVirtualGridManager
    {
        private readonly bool _checkBinding;

        public Document Doc { get; private set; }
        public SpatialElement Space { get; private set; }
        public VirtualGrid VGrid { get; private set; }
        /// <summary>The grid's settings; null when the member keeps none.</summary>
        public VirtualGridInfo GridInfo { get; private set; }
        public string VGridID { get; private set; }
        public FamilyInstance VgSubComponent { get; private set; }
        public FamilySymbol GridFs { get { return VgSubComponent == null ? null : VgSubComponent.Symbol; } }
        public GroupToGroupBinding Binding { get; private set; }
        public LockedGroupExtendInfo ExtendedInfo { get; private set; }
        public DiffuserInsertManager InsertManager { get; set; }
        IElementInsertion IVirtualGridManager.InsertManager { get { return InsertManager; } }
        /// <summary>The grid's members with their cells.</summary>
        public List<InsertedElement> VgElements { get; private set; }

        /// <param name="checkBinding">Whether the bound group follows the changes made in the grid dialog.</param>
        public VirtualGridManager(bool checkBinding)
        {
            _checkBinding = checkBinding;
            VgElements = new List<InsertedElement>();
        }

        /// <summary>Reads the grid that member belongs to, in space; insertManager adds members.</summary>
        public VirtualGridManager(FamilyInstance member, DiffuserInsertManager insertManager, SpatialElement space, bool checkBinding)
            : this(checkBinding)
        {
            InsertManager = insertManager;
            Read(member, space);
        }

        /// <summary>Reads the grid of the member, or of the grid the group of fi is bound to.</summary>
        public void InintAndUpdateRefreshBeforeModifying(Document doc, FamilyInstance fi)
        {
            FamilyInstance member = RvtGroup.GetGroupID(fi) != "--INVALID--" ? fi : VirtualGridSubcomponent.GetVGSubComponentFromElement(doc, fi);
            if (member == null)
                return;
            if (InsertManager == null)
                InsertManager = new DiffuserInsertManager();
            Read(member, member.GetSpatialElement(false));
        }

        private void Read(FamilyInstance member, SpatialElement space)
        {
            if (member == null)
                return;
            Doc = member.Document;
            VgSubComponent = member;
            Space = space ?? member.GetSpatialElement(false);
            VGridID = RvtGroup.GetGroupID(member);

            MepSchemaSubclass data = ReadElementInfo(member);
            if (data == null || data.GridInfo == null || Space == null)
                return;
            GridInfo = data.GridInfo;
            ExtendedInfo = data.ExtendInfo;
            Binding = data.binding;

            Wall wall = GridInfo.WallId > 0 ? Doc.GetElement(new ElementId(GridInfo.WallId)) as Wall : null;
            VGrid = new VirtualGrid(Doc, Space, wall, GridFs);
            VGrid.WallBased = GridInfo.WallBased;
            if (GridInfo.WallBased)
                VGrid.wallEnd = GridInfo.WallEnd;
            VGrid.SetInfo(GridInfo);
            if (InsertManager != null && GridInfo.WallBased && wall != null)
            {
                InsertManager.WallBased = true;
                InsertManager.Host = wall;
                InsertManager.VectorToSpace = VGrid.GetVectorFromWallToSpatialElement();
            }
            VgElements = GetGroupElementsXY(RvtGroup.GetGroupElementsVG(Space, VGridID));
        }

        private static MepSchemaSubclass ReadElementInfo(FamilyInstance member)
        {
            Schema schema = VGridSchema.GetSchema();
            if (schema == null)
                return null;
            Entity entity = member.GetEntity(schema);
            if (entity == null || !entity.IsValid())
                return null;
            try
            {
                return TelveTor.Utilities.SerializationUtils.Serializer.DeserializeXml(entity.Get<string>("ElementInfo"), typeof(MepSchemaSubclass)) as MepSchemaSubclass;
            }
            catch (Exception)
            {
                return null;
            }
        }

        public XYZ[,] GetCoords()
        {
            return VGrid == null ? null : VGrid.CalculateCoordinates(true);
        }

        public int RealSubComponentCount
        {
            get
            {
                XYZ[,] coords = GetCoords();
                return coords == null ? 0 : coords.Cast<XYZ>().Count(p => p != null);
            }
        }

        /// <summary>True for unhosted members and for members placed on a temporary floor.</summary>
        public bool CanChangeElementElevation
        {
            get
            {
                return GridFs != null && (HostUtils.GetFamilyHostingBehavior(GridFs) == FamilyHostingBehavior.None
                    || (GridInfo != null && GridInfo.FaceBasedReplaceWithFloor));
            }
        }

        /// <summary>
        /// Counts are whole numbers from 1 to the grid maximum, sizes and spacings are above 0, the
        /// distance from the walls is not below 0; other settings take any value.
        /// </summary>
        public bool CheckRule(string name, double value)
        {
            switch (name)
            {
                case "Number_X":
                case "Number_Y":
                    return value >= 1 && value <= GlobalParametersVG.VirtualGridMaxXYCount && value == Math.Floor(value);
                case "Length":
                case "Width":
                case "Distance_X":
                case "Distance_Y":
                case "Distances_Round_To":
                    return value > 0;
                case "Min_Distance_From_Wall":
                    return value >= 0;
                default:
                    return true;
            }
        }

        public List<InsertedElement> GetGroupElementsXY(List<FamilyInstance> groupElements)
        {
            return RvtGroup.GetGroupElementsXY_VGGrid(groupElements);
        }

        /// <summary>
        /// Takes gridInfo as the grid's settings and gives the grid as many members as it has points:
        /// members past the grid are deleted, missing ones placed; every member keeps the new
        /// settings, and with moveElements goes to its point (at the grid's elevation where
        /// CanChangeElementElevation holds).
        /// </summary>
        public void UpdateVirtualGridProxy(VirtualGridInfo gridInfo, string vGridId, GroupToGroupBinding binding, bool moveElements)
        {
            if (VGrid == null || gridInfo == null)
                return;
            GridInfo = gridInfo;
            VGridID = vGridId;
            Binding = binding;
            VGrid.SetInfo(gridInfo);
            XYZ[,] coords = GetCoords();
            List<InsertedElement> members = GetGroupElementsXY(RvtGroup.GetGroupElementsVG(Space, vGridId));
            if (coords == null || members.Count == 0)
                return;

            FamilyInstance master = members.Any(m => m.Fi.Id == VgSubComponent.Id) ? VgSubComponent : members[0].Fi;
            members = RvtGroup.UpdateGroupElementsXYAuto(InsertManager, ref master, members, RealSubComponentCount, coords, Doc, binding == null ? null : binding.BindsToGroup,
                LevelUtils.GetLevel(master), false, false, false, this, true);
            if (moveElements)
                PlacementGridUtilities.MoveXYElementsToPoints(members, coords, CanChangeElementElevation);
            VgElements = members;
            VgSubComponent = master;
        }

        /// <summary>Brings the group the grid is bound to (binding) along with the grid.</summary>
        public void CheckBinding(GroupToGroupBinding binding)
        {
            if (binding == null || string.IsNullOrEmpty(binding.BindsToGroup) || VGrid == null)
                return;
            Binding = binding;
            // A group of grid members is kept through the grid schema, any other through the grouping schema.
            IVirtualGridBindingController controller = RvtGroup.GetGroupElementsVG(Space, binding.BindsToGroup).Count > 0
                ? (IVirtualGridBindingController)new InversedBindingController()
                : new DefaultBindingController();
            controller.CheckBinding(this);
        }

        /// <summary>Binds the grid to the group groupId (its members follow the grid) and keeps that on the grid's members.</summary>
        public void BindToGroup(string groupId)
        {
            Binding = new GroupToGroupBinding(GroupToGroupBindingType.PlaceHolderToObject, groupId);
            RvtGroup.MakeGroupSubcomponents(VgElements, VGridID, GridInfo, Space, Binding, ExtendedInfo);
        }

        /// <summary>Takes the members' elevation from point (a member's location).</summary>
        public void RecalculateDiffuserElevation(XYZ point)
        {
            if (VGrid == null || GridInfo == null)
                return;
            VGrid.RecalculateDiffuserElevation(point);
            GridInfo.Diffuser_Elevation = VGrid.Diffuser_Elevation;
        }

        /// <summary>
        /// Opens the grid dialog; settings confirmed there are applied to the members (and the bound
        /// group). The insert manager's temporary floor is deleted afterwards.
        /// </summary>
        public Result ShowChangeParametersForm(string formCaption = "")
        {
            if (GridInfo == null)
                return Result.Failed;
            bool cancel = false;
            try
            {
                if (GridInfo.PromptUserToUpdateParameters(Doc, this, out cancel, formCaption))
                {
                    GlobalTransaction.StartTransaction();
                    try
                    {
                        UpdateVirtualGridProxy(GridInfo, VGridID, Binding, true);
                        if (_checkBinding)
                            CheckBinding(Binding);
                    }
                    catch (Exception exc)
                    {
                        DebugUtils.WriteLine(" ShowChangeParametersForm ", exc);
                    }
                    GlobalTransaction.CommitTransaction();
                }
            }
            finally
            {
                if (InsertManager != null && InsertManager.TmpFloor != null)
                {
                    GlobalTransaction.StartTransaction();
                    try
                    {
                        DocumentUtils.DeleteElement(InsertManager.TmpFloor);
                    }
                    catch (Exception exc)
                    {
                        DebugUtils.WriteLine(" ShowChangeParametersForm ", exc);
                    }
                    GlobalTransaction.CommitTransaction();
                    InsertManager.TmpFloor = null;
                }
            }
            return cancel ? Result.Cancelled : Result.Succeeded;
        }

        /// <summary>
        /// When the grid's member now lies in another room or space than it was placed in, or the
        /// room's outline gives the grid another origin or size, fits the grid (and with checkBinding
        /// the bound group) to it. Returns the member to go on with.
        /// </summary>
        public FamilyInstance RefreshVGridIfSpaceChanged(Document doc, VirtualGridManager vgManager, bool checkBinding)
        {
            if (vgManager == null)
                return null;
            VirtualGridInfo info = vgManager.GridInfo;
            if (info == null || vgManager.VGrid == null)
                return vgManager.VgSubComponent;

            XYZ origin = info.Origin;
            double length = info.Length;
            double width = info.Width;
            if (info.WallBased)
                vgManager.VGrid.CalculateBoundingRectangleWall(doc, info);
            else
                vgManager.VGrid.CalculateBoundingRectangle(doc, info);
            if (!info.WallBased)
                info.Origin = new XYZ(info.Origin.X, info.Origin.Y, info.Diffuser_Elevation);

            bool changed = InsertMehods.GetOriginalSpaceUID(vgManager.VgSubComponent) != vgManager.Space.UniqueId
                || !origin.IsAlmostEqualTo(info.Origin)
                || !DoubleUtilities.IsDoublesEqual(length, info.Length)
                || !DoubleUtilities.IsDoublesEqual(width, info.Width);
            if (changed)
            {
                GlobalTransaction.StartTransaction();
                vgManager.UpdateVirtualGridProxy(info, vgManager.VGridID, vgManager.Binding, true);
                if (checkBinding)
                    vgManager.CheckBinding(vgManager.Binding);
                GlobalTransaction.CommitTransaction();
            }
            return vgManager.VgSubComponent;
        }
    }
}

using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.Exceptions;

using TelveTor.ElementUtils;
using TelveTor.Geometry;


namespace ZenneNia.Extentions.Calculate.Profile
{
    /// <summary>
    /// Korpusi 
    /// </summary>
    public static class HostObjectProfileUtilities
    {
        /// <summary>
        /// Returns the single layer inside the core boundary whose function is Structure. Returns
        /// null when there are no core layers, when none or more than one of them is Structure, and
        /// when any error is thrown.
        /// </summary>
        public static CompoundStructureLayerInfo GetCoreLayer(HostObject host)
        {
            try
            {
                List<CompoundStructureLayerInfo> stct_layers = GetCoreLayers(host);
                if (stct_layers != null && stct_layers.Count > 0)
                {
                    List<CompoundStructureLayerInfo> structure_layers = stct_layers.FindAll(delegate(CompoundStructureLayerInfo x) { return x.Layer.Function == MaterialFunctionAssignment.Structure; });
                    if (structure_layers != null && structure_layers.Count == 1)
                    {
                        return structure_layers[0];
                    }
                }
            }
            catch
            { }
            return null;
        }
        /// <summary>
        /// Only walls and floors are handled. Any other host type, or an error, gives an empty list
        /// and never null.
        /// </summary>
        public static List<CompoundStructureLayerInfo> GetCoreLayers(HostObject host)
        {
            List<CompoundStructureLayerInfo> list = new List<CompoundStructureLayerInfo>();
            try
            {
                if (host is Wall)
                {
                    return GetCoreLayers(host as Wall);
                }
                else if (host is Floor)
                {
                    return GetCoreLayers(host as Floor);
                }

            }
            catch { }
            return list;

        }
        /// <summary>
        /// Keeps the order of GetAllLayers and keeps only the layers inside the core boundary. The
        /// result is empty when the wall has no compound structure.
        /// </summary>
        public static List<CompoundStructureLayerInfo> GetCoreLayers(Wall wall)
        {
            List<CompoundStructureLayerInfo> list = new List<CompoundStructureLayerInfo>();
            try
            {
                List<CompoundStructureLayerInfo> allWallLayers = GetAllLayers(wall);                
                if (allWallLayers != null && allWallLayers.Count > 0)
                {
                    foreach (CompoundStructureLayerInfo lInfo in allWallLayers)
                    {
                        if (lInfo.IsInCoreBoundary) list.Add(lInfo);
                    }
                }
            }
            catch
            { }
            return list;
        }
        public static List<CompoundStructureLayerInfo> GetCoreLayers(Floor floor)
        {
            List<CompoundStructureLayerInfo> list = new List<CompoundStructureLayerInfo>();
            try
            {
                List<CompoundStructureLayerInfo> allFloorLayers = GetAllLayers(floor);
                if (allFloorLayers != null && allFloorLayers.Count > 0)
                {
                    foreach (CompoundStructureLayerInfo lInfo in allFloorLayers)
                    {
                        if (lInfo.IsInCoreBoundary) list.Add(lInfo);
                    }
                }
            }
            catch
            { }
            return list;
        }
        public static List<CompoundStructureLayerInfo> GetAllLayers(HostObject host)
        {
            List<CompoundStructureLayerInfo> list = new List<CompoundStructureLayerInfo>();
            try
            {
                if (host is Wall)
                {
                    return GetAllLayers(host as Wall);
                }
                else if (host is Floor)
                {
                    return GetAllLayers(host as Floor);
                }

            }
            catch { }
            return list;

        }
        /// <summary>
        /// Walks the layers in the order the structure returns them, exterior side first. Each
        /// layer gets a centre line that is parallel to the wall location curve and shifted along
        /// wall.Orientation.
        /// </summary>
        public static List<CompoundStructureLayerInfo> GetAllLayers(Wall wall)
        {
            List<CompoundStructureLayerInfo> list = new List<CompoundStructureLayerInfo>();
            try
            {
                 
                CompoundStructure structure = wall.WallType.GetCompoundStructure();
                if (structure != null)
                {
                    // These flags carry over between iterations. A non-core layer is marked
                    // exterior until the first core layer has been seen, and interior from then
                    // on.
                    bool isCoreLayer = false;
                    bool isExterior = true;//init check exteriorness of the layer
                    bool isInCoreBoundary = false;
                    IList<CompoundStructureLayer> layers = structure.GetLayers();
                    // This is the running sum of the widths of the layers already placed, so it is
                    // the depth of the current layer's outer face.
                    double width = 0;//init width
                    if (layers != null)
                    {                                              
                        Curve wallCenterLineCurve = wall.GetLocationCurveCurve();
                        foreach (CompoundStructureLayer layer in layers)
                        {//layer functionality is not important to calculate, so there is no need to validate layer functionality, to findout is Layer.Function == MaterialFunctionAssignment.Structure;
                            isInCoreBoundary = false;
                            if (structure.IsCoreLayer(layer.LayerId))
                            {//is core layer
                                isInCoreBoundary = true;
                                isCoreLayer = true;
                            }
                            else if (isCoreLayer)// if it is not a core layer and we already have been iterated a core layer, than this is interior layer
                            {
                                isExterior = false;
                            }
                            else //if it is not a core layer and we didnot iterated though core layer yet , than it is an exterior layer
                            {
                                isExterior = true;
                            }
                            double currentWidth = layer.Width;
                            // The location curve lies at mid-width, so the shift starts at half
                            // the wall width, minus the layers before, minus half this layer.
                            // Example: wall 0.3 with layers 0.1 and 0.2 gives offsets 0.1 and
                            // -0.05.
                            double offset = -0.5 * currentWidth - width + wall.Width / 2; //because curve is wall location curve, we need to count wall width in it too, otherwise compartments might not be fitted
                            XYZ vect = wall.Orientation * offset;
                            Curve layerCenterLine = LineUtils.NewLineBound(wallCenterLineCurve.GetEndPoint(0) + vect, wallCenterLineCurve.GetEndPoint(1) + vect);
                            Arc arc = wallCenterLineCurve as Arc;
                            if (arc != null)
                            {
                                // A curved wall's layers are arcs about the same centre: each point
                                // moves along its own radius, to the side the orientation points.
                                XYZ middle = arc.Evaluate(0.5, true);
                                double radialOffset = offset * Math.Sign(wall.Orientation.DotProduct(middle - arc.Center));
                                Func<XYZ, XYZ> shift = p => p + (p - arc.Center).Normalize() * radialOffset;
                                layerCenterLine = Arc.Create(shift(arc.GetEndPoint(0)), shift(arc.GetEndPoint(1)), shift(middle));
                            }
                            list.Add(new CompoundStructureLayerInfo(layer, layerCenterLine, wall.Width, width, isInCoreBoundary, isExterior));
                            // This has to run after the offset is computed, because the offset for
                            // this layer must not include its own width.
                            width = width + currentWidth;
                        }
                    }
                }
               
            }
            catch { }
            return list;
        }
        /// <summary>
        /// This works like the wall version, but the shift runs along the top-face normal from a
        /// line placed at half the floor thickness.
        /// </summary>
        public static List<CompoundStructureLayerInfo> GetAllLayers(Floor floor)
        {
            List<CompoundStructureLayerInfo> list = new List<CompoundStructureLayerInfo>();
            try
            {
                CompoundStructure structure = floor.FloorType.GetCompoundStructure();
                if (structure != null)
                {
                    bool isCoreLayer = false;
                    bool isExterior = true;//init check exteriorness of the layer
                    bool isInCoreBoundary = false;
                    IList<CompoundStructureLayer> layers = structure.GetLayers();
                    double width = 0;//init width
                    if (layers != null)
                    {
                        //count floor center line, project start
                        Face topFace = floor.GetGeometryObjectFromReference(HostObjectUtils.GetTopFaces(floor)[0]) as Face;
                        MeshTriangle topTriangle = topFace.Triangulate().get_Triangle(0);
                        XYZ start = (topTriangle.get_Vertex(0) + topTriangle.get_Vertex(1) + topTriangle.get_Vertex(2)) * (1.0 / 3);
                        // A point inside the top face is the anchor for the floor
                        // centre line.
                        XYZ proj = floor.GetVerticalProjectionPoint(start, FloorFace.Top);
                        XYZ normal = floor.GetNormalAtVerticalProjectionPoint(proj, FloorFace.Top);
                        double thickness = CompoundStructureLayerUtils.GetThicknessFromLayers(floor);
                        // The line runs 10 units each way along the floor direction. It is used
                        // only as a reference line for the parts test and does not stand for the
                        // floor's real extent.
                        XYZ f_dir = FloorUtils.GetFloorStartToEndDirection(floor);
                        //move projected point lower to have the beginning of floor centerline
                        proj = proj + (normal.Negate() * (thickness / 2)); // down to 1/2 thickness
                        //reform it to long curve
                        Curve floorCenterLine = LineUtils.NewLineBound(proj + f_dir * (-10), proj + f_dir * (10));
                        foreach (CompoundStructureLayer layer in layers)
                        {//layer functionality is not important to calculate, so there is no need to validate layer functionality, to findout is Layer.Function == MaterialFunctionAssignment.Structure;
                            isInCoreBoundary = false;
                            if (structure.IsCoreLayer(layer.LayerId))
                            {//is core layer
                                isInCoreBoundary = true;
                                isCoreLayer = true;
                            }
                            else if (isCoreLayer)// if it is not a core layer and we already have been iterated a core layer, than this is interior layer
                            {
                                isExterior = false;
                            }
                            else //if it is not a core layer and we didnot iterated though core layer yet , than it is an exterior layer
                            {
                                isExterior = true;
                            }
                            double currentWidth = layer.Width;
                            // Same rule as for walls. Example: thickness 0.4 with layers 0.1 and
                            // 0.3 gives offsets 0.15 and -0.05 along the normal.
                            double offset = -0.5 * currentWidth - width + thickness / 2; //because curve is floor center line, we need to count floor thickness in it too, otherwise compartments might not be fitted
                            XYZ vect = normal * offset;

                            Curve layerCenterLine = LineUtils.NewLineBound(floorCenterLine.GetEndPoint(0) + vect, floorCenterLine.GetEndPoint(1) + vect);
                            list.Add(new CompoundStructureLayerInfo(layer, layerCenterLine, thickness, width, isInCoreBoundary, isExterior));
                            width = width + currentWidth;
                        }
                    }
                }

            }
            catch { }
            return list;
        }
        /// <summary>
        /// Only the type is known here, so layers get no centre line and both widths are 0. Callers
        /// must not use CenterCurve from this result.
        /// </summary>
        public static List<CompoundStructureLayerInfo> GetAllLayers(HostObjAttributes hostType)
        {
            List<CompoundStructureLayerInfo> list = new List<CompoundStructureLayerInfo>();
            try
            {

                CompoundStructure structure = hostType.GetCompoundStructure();
                if (structure != null)
                {
                    bool isCoreLayer = false;
                    bool isExterior = true;//init check exteriorness of the layer
                    bool isInCoreBoundary = false;
                    IList<CompoundStructureLayer> layers = structure.GetLayers();
                    if (layers != null)
                    {
                        foreach (CompoundStructureLayer layer in layers)
                        {//layer functionality is not important to calculate, so there is no need to validate layer functionality, to findout is Layer.Function == MaterialFunctionAssignment.Structure;
                            isInCoreBoundary = false;
                            if (structure.IsCoreLayer(layer.LayerId))
                            {//is core layer
                                isInCoreBoundary = true;
                                isCoreLayer = true;
                            }
                            else if (isCoreLayer)// if it is not a core layer and we already have been iterated a core layer, than this is interior layer
                            {
                                isExterior = false;
                            }
                            else //if it is not a core layer and we didnot iterated though core layer yet , than it is an exterior layer
                            {
                                isExterior = true;
                            }
                            list.Add(new CompoundStructureLayerInfo(layer, null, 0, 0, isInCoreBoundary, isExterior));
                        }
                    }
                }
                
            }
            catch { }
            return list;
        }
        public static Curve GetCoreLayerCurve(HostObject host)
        {
            double width = 0;
            return GetCoreLayerCurve(host, out width);
        }
        public static Curve GetCoreLayerCurve(HostObject host, out double width)
        {
            width = 0;
            bool isCoreStructure = false;
            return GetCoreLayerCurve(host,out width,out isCoreStructure);
        }
        /// <summary>
        /// width and isCoreStructure are set only when exactly one core Structure layer exists.
        /// Otherwise the result is null, 0 and false.
        /// </summary>
        public static Curve GetCoreLayerCurve(HostObject host, out double width, out bool isCoreStructure)
        {
            isCoreStructure = false;
            width = 0;
            try
            {
                CompoundStructureLayerInfo core_layer_info = GetCoreLayer(host);
                if (core_layer_info != null)
                {
                    width = core_layer_info.Layer.Width;
                    isCoreStructure = true;
                    return core_layer_info.CenterCurve;
                }
            }
            catch
            { }
            return null;
        }
        /// <summary>
        /// valides wether core layers are searched and  have only one structure layer witgin
        /// </summary>
        /// <param name="wall"></param>
        /// <param name="message"></param>
        /// <returns></returns>
        public static bool ValidateCoreLayers(Wall wall, out string message)
        {
            message = "";
            try
            {
                List<CompoundStructureLayerInfo> allCoreLayers = GetCoreLayers(wall); 
                if (allCoreLayers != null && allCoreLayers.Count > 0)
                {                    
                    List<CompoundStructureLayerInfo> structure_layers = allCoreLayers.FindAll(delegate(CompoundStructureLayerInfo x) { return  x.Layer.Function == MaterialFunctionAssignment.Structure; });
                    if (structure_layers != null && structure_layers.Count > 0)
                    {
                        if (structure_layers.Count > 1)
                        {
                            message = "Found more than 1  structure layer in core boundary of wall.";
                        }
                        else
                        {
                            return true;
                        }
                    }
                    else
                    {
                        message = "No structure layer found in core boundary of wall.";
                    }
                }
                else
                {
                    message = "Wall has no core layers.";
                }

            }
            catch{}
            return false;
        }
        /// <summary>
        /// gets parts lying within each layer
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="allLayers"></param>
        /// <param name="parts"></param>
        /// <param name="frameHostBottomToTopDirection"></param>
        /// <returns></returns>
        public static List<Tuple<CompoundStructureLayerInfo, List<Part>>> BindLayersWithParts(Document doc, List<CompoundStructureLayerInfo> allLayers, List<Part> parts, XYZ frameHostBottomToTopDirection)
        {
            List<Tuple<CompoundStructureLayerInfo, List<Part>>> resColl = new List<Tuple<CompoundStructureLayerInfo, List<Part>>>();
            try
            {
                List<Tuple<Part,XYZ>> allPartCenters = new List<Tuple<Part, XYZ>>();
                foreach (Part part in parts)
                {
                    List<Solid> solids = SolidUtilities.GetSolids(part);
                    if (solids != null && solids.Count > 0)
                        allPartCenters.Add(new Tuple<Part, XYZ>(part, solids[0].ComputeCentroid()));
                }
                foreach (CompoundStructureLayerInfo currentLayerInfo in allLayers)
                {
                    // The plane has the bottom-to-top direction as its normal. Centroids are
                    // flattened onto it so height does not affect the distance test.
                    Plane currentProjectionPlane = new Plane(frameHostBottomToTopDirection, currentLayerInfo.CenterCurve.GetEndPoint(0));// perpendicular
                    Tuple<CompoundStructureLayerInfo,List<Part>> currentLayerBind = new Tuple<CompoundStructureLayerInfo,List<Part>>(currentLayerInfo,new List<Part>());
                    foreach(Tuple<Part,XYZ> currentPartesBind in allPartCenters)
                    {
                        XYZ projectedPoint = ProjectionUtils.PointProjectionOnPlane(currentProjectionPlane, currentPartesBind.Item2);
                        if (projectedPoint != null)
                        {
                            Autodesk.Revit.ApplicationServices.Application address = doc.Application;                            
                            // Each layer's CenterCurve must be a Line. The null CenterCurve from
                            // the type-only overload fails here, and the catch then returns only
                            // the layers matched so far.
                            Line projectionLine = LineUtils.MakeLineUnbound(currentLayerInfo.CenterCurve as Line);
                            // A part belongs to a layer when its flattened centroid lies within
                            // half the layer width of the layer's unbounded centre line.
                            if (ProjectionUtils.GetPointProjected(projectionLine, projectedPoint).DistanceTo(projectedPoint) < currentLayerInfo.Layer.Width / 2)
                            {
                                currentLayerBind.Item2.Add(currentPartesBind.Item1);
                            }
                        }

                    }
                    resColl.Add(currentLayerBind);
                }

            }
            catch{}
            return resColl;
        }


    }
}

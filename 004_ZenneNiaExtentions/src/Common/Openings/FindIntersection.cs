/*
 * Finds where a curve crosses an element's solid geometry. The element's fine-detail geometry is
 * walked, covering both top-level solids and solids nested in geometry instances, and each face is
 * intersected with the curve. Every point of an overlapping result is recorded together with its
 * face. oFaces is replaced and comes back as a list parallel to the returned point list, index for
 * index.
 */
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using TelveTor.Geometry;

using ZenneNia.Extentions.Common.StorageClasses;

namespace ZenneNia.Extentions.Common.Openings
{
	public class FindIntersection
	{
		public static List<XYZ> FindIntersectionsMethod(Curve oCurve, Element oElement, ref List<Face> oFaces, UIApplication _uiApp)
		{
			List<XYZ> intersecPointsList = new List<XYZ>();
			// Reset even when no geometry is found, so callers get an empty list rather than their
			// previous faces.
			oFaces = new List<Face>();

			GeometryElement geo = GeometryObjectUtils.GetGeometryElement(oElement, _uiApp.Application.Create, null, true, false, ViewDetailLevel.Fine);
			if (geo != null)
			{
				foreach (GeometryObject geoObj in geo)
				{
					if (geoObj != null && geoObj is Solid)
					{
						Solid geoSolid = geoObj as Solid;
						if (geoSolid != null && geoSolid.Faces != null)
						{
							FaceArrayIterator fIt = geoSolid.Faces.ForwardIterator();
							while (fIt.MoveNext())
							{
								if (fIt.Current is Face)
								{
									Face oFace = (Face)fIt.Current;

									IntersectionResultArray results = null;
									SetComparisonResult interReTemp = oFace.Intersect(oCurve, out results);
									// Only Overlap results contribute points; every other
									// comparison result adds nothing.
									if (interReTemp == SetComparisonResult.Overlap)
									{
										System.Collections.IEnumerator iEnum = results.GetEnumerator();
										while (iEnum.MoveNext())
										{
											if (iEnum.Current is IntersectionResult)
											{
												IntersectionResult iResult = (IntersectionResult)iEnum.Current;
												if (iResult.XYZPoint != null)
												{
													XYZ intersecPoint = iResult.XYZPoint;
													intersecPointsList.Add(intersecPoint);
													// Added at the same index as its point, so oFaces[i]
													// is the face hit at intersecPointsList[i]; a face
													// crossed twice appears twice.
													oFaces.Add(oFace);
												}
											}
										}
									}
								}
							}
						}
					}

					if (geoObj != null && geoObj is GeometryInstance)
					{
						// Solids inside geometry instances are searched one level deep with the
						// same face test as top-level solids.
						GeometryElement objGeom = GeometryObjectUtils.GetInstanceGeometryElementFromGeometryInstance(geoObj);
						if (objGeom != null)
						{
							foreach (GeometryObject geoObjInstance in objGeom)
							{
								if (geoObjInstance != null && geoObjInstance is Solid)
								{
									Solid geoSolid = geoObjInstance as Solid;
									if (geoSolid != null && geoSolid.Faces != null)
									{
										FaceArrayIterator fIt = geoSolid.Faces.ForwardIterator();
										while (fIt.MoveNext())
										{
											if (fIt.Current is Face)
											{
												Face oFace = (Face)fIt.Current;

												IntersectionResultArray results = null;
												SetComparisonResult interReTemp = oFace.Intersect(oCurve, out results);
												if (interReTemp == SetComparisonResult.Overlap)
												{
													System.Collections.IEnumerator iEnum = results.GetEnumerator();
													while (iEnum.MoveNext())
													{
														if (iEnum.Current is IntersectionResult)
														{
															IntersectionResult iResult = (IntersectionResult)iEnum.Current;
															if (iResult.XYZPoint != null)
															{
																XYZ intersecPoint = iResult.XYZPoint;
																intersecPointsList.Add(intersecPoint);
																oFaces.Add(oFace);
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
			try
			{
				// With PRO set and exactly two hits, the pair is ordered top first: points at Z
				// 1.0 and 3.0 are swapped so index 0 holds Z 3.0, and the faces swap with them to
				// stay aligned. Any other count keeps discovery order.
				if (GlobalParametersOpenings.PRO && oFaces != null && oFaces.Count == 2 && intersecPointsList != null && intersecPointsList.Count == 2 && intersecPointsList[0].Z < intersecPointsList[1].Z)
				{
					XYZ tIP = intersecPointsList[0];
					intersecPointsList[0] = intersecPointsList[1];
					intersecPointsList[1] = tIP;

					Face tempF = oFaces[0];
					oFaces[0] = oFaces[1];
					oFaces[1] = tempF;
				}
			}
			catch { }
			return intersecPointsList;
		}
	}
}

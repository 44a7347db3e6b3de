/*
 * Stretches one drawing entity in place, measured against either a cutoff value on the X or Y axis
 * or a rectangular window, and moves each qualifying point by a given vector. StretchEntity
 * dispatches on the entity's runtime type. Polylines, lines, arcs, hatch boundaries, wipeouts and
 * rotated or aligned dimensions move only their qualifying points. Block references are either
 * resized through a dynamic distance property or moved whole, and other entities move whole when
 * one reference point qualifies. IsInside and UpdateHatchPtOcs apply the same 0.1 margin used in
 * most branches. Every edit is made on the entity object itself, so it has to be open for write.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System.Collections.Generic;

namespace GARTATRO.Module.Ks.Drawings {
    /// <summary>
    /// Holds no state; each call reads and changes only the entity passed in.
    /// </summary>
    public static class SuperStretchEngine {
        /// <summary>
        /// 严格判定点是否在范围内（包含0.1mm容差）
        /// </summary>
        private static bool IsInside(Point3d pt, Extents3d win) {
            // The window is widened by 0.1 on every side and Z is ignored, so with MaxPoint.X = 50
            // a point at X = 50.05 counts as inside and one at X = 50.2 does not.
            return pt.X >= win.MinPoint.X - 0.1 && pt.X <= win.MaxPoint.X + 0.1 &&
                   pt.Y >= win.MinPoint.Y - 0.1 && pt.Y <= win.MaxPoint.Y + 0.1;
        }

        /// <summary>
        /// 原位覆盖式拉伸（完全保留原始实体的 Handle、属性、颜色、标注等）
        /// </summary>
        public static void StretchEntity(Entity ent, double line, double delta, bool isX, bool moveGreater, bool useWindow, Extents3d win, Vector3d moveVec) {
            // 1. 处理 Polyline（逐顶点移动，保留凸度）
            if (ent is Polyline pl) {
                // GetPoint3dAt returns vertices in world coordinates while SetPointAt takes 2D
                // points in the polyline's own plane, so a moved world point is projected back
                // through this matrix first.
                Matrix3d wcs2ocs = Matrix3d.WorldToPlane(pl.Normal);

                for (int i = 0; i < pl.NumberOfVertices; i++) {
                    Point3d pt = pl.GetPoint3dAt(i);
                    bool inRange = false;

                    if (useWindow) {
                        inRange = IsInside(pt, win);
                    } else {
                        // In cutoff mode a vertex qualifies only when it lies more than 0.1 past
                        // line on the chosen side: with line = 100, isX and moveGreater, X =
                        // 100.05 stays and X = 100.2 moves.
                        double val = isX ? pt.X : pt.Y;
                        inRange = moveGreater ? val > line + 0.1 : val < line - 0.1;
                    }

                    if (inRange) {
                        Point3d pNew = pt + moveVec;
                        Point3d ocsNew = pNew.TransformBy(wcs2ocs);
                        // Only the vertex position is replaced; the bulge stored for that vertex
                        // is kept, so an arc segment keeps its bulge while its chord changes.
                        pl.SetPointAt(i, new Point2d(ocsNew.X, ocsNew.Y));
                    }
                }
            }
            // 2. 处理 Line（按端点移动）
            else if (ent is Line line2) {
                // Each endpoint is tested on its own and compared directly with line, without the
                // 0.1 margin: with line = 100, isX and moveGreater, a start at X = 100.05 moves.
                // Moving one end stretches the line, and moving both translates it.
                line2.StartPoint = (useWindow ? IsInside(line2.StartPoint, win) : moveGreater ? (isX ? line2.StartPoint.X > line : line2.StartPoint.Y > line) : (isX ? line2.StartPoint.X < line : line2.StartPoint.Y < line)) ?
                    line2.StartPoint + moveVec : line2.StartPoint;
                line2.EndPoint = (useWindow ? IsInside(line2.EndPoint, win) : moveGreater ? (isX ? line2.EndPoint.X > line : line2.EndPoint.Y > line) : (isX ? line2.EndPoint.X < line : line2.EndPoint.Y < line)) ?
                    line2.EndPoint + moveVec : line2.EndPoint;
            }
            // 3. 处理 Arc（保留圆弧几何结构）
            else if (ent is Arc arc) {
                try {
                    // The arc is rebuilt through three points (start, parameter midpoint and end),
                    // each tested and moved independently. If all three move, the arc is
                    // translated; if only some move, the circle through the new points gives the
                    // new center and radius.
                    Point3d oldStart = arc.StartPoint;
                    Point3d oldEnd = arc.EndPoint;

                    Point3d newStart = (useWindow ? IsInside(oldStart, win) : moveGreater ? (isX ? oldStart.X > line : oldStart.Y > line) : (isX ? oldStart.X < line : oldStart.Y < line)) ?
                        oldStart + moveVec : oldStart;

                    // The point halfway between the start and end parameters lies on the arc
                    // between its ends, so the three points fix the arc's side before anything
                    // moves.
                    Point3d oldMid = arc.GetPointAtParameter((arc.StartParam + arc.EndParam) / 2.0);
                    Point3d newMid = (useWindow ? IsInside(oldMid, win) : moveGreater ? (isX ? oldMid.X > line : oldMid.Y > line) : (isX ? oldMid.X < line : oldMid.Y < line)) ?
                        oldMid + moveVec : oldMid;

                    Point3d newEnd = (useWindow ? IsInside(oldEnd, win) : moveGreater ? (isX ? oldEnd.X > line : oldEnd.Y > line) : (isX ? oldEnd.X < line : oldEnd.Y < line)) ?
                        oldEnd + moveVec : oldEnd;

                    // This constructor throws when the three points are coincident or collinear,
                    // for example when a move lines them up. The catch below then leaves the arc
                    // as it was, because nothing has been assigned yet.
                    var newCircle = new CircularArc3d(newStart, newMid, newEnd);
                    arc.Center = newCircle.Center;
                    arc.Radius = newCircle.Radius;
                    
                    Vector3d v1 = newStart - newCircle.Center;
                    Vector3d v2 = newEnd - newCircle.Center;
                    // The angles come from the X and Y of the offsets from the new center, taken
                    // in the arc's own coordinate system.
                    Matrix3d arcW2o = Matrix3d.WorldToPlane(arc.Normal);
                    Vector3d o1 = v1.TransformBy(arcW2o);
                    Vector3d o2 = v2.TransformBy(arcW2o);
                    // Atan2 gives angles in the range -π to π, measured from the X axis of the
                    // arc's plane. An offset of (0, 5) from the new center gives π/2.
                    arc.StartAngle = System.Math.Atan2(o1.Y, o1.X);
                    arc.EndAngle = System.Math.Atan2(o2.Y, o2.X);
                } catch {
                    // 弧形无法修改时跳过
                }
            }
            // 4. 处理 Hatch（重建边界环）
            else if (ent is Hatch hatch) {
                // oldLoops keeps the original loop objects so that the catch block can put them
                // back. loopsRemoved tells the catch whether the hatch has already been emptied.
                var oldLoops = new List<HatchLoop>();
                bool loopsRemoved = false;
                try {
                    // The hatch is made non-associative before its loops are replaced, so it no
                    // longer tracks the objects its boundary came from.
                    hatch.Associative = false;
                    Matrix3d ocs2wcs = Matrix3d.PlaneToWorld(hatch.Normal);
                    Matrix3d wcs2ocs = Matrix3d.WorldToPlane(hatch.Normal);
                    // Loop geometry is stored as 2D points in the hatch plane at this elevation.
                    // elev and the two matrices let UpdateHatchPtOcs test and move each point in
                    // world coordinates.
                    double elev = hatch.Elevation;
                    int numLoops = hatch.NumberOfLoops;

                    var newLoops = new List<System.Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>>();
                    var newLoopsV2 = new List<System.Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>>();

                    // 1. 先把全部的边界轮廓存下来，不要一边遍历一边删除！
                    for (int i = 0; i < numLoops; i++) {
                        HatchLoop loop = hatch.GetLoopAt(i);
                        oldLoops.Add(loop);
                        HatchLoopTypes type = loop.LoopType;
                        // The Derived flag is cleared on every rebuilt loop type. The Polyline
                        // flag is then set or cleared to match the form in which the loop is
                        // rebuilt.
                        type &= ~HatchLoopTypes.Derived;

                        if (loop.IsPolyline) {
                            type |= HatchLoopTypes.Polyline;
                            Point2dCollection pts = new Point2dCollection();
                            DoubleCollection bulges = new DoubleCollection();
                            // Bulges are copied unchanged, so each curved segment keeps its bulge
                            // while its end vertices move.
                            foreach (BulgeVertex v in loop.Polyline) {
                                pts.Add(UpdateHatchPtOcs(v.Vertex, elev, ocs2wcs, wcs2ocs, line, delta, isX, moveGreater, useWindow, win, moveVec));
                                bulges.Add(v.Bulge);
                            }
                            newLoops.Add(new System.Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>(type, pts, bulges));
                        } else {
                            type &= ~HatchLoopTypes.Polyline;
                            Curve2dCollection curves = loop.Curves;
                            // An edge loop with no curves is not rebuilt at all, yet it is still
                            // removed below, so the hatch loses that loop.
                            if (curves == null || curves.Count == 0) continue;

                            Curve2dCollection newCurves = new Curve2dCollection();
                            IntegerCollection edgeTypes = new IntegerCollection();
                            foreach (Curve2d c in curves) {
                                if (c is LineSegment2d l) {
                                    Point2d p1 = UpdateHatchPtOcs(l.StartPoint, elev, ocs2wcs, wcs2ocs, line, delta, isX, moveGreater, useWindow, win, moveVec);
                                    Point2d p2 = UpdateHatchPtOcs(l.EndPoint, elev, ocs2wcs, wcs2ocs, line, delta, isX, moveGreater, useWindow, win, moveVec);
                                    newCurves.Add(new LineSegment2d(p1, p2));
                                    edgeTypes.Add((int)HatchEdgeType.Line);
                                } else if (c is CircularArc2d a) {
                                    Point2d center = UpdateHatchPtOcs(a.Center, elev, ocs2wcs, wcs2ocs, line, delta, isX, moveGreater, useWindow, win, moveVec);
                                    // A full circle edge is tested and moved by its center. Other
                                    // arc edges are rebuilt through their start, middle and end
                                    // points, so they keep meeting the adjacent edges.
                                    if (a.IsClosed()) {
                                        // Radius, angles, reference vector and direction are
                                        // copied, so the circle keeps its parameterisation and
                                        // only its center can shift.
                                        newCurves.Add(new CircularArc2d(center, a.Radius, a.StartAngle, a.EndAngle, a.ReferenceVector, a.IsClockWise));
                                    } else {
                                        Interval iv = a.GetInterval();
                                        Point2d aS = UpdateHatchPtOcs(a.StartPoint, elev, ocs2wcs, wcs2ocs, line, delta, isX, moveGreater, useWindow, win, moveVec);
                                        Point2d aM = UpdateHatchPtOcs(a.EvaluatePoint((iv.LowerBound + iv.UpperBound) / 2.0), elev, ocs2wcs, wcs2ocs, line, delta, isX, moveGreater, useWindow, win, moveVec);
                                        Point2d aE = UpdateHatchPtOcs(a.EndPoint, elev, ocs2wcs, wcs2ocs, line, delta, isX, moveGreater, useWindow, win, moveVec);
                                        // Three-point construction lets the edge bend to fit its
                                        // moved endpoints. If only the middle moves, the points
                                        // may become collinear and throw, which sends control to
                                        // the restore path.
                                        newCurves.Add(new CircularArc2d(aS, aM, aE));
                                    }
                                    edgeTypes.Add((int)HatchEdgeType.CircularArc);
                                } else {
                                    // Edges other than lines and circular arcs, such as ellipses
                                    // or splines, are copied unmoved and tagged with their own edge type.
                                    newCurves.Add((Curve2d)c.Clone());
                                    // Any edge that is not a line, a circular arc or an elliptical
                                    // arc is tagged Spline. The cloned curve keeps its original
                                    // position.
                                    edgeTypes.Add((int)(c is EllipticalArc2d ? HatchEdgeType.EllipticalArc : HatchEdgeType.Spline));
                                }
                            }
                            newLoopsV2.Add(new System.Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>(type, newCurves, edgeTypes));
                        }
                    }

                    // 2. 安全的清理（遍历完毕后再删除）
                    loopsRemoved = true;
                    // Loops are removed from the last index down, so each removal leaves the
                    // indices still to be removed unchanged.
                    for (int i = hatch.NumberOfLoops - 1; i >= 0; i--) {
                        hatch.RemoveLoopAt(i);
                    }

                    // 3. 追加边界
                    foreach (var item in newLoops) {
                        // All polyline loops are appended before all edge loops, so when the two
                        // kinds were interleaved the final loop order differs from the original
                        // order.
                        hatch.AppendLoop(item.Item1, item.Item2, item.Item3);
                    }
                    foreach (var item in newLoopsV2) {
                        hatch.AppendLoop(item.Item1, item.Item2, item.Item3);
                    }

                    // EvaluateHatch is called only if at least one loop survives. Curve loops with
                    // no curves are skipped above, so a hatch can end with zero loops.
                    if (hatch.NumberOfLoops > 0) {
                        // EvaluateHatch recomputes the fill for the new boundary.
                        hatch.EvaluateHatch(true);
                    }
                } catch {
                    // A rebuilt loop that cannot be appended or evaluated puts the original
                    // boundary back, so the hatch keeps all its loops unstretched.
                    if (loopsRemoved) {
                        // Any loops appended before the failure are cleared first, then every
                        // saved original loop is appended in its original order and the fill is
                        // recomputed.
                        for (int i = hatch.NumberOfLoops - 1; i >= 0; i--) hatch.RemoveLoopAt(i);
                        foreach (HatchLoop loop in oldLoops) hatch.AppendLoop(loop);
                        if (hatch.NumberOfLoops > 0) hatch.EvaluateHatch(true);
                    }
                }
            }
            // 5. 处理 Wipeout（移动范围内的拉伸点）
            else if (ent is Wipeout wipeout) {
                Point3dCollection pts = new Point3dCollection();
                // The stretch points are fetched in world coordinates, tested exactly like
                // polyline vertices, and the indices that qualify are moved together in one
                // MoveStretchPointsAt call. No call is made when none qualify.
                wipeout.GetStretchPoints(pts);
                IntegerCollection inds = new IntegerCollection();
                for (int i = 0; i < pts.Count; i++) {
                    bool inRange = false;
                    if (useWindow) {
                        inRange = IsInside(pts[i], win);
                    } else {
                        double val = isX ? pts[i].X : pts[i].Y;
                        inRange = moveGreater ? val > line + 0.1 : val < line - 0.1;
                    }
                    if (inRange) inds.Add(i);
                }
                if (inds.Count > 0) wipeout.MoveStretchPointsAt(inds, moveVec);
            }
            // 6. 处理 Dimension（按定义点移动）
            else if (ent is Dimension dim) {
                // Only rotated and aligned dimensions are edited; any other Dimension type passes
                // through this branch unchanged.
                if (dim is RotatedDimension rd) {
                    // Each defining point gets the same 0.1-margin test as polyline vertices, so
                    // the two extension-line origins and the dimension-line point can move
                    // independently.
                    bool m1 = useWindow ? IsInside(rd.XLine1Point, win) : (isX ? (moveGreater ? rd.XLine1Point.X > line + 0.1 : rd.XLine1Point.X < line - 0.1) : (moveGreater ? rd.XLine1Point.Y > line + 0.1 : rd.XLine1Point.Y < line - 0.1));
                    bool m2 = useWindow ? IsInside(rd.XLine2Point, win) : (isX ? (moveGreater ? rd.XLine2Point.X > line + 0.1 : rd.XLine2Point.X < line - 0.1) : (moveGreater ? rd.XLine2Point.Y > line + 0.1 : rd.XLine2Point.Y < line - 0.1));
                    rd.XLine1Point = m1 ? rd.XLine1Point + moveVec : rd.XLine1Point;
                    rd.XLine2Point = m2 ? rd.XLine2Point + moveVec : rd.XLine2Point;
                    bool mm = useWindow ? IsInside(rd.DimLinePoint, win) : (isX ? (moveGreater ? rd.DimLinePoint.X > line + 0.1 : rd.DimLinePoint.X < line - 0.1) : (moveGreater ? rd.DimLinePoint.Y > line + 0.1 : rd.DimLinePoint.Y < line - 0.1));
                    rd.DimLinePoint = mm ? rd.DimLinePoint + moveVec : rd.DimLinePoint;
                    // Text moves by the full vector when both extension points move and by half
                    // when only one moves. With moveVec = (100, 0) and only XLine2Point moving,
                    // the text shifts by 50 and stays near the middle of the longer span.
                    if (m1 && m2) rd.TextPosition += moveVec;
                    else if (m1 || m2) rd.TextPosition += (moveVec / 2.0);
                } else if (dim is AlignedDimension ad) {
                    bool m1 = useWindow ? IsInside(ad.XLine1Point, win) : (isX ? (moveGreater ? ad.XLine1Point.X > line + 0.1 : ad.XLine1Point.X < line - 0.1) : (moveGreater ? ad.XLine1Point.Y > line + 0.1 : ad.XLine1Point.Y < line - 0.1));
                    bool m2 = useWindow ? IsInside(ad.XLine2Point, win) : (isX ? (moveGreater ? ad.XLine2Point.X > line + 0.1 : ad.XLine2Point.X < line - 0.1) : (moveGreater ? ad.XLine2Point.Y > line + 0.1 : ad.XLine2Point.Y < line - 0.1));
                    ad.XLine1Point = m1 ? ad.XLine1Point + moveVec : ad.XLine1Point;
                    ad.XLine2Point = m2 ? ad.XLine2Point + moveVec : ad.XLine2Point;
                    bool mm = useWindow ? IsInside(ad.DimLinePoint, win) : (isX ? (moveGreater ? ad.DimLinePoint.X > line + 0.1 : ad.DimLinePoint.X < line - 0.1) : (moveGreater ? ad.DimLinePoint.Y > line + 0.1 : ad.DimLinePoint.Y < line - 0.1));
                    ad.DimLinePoint = mm ? ad.DimLinePoint + moveVec : ad.DimLinePoint;
                    // Same text rule as for rotated dimensions, applied to the aligned dimension's
                    // points.
                    if (m1 && m2) ad.TextPosition += moveVec;
                    else if (m1 || m2) ad.TextPosition += (moveVec / 2.0);
                }
            }
            // 7. 处理块参照
            else if (ent is BlockReference block) {
                // 跨越拉伸线的动态块：直接修改 DynamicBlockReferencePropertyCollection 中的距离参数
                try {
                    // If the extents cannot be computed, the exception goes to the outer catch and
                    // the block is left untouched.
                    Extents3d beExt = block.GeometricExtents;
                    bool beInside = false;
                    bool beTouch = false;
                    if (useWindow) {
                        // In window mode a block is inside only when both corners of its extents
                        // lie in the widened window. It is touching when its extents overlap the
                        // window without being fully inside.
                        beInside = IsInside(beExt.MinPoint, win) && IsInside(beExt.MaxPoint, win);
                        beTouch = !beInside && (beExt.MaxPoint.X >= win.MinPoint.X && beExt.MinPoint.X <= win.MaxPoint.X && beExt.MaxPoint.Y >= win.MinPoint.Y && beExt.MinPoint.Y <= win.MaxPoint.Y);
                    } else {
                        // In cutoff mode the block is inside when the middle of its extents lies
                        // more than 0.1 past line, and crossing when its extents reach more than
                        // 0.1 past line on both sides. Extents spanning 0 to 200 with line = 100
                        // cross, but the middle at 100 is not past 100.1, so the block is not
                        // moved whole.
                        double bMid = isX ? (beExt.MinPoint.X + beExt.MaxPoint.X) / 2.0 : (beExt.MinPoint.Y + beExt.MaxPoint.Y) / 2.0;
                        beInside = moveGreater ? bMid > line + 0.1 : bMid < line - 0.1;
                        beTouch = (isX ? beExt.MinPoint.X < line - 0.1 && beExt.MaxPoint.X > line + 0.1 : beExt.MinPoint.Y < line - 0.1 && beExt.MaxPoint.Y > line + 0.1);
                    }

                    // Only a crossing dynamic block is resized. Every other block is moved whole
                    // when beInside holds. In window mode the two flags exclude each other, but in
                    // cutoff mode a crossing block that is not dynamic can still be moved whole.
                    if (beTouch && block.IsDynamicBlock) {
                        // 这是一个动态块，尝试直接修改关联的拉伸变量属性
                        DynamicBlockReferencePropertyCollection props = block.DynamicBlockReferencePropertyCollection;
                        foreach (DynamicBlockReferenceProperty prop in props) {
                            if (!prop.ReadOnly && prop.UnitsType == DynamicBlockReferencePropertyUnitsType.Distance) {
                                string pn = prop.PropertyName.ToUpper();
                                // Writable distance properties are checked in collection order.
                                // The first one whose upper-cased name contains any of these
                                // fragments and accepts the new value is the only one changed; the
                                // break stops the loop after that success.
                                if (pn.Contains("长") || pn.Contains("宽") || pn.Contains("高") || pn.Contains("深") || pn.Contains("距") || pn.Contains("DIST") || pn.Contains("LEN")) {
                                    try {
                                        // A value that cannot be converted or assigned is caught
                                        // here, and the loop goes on to the next property.
                                        double cur = System.Convert.ToDouble(prop.Value);
                                        // The distance grows by delta on the moveGreater side and
                                        // shrinks by delta otherwise, and it is floored at 1: cur
                                        // = 30, delta = 50 and moveGreater false give -20, which
                                        // is stored as 1.
                                        double inc = moveGreater ? delta : -delta;
                                        double nv = cur + inc;
                                        if (nv < 1) nv = 1.0;
                                        prop.Value = nv;
                                        break;
                                    } catch { }
                                }
                            }
                        }
                    } else if (beInside) {
                        // 整块位于范围内：平移插入点，保留块的动态参数与属性
                        block.Position += moveVec;
                    }
                } catch { }
            }
            // 8. 处理 其他 实体（按参考点判定后整体平移）
            else {
                // 绝大多数其他实体（Text、MText、Circle等）
                try {
                    // The reference point is the location, position or center for text, circles
                    // and ellipses. For every other entity it is the XY middle of its geometric
                    // extents, with Z set to 0.
                    Point3d mainPt = Point3d.Origin;
                    bool gotPt = false;
                    if (ent is MText mt) { mainPt = mt.Location; gotPt = true; }
                    else if (ent is DBText dt) { mainPt = dt.Position; gotPt = true; }
                    else if (ent is Circle ci) { mainPt = ci.Center; gotPt = true; }
                    else if (ent is Ellipse el) { mainPt = el.Center; gotPt = true; }
                    else {
                        Extents3d ee = ent.GeometricExtents;
                        mainPt = new Point3d((ee.MinPoint.X + ee.MaxPoint.X) / 2.0, (ee.MinPoint.Y + ee.MaxPoint.Y) / 2.0, 0);
                        gotPt = true;
                    }
                    if (gotPt) {
                        // The reference point gets the same window or 0.1-margin cutoff test as
                        // the vertices in other branches.
                        bool inRange = useWindow ? IsInside(mainPt, win) : (moveGreater ? (isX ? mainPt.X : mainPt.Y) > line + 0.1 : (isX ? mainPt.X : mainPt.Y) < line - 0.1);
                        if (inRange) {
                            // The whole entity is translated by moveVec. Any exception, such as
                            // extents that cannot be computed, is swallowed and the entity stays
                            // where it was.
                            ent.TransformBy(Matrix3d.Displacement(moveVec));
                        }
                    }
                } catch { }
            }
        }

        /// <summary>
        /// 将 Hatch 局部(OCS) Point2d 投影到 WCS 检查拉伸范围，若命中则平移并反解算回 OCS
        /// </summary>
        private static Point2d UpdateHatchPtOcs(Point2d pt, double elev, Matrix3d ocs2wcs, Matrix3d wcs2ocs, double line, double delta, bool isX, bool moveGreater, bool useWindow, Extents3d win, Vector3d moveVec) {
            // The 2D point is lifted to the hatch elevation before it is taken to world
            // coordinates. A moved point is projected back and its Z dropped, and a point that
            // fails the test is returned exactly as given.
            Point3d w = new Point3d(pt.X, pt.Y, elev).TransformBy(ocs2wcs);
            bool inRange = useWindow ? IsInside(w, win) : moveGreater ? (isX ? w.X : w.Y) > line + 0.1 : (isX ? w.X : w.Y) < line - 0.1;
            if (inRange) {
                Point3d pM = w + moveVec;
                Point3d oM = pM.TransformBy(wcs2ocs);
                return new Point2d(oM.X, oM.Y);
            }
            return pt;
        }
    }
}

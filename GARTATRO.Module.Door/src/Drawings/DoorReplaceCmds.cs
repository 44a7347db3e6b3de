/*
 * Replaces selected door panels in the current space with copies of a template, each resized to
 * the outer frame of the panel it replaces. The command reads the template selection, turns every
 * Line on the stretch-line layer into a vertical or horizontal stretch position, and uses
 * GetOuterFrameIds to pick the outer frames among the selected polylines. Frames are grouped into
 * rows by centre Y and sorted by centre X. For each frame, every template entity is cloned,
 * stretched at the template centre (ApplyCenterStretch) or at the stretch positions
 * (ApplyArbitraryStretch, CalculateNewPoint, GetStretchOffset), moved onto the frame centre and,
 * in some columns, mirrored. Clones go on the panel or rail layer, qualifying closed polylines get
 * an LS_Door_Type tag, and all selected old entities are erased in the same transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using GARTATRO.Common;

namespace GARTATRO.Module.Door.Drawings;

/// <summary>
/// Has no fields; every method works only on the transaction, database or values passed to it.
/// </summary>
public class DoorReplaceCmds
{
    /// <summary>
    /// Returns without changing the drawing if there is no active document, either selection is
    /// cancelled, no template entity has readable extents, or no frame is found.
    /// </summary>
    public void ReplaceDoorCmd()
    {
        var doc = Application.DocumentManager.MdiActiveDocument;
        if (doc == null) return;

        var editor = doc.Editor;
        var db = doc.Database;

        // This runs in its own committed transaction, so the stretch layer exists even when the
        // user cancels a later prompt.
        EnsureStretchLayerExists(db);

        var templateSso = new PromptSelectionOptions { MessageForAdding = "\n[智能门板替换] 第一步：请框选【新门板模板】(自动嗅探是否包含拉伸线): " };
        var templateRes = editor.GetSelection(templateSso);
        if (templateRes.Status != PromptStatus.OK) return;

        var matchSso = new PromptSelectionOptions { MessageForAdding = "\n[智能门板替换] 第二步：请框选【需要被替换的所有旧门板】(支持框选多个单元): " };
        // The comma in the layer-name filter matches either layer, so the second selection picks
        // up only panel-layer and middle-rail-layer entities.
        var panelFilter = new SelectionFilter(new[] { new TypedValue((int)DxfCode.LayerName, LayerConstants.LayerPanels + "," + LayerConstants.LayerDoorMiddleRail) });
        var matchRes = editor.GetSelection(matchSso, panelFilter);
        if (matchRes.Status != PromptStatus.OK) return;

        // One lock and one transaction cover the reads, the new clones and the erasures. An early
        // return disposes the transaction without committing it, so nothing from this block is
        // written.
        using (doc.LockDocument())
        using (var tr = db.TransactionManager.StartTransaction())
        {
            // These hold the union of the template's extents, leaving out stretch lines. The flag
            // tells whether the first extents have been taken, so a default Extents3d is never
            // merged in.
            var tplBaseExtents = new Extents3d();
            bool tplFirstFlag = false;

            var tplEntities = new List<Entity>();
            var vLines = new List<double>();
            var hLines = new List<double>();

            foreach (SelectedObject selObj in templateRes.Value)
            {
                // Opened for read, so the template itself is not changed; hatch clones are made
                // non-associative where their loops are stretched.
                var ent = tr.GetObject(selObj.ObjectId, OpenMode.ForRead) as Entity;
                // Dimensions and multileaders are neither cloned nor counted in the extents.
                if (ent == null || ent is Dimension || ent is MLeader) continue;

                if (ent.Layer == LayerConstants.LayerDoorStretchLine)
                {
                    // Every Line on this layer is dropped from the template, including diagonal
                    // ones, which are recorded nowhere. Other entity types on this layer fall
                    // through and are cloned like any other entity.
                    if (ent is Line l)
                    {
                        // A line whose ends differ by less than 1 unit in X counts as vertical and
                        // records its mean X. For example, (500,0)-(500.4,800) records 500.2.
                        // Horizontal lines record their mean Y the same way.
                        if (Math.Abs(l.StartPoint.X - l.EndPoint.X) < 1.0) vLines.Add((l.StartPoint.X + l.EndPoint.X) / 2.0);
                        else if (Math.Abs(l.StartPoint.Y - l.EndPoint.Y) < 1.0) hLines.Add((l.StartPoint.Y + l.EndPoint.Y) / 2.0);
                        continue;
                    }
                }

                tplEntities.Add(ent);
                // An entity whose GeometricExtents throws is still cloned later, but it does not
                // widen the template extents.
                try
                {
                    if (!tplFirstFlag)
                    {
                        tplBaseExtents = ent.GeometricExtents;
                        tplFirstFlag = true;
                    }
                    else
                    {
                        tplBaseExtents.AddExtents(ent.GeometricExtents);
                    }
                }
                catch { }
            }

            if (!tplFirstFlag) return;

            vLines.Sort();
            hLines.Sort();

            // Finding any stretch line switches every clone to stretching at the lines. With none,
            // every clone is stretched about the template centre.
            bool isArbitraryStretch = vLines.Count > 0 || hLines.Count > 0;

            // These sizes and this centre come from the template's extents in its own position.
            // Each frame's size is compared with them.
            double tplWidth = tplBaseExtents.MaxPoint.X - tplBaseExtents.MinPoint.X;
            double tplHeight = tplBaseExtents.MaxPoint.Y - tplBaseExtents.MinPoint.Y;
            double tplBaseCenterX = (tplBaseExtents.MinPoint.X + tplBaseExtents.MaxPoint.X) / 2.0;
            double tplBaseCenterY = (tplBaseExtents.MinPoint.Y + tplBaseExtents.MaxPoint.Y) / 2.0;
            // An axis without stretch lines stretches at the template's centre line.
            if (isArbitraryStretch && vLines.Count == 0) vLines.Add(tplBaseCenterX);
            if (isArbitraryStretch && hLines.Count == 0) hLines.Add(tplBaseCenterY);

            var matchIds = matchRes.Value.GetObjectIds().ToList();
            var targetFrames = GetOuterFrameIds(tr, matchIds);
            if (targetFrames.Count == 0)
            {
                editor.WriteMessage("\n[错误] 未能在选中物体中识别出有效的门板外框(多段线)。");
                return;
            }

            // Color index 6 is used only when a layer has to be created. An existing layer is
            // returned unchanged.
            var varLayerId = GetOrCreateLayerId(db, tr, LayerConstants.LayerPanels, 6);
            var varRailLayerId = GetOrCreateLayerId(db, tr, LayerConstants.LayerDoorMiddleRail, 6);

            // CurrentSpaceId is whichever space is active, so the clones go to paper space when
            // that space is current.
            var modelSpace = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite);
            var regAppTable = (RegAppTable)tr.GetObject(db.RegAppTableId, OpenMode.ForWrite);
            // The LS_Door_Type application must be registered before xdata that names it can be
            // set on the clones.
            if (!regAppTable.Has("LS_Door_Type"))
            {
                var regApp = new RegAppTableRecord { Name = "LS_Door_Type" };
                regAppTable.Add(regApp);
                tr.AddNewlyCreatedDBObject(regApp, true);
            }

            // The template counts as closed only when it is exactly one closed polyline. That
            // choice picks the NORMAL_ or FRAME_ tag for every clone.
            bool tplIsClosed = tplEntities.Count == 1 && tplEntities[0] is Autodesk.AutoCAD.DatabaseServices.Polyline tPLin && tPLin.Closed;

            // Each tuple holds the frame id, the polyline, and the X and Y centres of its extents.
            var frameInfos = new List<Tuple<ObjectId, Autodesk.AutoCAD.DatabaseServices.Polyline, double, double>>();
            foreach (var id in targetFrames)
            {
                var poly = tr.GetObject(id, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Polyline;
                if (poly != null)
                {
                    var cx = (poly.GeometricExtents.MinPoint.X + poly.GeometricExtents.MaxPoint.X) / 2.0;
                    var cy = (poly.GeometricExtents.MinPoint.Y + poly.GeometricExtents.MaxPoint.Y) / 2.0;
                    frameInfos.Add(new Tuple<ObjectId, Autodesk.AutoCAD.DatabaseServices.Polyline, double, double>(id, poly, cx, cy));
                }
            }

            var rows = new List<List<Tuple<ObjectId, Autodesk.AutoCAD.DatabaseServices.Polyline, double, double>>>();
            // Frames are taken from the highest centre Y down. Each joins the first row whose
            // first member's Y is within 150. For example, centres 1000, 950 and 700 give rows
            // {1000, 950} and {700}.
            foreach (var info in frameInfos.OrderByDescending(f => f.Item4))
            {
                bool added = false;
                foreach (var row in rows)
                {
                    if (Math.Abs(row.First().Item4 - info.Item4) < 150)
                    {
                        row.Add(info);
                        added = true;
                        break;
                    }
                }
                if (!added) rows.Add(new List<Tuple<ObjectId, Autodesk.AutoCAD.DatabaseServices.Polyline, double, double>> { info });
            }

            foreach (var row in rows)
            {
                // Within a row, frames are ordered left to right by centre X, and the index i
                // below follows that order.
                row.Sort((a, b) => a.Item3.CompareTo(b.Item3));
                int rowCount = row.Count;

                for (int i = 0; i < rowCount; i++)
                {
                    var targetPoly = row[i].Item2;
                    var eExt = targetPoly.GeometricExtents;

                    var eW = eExt.MaxPoint.X - eExt.MinPoint.X;
                    var eH = eExt.MaxPoint.Y - eExt.MinPoint.Y;
                    var cx = row[i].Item3;
                    var cy = row[i].Item4;

                    // A frame is in drawer mode when any ASCII string in its LS_Door_Type xdata is
                    // one of the two drawer tags. Frames without that xdata are treated as doors.
                    var isDrawerMode = false;
                    ResultBuffer xdata = targetPoly.GetXDataForApplication("LS_Door_Type");
                    if (xdata != null)
                    {
                        foreach (var tv in xdata.AsArray())
                        {
                            if (tv.TypeCode == (int)DxfCode.ExtendedDataAsciiString && tv.Value != null)
                            {
                                var val = tv.Value.ToString();
                                if (val == "NORMAL_DRAWER" || val == "FRAME_DRAWER")
                                {
                                    isDrawerMode = true;
                                    break;
                                }
                            }
                        }
                    }

                    var act = isDrawerMode
                        ? (tplIsClosed ? "NORMAL_DRAWER" : "FRAME_DRAWER")
                        : (tplIsClosed ? "NORMAL_DOOR" : "FRAME_DOOR");

                    // These are the growth needed on each axis. A negative value shrinks the
                    // clone. For example, a 400-wide template and a 450-wide frame give dw = 50.
                    var dw = eW - tplWidth;
                    var dh = eH - tplHeight;

                    // When isRightCol is false the clone is mirrored. A single frame is never
                    // mirrored. With an even count, odd indexes are mirrored. With an odd count,
                    // the last frame copies its left neighbour's parity, so three frames give
                    // unmirrored, mirrored, mirrored.
                    bool isRightCol;
                    if (rowCount == 1) isRightCol = true;
                    else if (rowCount % 2 == 0) isRightCol = (i % 2 == 0);
                    else isRightCol = (i == rowCount - 1 && i > 0) ? (i - 1) % 2 == 0 : i % 2 == 0;

                    var newCenterX = 0.0;
                    var newCenterY = 0.0;
                    // The template's extent corners are stretched the same way as the entities,
                    // and their midpoint becomes the stretched centre. For example, extents X
                    // 0..400 with a line at 200 and dw 50 give corners 0 and 450, so the centre is
                    // 225, and a frame at cx 1000 needs a move of 775.
                    if (isArbitraryStretch)
                    {
                        var pMin = CalculateNewPoint(tplBaseExtents.MinPoint, vLines, hLines, dw, dh);
                        var pMax = CalculateNewPoint(tplBaseExtents.MaxPoint, vLines, hLines, dw, dh);
                        newCenterX = (pMin.X + pMax.X) / 2.0;
                        newCenterY = (pMin.Y + pMax.Y) / 2.0;
                    }

                    foreach (var tEnt in tplEntities)
                    {
                        // The clone is stretched, while the read-opened template entity stays as
                        // it is and supplies the original hatch loops.
                        var newEnt = tEnt.Clone() as Entity;
                        if (newEnt == null) continue;

                        if (isArbitraryStretch)
                        {
                            // Stretching happens in template coordinates, because the line
                            // positions were measured there, and only then is the clone moved onto
                            // the frame centre.
                            ApplyArbitraryStretch(tEnt, newEnt, vLines, hLines, dw, dh);
                            var overallMove = new Vector3d(cx - newCenterX, cy - newCenterY, 0.0);
                            newEnt.TransformBy(Matrix3d.Displacement(overallMove));
                        }
                        else
                        {
                            // Centre stretching moves each side by half the delta, so the result
                            // stays centred on the template centre, and a plain translation then
                            // puts it on the frame centre.
                            ApplyCenterStretch(tEnt, newEnt, tplBaseCenterX, tplBaseCenterY, dw, dh);
                            var centerDelta = new Vector3d(cx - tplBaseCenterX, cy - tplBaseCenterY, 0.0);
                            newEnt.TransformBy(Matrix3d.Displacement(centerDelta));
                        }

                        if (!isRightCol)
                        {
                            // The mirror axis is the vertical line through the frame centre, so
                            // the mirrored clone stays on the frame.
                            var mirLine = new Line3d(new Point3d(cx, cy, 0.0), new Point3d(cx, cy + 100.0, 0.0));
                            newEnt.TransformBy(Matrix3d.Mirroring(mirLine));
                        }

                        // Defaults are applied first, so the layer, color and linetype set next
                        // are not overwritten.
                        newEnt.SetDatabaseDefaults();
                        // Only template entities on the rail layer go to the rail layer.
                        // Everything else, including non-line entities from the stretch layer,
                        // goes to the panel layer.
                        if (tEnt.Layer.Equals(LayerConstants.LayerDoorMiddleRail, StringComparison.OrdinalIgnoreCase)) newEnt.LayerId = varRailLayerId;
                        else newEnt.LayerId = varLayerId;

                        newEnt.ColorIndex = 256;
                        newEnt.Linetype = "ByLayer";

                        // A closed panel-layer polyline is tagged when the template is a single
                        // closed polyline, or when its area is within 5 of the frame's
                        // bounding-box area. For example, a 450 x 700 frame gives 315000, so an
                        // outer rectangle of area 314998 is tagged.
                        if (newEnt is Autodesk.AutoCAD.DatabaseServices.Polyline pOut && newEnt.LayerId == varLayerId && pOut.Closed)
                        {
                            if (tplIsClosed || Math.Abs(pOut.Area - (eW * eH)) < 5.0)
                            {
                                using (var rb = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "LS_Door_Type"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, act)))
                                {
                                    newEnt.XData = rb;
                                }
                            }
                        }

                        modelSpace.AppendEntity(newEnt);
                        tr.AddNewlyCreatedDBObject(newEnt, true);
                    }
                }
            }

            // Every selected old entity is erased: frames, inner polylines, rails and anything
            // else on those two layers. Entities that are already erased are skipped.
            foreach (var _targetId in matchIds)
            {
                var oldEnt = tr.GetObject(_targetId, OpenMode.ForWrite) as Entity;
                if (oldEnt != null && !oldEnt.IsErased) oldEnt.Erase();
            }

            tr.Commit();

            var modeStr = isArbitraryStretch ? "任意拉伸" : "十字拉伸";
            editor.WriteMessage($"\n[成功] 使用【{modeStr}】替换完毕。识别单元: {targetFrames.Count}。已自动纠正镜像对开门。");
        }

        // The regen runs after the transaction is disposed, so the display shows the committed
        // result.
        editor.Regen();
    }

    /// <summary>
    /// Collects the lightweight polylines among the ids, leaving out the rail layer. A polyline is
    /// an outer frame unless its extents fit inside another's, within a tolerance of 1, and its box
    /// area is below 0.999 of that one. For example, a 400 x 650 inner panel inside a 450 x 700
    /// frame is excluded. Two polylines with matching boxes both stay frames. Every pair is
    /// compared.
    /// </summary>
    private List<ObjectId> GetOuterFrameIds(Transaction tr, List<ObjectId> allIds)
    {
        var polyList = new List<PolyBoundaryInfo>();
        foreach (var id in allIds)
        {
            var p = tr.GetObject(id, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Polyline;
            // Rails are selected only to be erased with their panel; they are never frames.
            if (p != null && !p.Layer.Equals(LayerConstants.LayerDoorMiddleRail, StringComparison.OrdinalIgnoreCase))
            {
                polyList.Add(new PolyBoundaryInfo { Id = id, Extents = p.GeometricExtents });
            }
        }

        var frames = new List<ObjectId>();
        double tol = 1.0;
        foreach (var pInfo in polyList)
        {
            bool isContained = false;
            foreach (var other in polyList)
            {
                if (pInfo.Id == other.Id) continue;
                if (pInfo.Extents.MinPoint.X >= other.Extents.MinPoint.X - tol &&
                    pInfo.Extents.MinPoint.Y >= other.Extents.MinPoint.Y - tol &&
                    pInfo.Extents.MaxPoint.X <= other.Extents.MaxPoint.X + tol &&
                    pInfo.Extents.MaxPoint.Y <= other.Extents.MaxPoint.Y + tol)
                {
                    var pArea = (pInfo.Extents.MaxPoint.X - pInfo.Extents.MinPoint.X) * (pInfo.Extents.MaxPoint.Y - pInfo.Extents.MinPoint.Y);
                    var oArea = (other.Extents.MaxPoint.X - other.Extents.MinPoint.X) * (other.Extents.MaxPoint.Y - other.Extents.MinPoint.Y);
                    // The 0.999 factor keeps boxes of equal size from excluding each other, even
                    // when tolerance lets each fit inside the other.
                    if (pArea < oArea * 0.999)
                    {
                        isContained = true;
                        break;
                    }
                }
            }
            if (!isContained) frames.Add(pInfo.Id);
        }
        return frames;
    }

    /// <summary>
    /// Moves each point left of cx - 0.1 by -dw/2 and each point right of cx + 0.1 by +dw/2, and
    /// does the same for Y with dh. Points within 0.1 of a centre line stay where they are. For
    /// example, with cx 200 and dw 50, x 0 becomes -25, x 400 becomes 425 and x 200 stays. Entity
    /// types not handled below are left unstretched.
    /// </summary>
    private void ApplyCenterStretch(Entity origEnt, Entity ent, double cx, double cy, double dw, double dh)
    {
        // Only vertices move. Each bulge stays as it was, so an arc segment keeps its bulge over
        // its new chord.
        if (ent is Autodesk.AutoCAD.DatabaseServices.Polyline pl)
        {
            for (var i = 0; i < pl.NumberOfVertices; i++)
            {
                var pt = pl.GetPoint2dAt(i);
                var newX = pt.X;
                var newY = pt.Y;
                if (pt.X < cx - 0.1) newX -= dw / 2.0;
                else if (pt.X > cx + 0.1) newX += dw / 2.0;
                if (pt.Y < cy - 0.1) newY -= dh / 2.0;
                else if (pt.Y > cy + 0.1) newY += dh / 2.0;
                pl.SetPointAt(i, new Point2d(newX, newY));
            }
            return;
        }

        if (ent is Line l)
        {
            l.StartPoint = StretchPoint(l.StartPoint, cx, cy, dw, dh);
            l.EndPoint = StretchPoint(l.EndPoint, cx, cy, dw, dh);
            return;
        }

        if (ent is Circle c)
        {
            // Only the centre moves, so a circle keeps its radius.
            c.Center = StretchPoint(c.Center, cx, cy, dw, dh);
            return;
        }

        if (ent is Arc a)
        {
            // A new arc is fitted through the stretched start, mid-parameter and end points. Any
            // exception is swallowed, and the arc keeps whatever values were set before it.
            try
            {
                var sp = StretchPoint(a.StartPoint, cx, cy, dw, dh);
                var md = StretchPoint(a.GetPointAtParameter((a.StartParam + a.EndParam) / 2.0), cx, cy, dw, dh);
                var ep = StretchPoint(a.EndPoint, cx, cy, dw, dh);
                var circ = new CircularArc3d(sp, md, ep);
                a.Center = circ.Center;
                a.Radius = circ.Radius;
                var vStart = sp - circ.Center;
                var vEnd = ep - circ.Center;
                a.StartAngle = Math.Atan2(vStart.Y, vStart.X);
                a.EndAngle = Math.Atan2(vEnd.Y, vEnd.X);
            }
            catch { }
            return;
        }

        if (ent is Hatch h)
        {
            // Loops are read from the template's hatch rather than the clone, rebuilt with
            // stretched points, and then replace every loop on the clone.
            if (origEnt is Hatch origH)
            {
                try
                {
                    h.Associative = false;
                    var loopCount = origH.NumberOfLoops;
                    var newLoopsPoly = new List<Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>>();
                    var newLoopsCurve = new List<Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>>();

                    for (var i = 0; i < loopCount; i++)
                    {
                        var oldLoop = origH.GetLoopAt(i);
                        var ltType = oldLoop.LoopType;
                        // The Derived flag is cleared, and the Polyline flag is set or cleared to
                        // match the kind of loop data appended.
                        ltType &= ~HatchLoopTypes.Derived;

                        if (oldLoop.IsPolyline)
                        {
                            ltType |= HatchLoopTypes.Polyline;
                            var pts = new Point2dCollection();
                            var buls = new DoubleCollection();
                            foreach (BulgeVertex vtx in oldLoop.Polyline)
                            {
                                pts.Add(StretchPoint2d(vtx.Vertex, cx, cy, dw, dh));
                                buls.Add(vtx.Bulge);
                            }
                            newLoopsPoly.Add(new Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>(ltType, pts, buls));
                        }
                        else
                        {
                            ltType &= ~HatchLoopTypes.Polyline;
                            var curves = oldLoop.Curves;
                            // Curve loops with no curves are dropped.
                            if (curves == null || curves.Count == 0) continue;
                            var newCurves = new Curve2dCollection();
                            var newTypes = new IntegerCollection();

                            foreach (Curve2d crv in curves)
                            {
                                if (crv is LineSegment2d lineSeg)
                                {
                                    newCurves.Add(new LineSegment2d(StretchPoint2d(lineSeg.StartPoint, cx, cy, dw, dh), StretchPoint2d(lineSeg.EndPoint, cx, cy, dw, dh)));
                                    newTypes.Add(1);
                                }
                                else if (crv is CircularArc2d arc)
                                {
                                    // Circular and elliptical edges move only by their centre and
                                    // keep their radii and angles. Edge types not listed are
                                    // copied unchanged.
                                    var cxx = StretchPoint2d(arc.Center, cx, cy, dw, dh);
                                    newCurves.Add(new CircularArc2d(cxx, arc.Radius, arc.StartAngle, arc.EndAngle, arc.ReferenceVector, arc.IsClockWise));
                                    newTypes.Add(2);
                                }
                                else if (crv is EllipticalArc2d ell)
                                {
                                    var cxx = StretchPoint2d(ell.Center, cx, cy, dw, dh);
                                    newCurves.Add(new EllipticalArc2d(cxx, ell.MajorAxis, ell.MinorAxis, ell.MajorRadius, ell.MinorRadius, ell.StartAngle, ell.EndAngle));
                                    newTypes.Add(3);
                                }
                                else
                                {
                                    newCurves.Add((Curve2d)crv.Clone());
                                    newTypes.Add(4);
                                }
                            }
                            newLoopsCurve.Add(new Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>(ltType, newCurves, newTypes));
                        }
                    }

                    for (var i = h.NumberOfLoops - 1; i >= 0; i--) h.RemoveLoopAt(i);
                    // Polyline loops are appended before curve loops, so loop order can change
                    // when the two kinds are mixed.
                    foreach (var nlp in newLoopsPoly) h.AppendLoop(nlp.Item1, nlp.Item2, nlp.Item3);
                    foreach (var nlc in newLoopsCurve) h.AppendLoop(nlc.Item1, nlc.Item2, nlc.Item3);
                    // The hatch is evaluated only if at least one loop remains. An exception
                    // anywhere in this block is swallowed.
                    if (h.NumberOfLoops > 0) h.EvaluateHatch(true);
                }
                catch { }
            }
        }
    }

    /// <summary>
    /// Applies the same half-delta rule as the polyline branch of ApplyCenterStretch to one point
    /// and keeps Z.
    /// </summary>
    private Point3d StretchPoint(Point3d pt, double cx, double cy, double dw, double dh)
    {
        double nx = pt.X, ny = pt.Y;
        if (pt.X < cx - 0.1) nx -= dw / 2.0;
        else if (pt.X > cx + 0.1) nx += dw / 2.0;
        if (pt.Y < cy - 0.1) ny -= dh / 2.0;
        else if (pt.Y > cy + 0.1) ny += dh / 2.0;
        return new Point3d(nx, ny, pt.Z);
    }

    /// <summary>
    /// This is the 2D form of StretchPoint, used for hatch loop vertices and edges.
    /// </summary>
    private Point2d StretchPoint2d(Point2d pt, double cx, double cy, double dw, double dh)
    {
        double nx = pt.X, ny = pt.Y;
        if (pt.X < cx - 0.1) nx -= dw / 2.0;
        else if (pt.X > cx + 0.1) nx += dw / 2.0;
        if (pt.Y < cy - 0.1) ny -= dh / 2.0;
        else if (pt.Y > cy + 0.1) ny += dh / 2.0;
        return new Point2d(nx, ny);
    }

    /// <summary>
    /// Uses the same dispatch by entity type as ApplyCenterStretch, but each coordinate is shifted
    /// by GetStretchOffset against the stretch positions. Entity types not handled here are left
    /// unstretched.
    /// </summary>
    private void ApplyArbitraryStretch(Entity origEnt, Entity ent, List<double> vLines, List<double> hLines, double dw, double dh)
    {
        if (ent is Autodesk.AutoCAD.DatabaseServices.Polyline pl)
        {
            for (var i = 0; i < pl.NumberOfVertices; i++) pl.SetPointAt(i, CalculateNewPoint(pl.GetPoint2dAt(i), vLines, hLines, dw, dh));
            return;
        }
        if (ent is Line l)
        {
            l.StartPoint = CalculateNewPoint(l.StartPoint, vLines, hLines, dw, dh);
            l.EndPoint = CalculateNewPoint(l.EndPoint, vLines, hLines, dw, dh);
            return;
        }
        if (ent is Circle c)
        {
            c.Center = CalculateNewPoint(c.Center, vLines, hLines, dw, dh);
            return;
        }
        // The arc is refitted through three stretched points as in the centre-stretch branch, and
        // exceptions are swallowed the same way.
        if (ent is Arc a)
        {
            try
            {
                var sp = CalculateNewPoint(a.StartPoint, vLines, hLines, dw, dh);
                var md = CalculateNewPoint(a.GetPointAtParameter((a.StartParam + a.EndParam) / 2.0), vLines, hLines, dw, dh);
                var ep = CalculateNewPoint(a.EndPoint, vLines, hLines, dw, dh);
                var circ = new CircularArc3d(sp, md, ep);
                a.Center = circ.Center;
                a.Radius = circ.Radius;
                var vStart = sp - circ.Center;
                var vEnd = ep - circ.Center;
                a.StartAngle = Math.Atan2(vStart.Y, vStart.X);
                a.EndAngle = Math.Atan2(vEnd.Y, vEnd.X);
            }
            catch { }
            return;
        }
        if (ent is Hatch h)
        {
            if (origEnt is Hatch origH) ProcessHatchArbitraryStretch(h, origH, vLines, hLines, dw, dh);
        }
    }

    /// <summary>
    /// X is shifted against the vertical positions with dw, and Y against the horizontal positions
    /// with dh. Z is kept.
    /// </summary>
    private Point3d CalculateNewPoint(Point3d pt, List<double> vLines, List<double> hLines, double dw, double dh)
    {
        return new Point3d(pt.X + GetStretchOffset(pt.X, vLines, dw), pt.Y + GetStretchOffset(pt.Y, hLines, dh), pt.Z);
    }

    private Point2d CalculateNewPoint(Point2d pt, List<double> vLines, List<double> hLines, double dw, double dh)
    {
        return new Point2d(pt.X + GetStretchOffset(pt.X, vLines, dw), pt.Y + GetStretchOffset(pt.Y, hLines, dh));
    }

    /// <summary>
    /// Counts the positions lying more than 0.1 below val, and each one adds totalDelta / count.
    /// For example, lines {100, 300} with dw 60 give a unit of 30, so x 50 moves 0, x 200 moves 30
    /// and x 400 moves 60. The whole delta is shared equally across the lines. An empty list gives
    /// 0.
    /// </summary>
    private double GetStretchOffset(double val, List<double> lines, double totalDelta)
    {
        if (lines.Count == 0) return 0.0;
        var count = 0;
        var unit = totalDelta / lines.Count;
        foreach (var line in lines)
        {
            if (val > line + 0.1) count++;
        }
        return count * unit;
    }

    /// <summary>
    /// Rebuilds the hatch loops from the original the same way as the centre-stretch hatch branch,
    /// but through CalculateNewPoint. Each loop type keeps its original flags apart from Derived.
    /// Exceptions are swallowed.
    /// </summary>
    private void ProcessHatchArbitraryStretch(Hatch hatch, Hatch origHatch, List<double> vLines, List<double> hLines, double dw, double dh)
    {
        try
        {
            hatch.Associative = false;
            var loopCount = origHatch.NumberOfLoops;
            var newLoops = new List<Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>>();
            var newLoopsCurve = new List<Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>>();
            for (var i = 0; i < loopCount; i++)
            {
                var oldLoop = origHatch.GetLoopAt(i);
                // Polyline loops are stretched vertex by vertex, curve-edge loops edge by edge.
                if (oldLoop.IsPolyline)
                {
                    var pts = new Point2dCollection();
                    var buls = new DoubleCollection();
                    foreach (BulgeVertex vtx in oldLoop.Polyline)
                    {
                        pts.Add(CalculateNewPoint(vtx.Vertex, vLines, hLines, dw, dh));
                        buls.Add(vtx.Bulge);
                    }
                    newLoops.Add(new Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>(oldLoop.LoopType & ~HatchLoopTypes.Derived, pts, buls));
                }
                else if (oldLoop.Curves != null && oldLoop.Curves.Count > 0)
                {
                    var newCurves = new Curve2dCollection();
                    var newTypes = new IntegerCollection();
                    foreach (Curve2d crv in oldLoop.Curves)
                    {
                        if (crv is LineSegment2d lineSeg)
                        {
                            newCurves.Add(new LineSegment2d(CalculateNewPoint(lineSeg.StartPoint, vLines, hLines, dw, dh), CalculateNewPoint(lineSeg.EndPoint, vLines, hLines, dw, dh)));
                            newTypes.Add(1);
                        }
                        else if (crv is CircularArc2d arc)
                        {
                            newCurves.Add(new CircularArc2d(CalculateNewPoint(arc.Center, vLines, hLines, dw, dh), arc.Radius, arc.StartAngle, arc.EndAngle, arc.ReferenceVector, arc.IsClockWise));
                            newTypes.Add(2);
                        }
                        else if (crv is EllipticalArc2d ell)
                        {
                            newCurves.Add(new EllipticalArc2d(CalculateNewPoint(ell.Center, vLines, hLines, dw, dh), ell.MajorAxis, ell.MinorAxis, ell.MajorRadius, ell.MinorRadius, ell.StartAngle, ell.EndAngle));
                            newTypes.Add(3);
                        }
                        else
                        {
                            newCurves.Add((Curve2d)crv.Clone());
                            newTypes.Add(4);
                        }
                    }
                    newLoopsCurve.Add(new Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>(oldLoop.LoopType & ~HatchLoopTypes.Derived, newCurves, newTypes));
                }
            }
            for (var i = hatch.NumberOfLoops - 1; i >= 0; i--) hatch.RemoveLoopAt(i);
            foreach (var nl in newLoops) hatch.AppendLoop(nl.Item1, nl.Item2, nl.Item3);
            foreach (var nlc in newLoopsCurve) hatch.AppendLoop(nlc.Item1, nlc.Item2, nlc.Item3);
            if (hatch.NumberOfLoops > 0) hatch.EvaluateHatch(true);
        }
        catch { }
    }

    /// <summary>
    /// Adds the stretch-line layer with color index 3 if it is missing, and commits whether or not
    /// anything was added.
    /// </summary>
    private void EnsureStretchLayerExists(Database db)
    {
        using (var tr = db.TransactionManager.StartTransaction())
        {
            var lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
            if (!lt.Has(LayerConstants.LayerDoorStretchLine))
            {
                lt.UpgradeOpen();
                var ltr = new LayerTableRecord
                {
                    Name = LayerConstants.LayerDoorStretchLine,
                    Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 3)
                };
                try
                {
                    // HIDDEN is assigned only when loading from acad.lin succeeds and the table
                    // then has it. If that load throws, acdb.lin is tried, and the layer keeps its
                    // default linetype.
                    db.LoadLineTypeFile("HIDDEN", "acad.lin");
                    var linetypeTable = (LinetypeTable)tr.GetObject(db.LinetypeTableId, OpenMode.ForRead);
                    if (linetypeTable.Has("HIDDEN")) ltr.LinetypeObjectId = linetypeTable["HIDDEN"];
                }
                catch
                {
                    try { db.LoadLineTypeFile("HIDDEN", "acdb.lin"); } catch { }
                }
                lt.Add(ltr);
                tr.AddNewlyCreatedDBObject(ltr, true);
            }
            tr.Commit();
        }
    }

    /// <summary>
    /// Returns an existing layer as it is. Otherwise it creates the layer in the caller's
    /// transaction, so the layer disappears if that transaction is not committed.
    /// </summary>
    private ObjectId GetOrCreateLayerId(Database db, Transaction tr, string layerName, short defaultColorIndex)
    {
        var lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
        if (lt.Has(layerName)) return lt[layerName];

        lt.UpgradeOpen();
        var ltr = new LayerTableRecord
        {
            Name = layerName,
            Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, defaultColorIndex)
        };
        var id = lt.Add(ltr);
        tr.AddNewlyCreatedDBObject(ltr, true);
        return id;
    }

    /// <summary>
    /// Pairs a polyline id with its extents, so GetOuterFrameIds reads each polyline's extents only
    /// once.
    /// </summary>
    private struct PolyBoundaryInfo
    {
        public ObjectId Id;
        public Extents3d Extents;
    }
}

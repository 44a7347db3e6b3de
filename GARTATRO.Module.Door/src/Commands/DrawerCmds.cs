/*
 * Registers two AutoCAD commands. One stores the block name of a picked handle block in
 * DrawerParams. The other fills a rectangular region with a grid of drawer fronts. The drawer
 * command runs in stages that share instance fields: an optional template selection fills
 * _templateEntities, _templateExtents and the stretch-line lists. The region then comes from two
 * corners or from walls found around a picked point, and a drag preview sets the row count. A
 * final transaction creates layers, avoidance strips, fronts, opening lines and handles.
 * DrawIntegratedDrawer clones and deforms the template for each front, by a centre split or by the
 * reference lines.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using GARTATRO.Module.Door.Models;
using GARTATRO.Common;

namespace GARTATRO.Module.Door.Commands
{
    public class DrawerCmds
    {
        /// <summary>
        /// In-memory clones of the selected template entities, never added to the database;
        /// DrawIntegratedDrawer clones each one again per front, and DrawDrawers disposes them once
        /// the final transaction has committed.
        /// </summary>
        private List<Entity> _templateEntities = new List<Entity>();
        /// <summary>
        /// Union of the extents of the entities kept in _templateEntities; stretch reference lines
        /// leave the loop before their extents are added, so they never widen it. Meaningful only
        /// while _hasTemplate is true.
        /// </summary>
        private Extents3d _templateExtents;
        /// <summary>
        /// Set once at least one template entity contributed extents; it chooses between a deformed
        /// template and a plain rectangle for each front.
        /// </summary>
        private bool _hasTemplate = false;
        
        /// <summary>
        /// True when any stretch reference line was found; it switches DrawIntegratedDrawer from
        /// the centre-split stretch to the reference-line stretch.
        /// </summary>
        private bool _useArbitraryStretch = false;
        /// <summary>
        /// X positions of near-vertical reference lines (and, in _hLines, Y positions of
        /// near-horizontal ones); each entry marks a cut across which geometry is pushed by an
        /// equal share of the size change.
        /// </summary>
        private List<double> _vLines = new List<double>();
        private List<double> _hLines = new List<double>();

        /// <summary>
        /// Lets the user pick one block reference and records the name of its definition, which
        /// InsertHandle later looks up in the block table.
        /// </summary>
        [CommandMethod("GARTATRO-CTRL-SELECTDRAWERHANDLE")]
        public void SelectDrawerHandle()
        {
            Document doc = AcadApp.DocumentManager.MdiActiveDocument;
            if (doc == null) return;
            AcadApp.MainWindow.Focus(); 

            Editor ed = doc.Editor;
            PromptEntityOptions peo = new PromptEntityOptions("\n选择拉手块: ");
            peo.SetRejectMessage("\n错误：所选对象不是块参照。");
            // The true argument asks for an exact class match, so only plain BlockReference
            // objects are accepted, not derived types.
            peo.AddAllowedClass(typeof(BlockReference), true);

            PromptEntityResult per = ed.GetEntity(peo);
            if (per.Status == PromptStatus.OK)
            {
                using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
                {
                    BlockReference br = (BlockReference)tr.GetObject(per.ObjectId, OpenMode.ForRead);
                    // The name is read from the definition record rather than the reference
                    // because InsertHandle looks definitions up by this name.
                    BlockTableRecord btr = (BlockTableRecord)tr.GetObject(br.BlockTableRecord, OpenMode.ForRead);
                    // Stored on DrawerParams.Instance, which is where InsertHandle reads the
                    // handle name from.
                    DrawerParams.Instance.SelectedDrawerHandleName = btr.Name;
                    tr.Commit();
                }
            }
        }

        /// <summary>
        /// Any cancelled prompt returns before anything is written, because, apart from the stretch
        /// layer, every database change happens in the final transaction.
        /// </summary>
        [CommandMethod("GARTATRO-CTRL-DRAWER")]
        public void DrawDrawers()
        {
            Document doc = AcadApp.DocumentManager.MdiActiveDocument;
            if (doc == null) return;
            AcadApp.MainWindow.Focus(); 
            
            Editor ed = doc.Editor;
            Database db = doc.Database;
            // Runs before the template prompt in its own committed transaction, so the stretch
            // layer exists even if the command is cancelled later.
            EnsureStretchLayerExists(db);
            // The lock covers the template, boundary and generation transactions below.
            using (doc.LockDocument())
            {
                // === 第 1 步：框选模板 ===
                PromptSelectionOptions pso = new PromptSelectionOptions();
                pso.MessageForAdding = "\n[智能抽面生成] 请框选【抽面造型模板】(自动嗅探拉伸线，按空格跳过生成纯矩形): ";
                // Pressing Enter or space gives a non-OK status; the template state then stays
                // empty and plain rectangular fronts are produced.
                PromptSelectionResult psr = ed.GetSelection(pso);
                
                // Clears template state left by an earlier run on this instance before the new
                // selection is read.
                _hasTemplate = false;
                _templateEntities.Clear();
                _vLines.Clear();
                _hLines.Clear();
                _useArbitraryStretch = false;
                
                using (Transaction trTemp = db.TransactionManager.StartTransaction())
                {
                    if (psr.Status == PromptStatus.OK)
                    {
                        bool firstT = false;
                        foreach (SelectedObject so in psr.Value) {
                            // Opened for read; a selected associative hatch is switched to
                            // non-associative on its clone.
                            Entity ent = trTemp.GetObject(so.ObjectId, OpenMode.ForRead) as Entity;
                            // Dimensions and multileaders are excluded from both the template and
                            // its extents.
                            if (ent != null && !(ent is Dimension) && !(ent is MLeader)) {

                                // 静默嗅探拉伸参考线图层上的参考线
                                if (ent.Layer == LayerConstants.LayerDoorStretchLine)
                                {
                                    if (ent is Line ln)
                                    {
                                        // A line whose end X values differ by less than 1 unit
                                        // counts as vertical and its mean X is stored; e.g.
                                        // (100,0)-(100.4,500) stores 100.2.
                                        if (Math.Abs(ln.StartPoint.X - ln.EndPoint.X) < 1.0)
                                        {
                                            _vLines.Add((ln.StartPoint.X + ln.EndPoint.X) / 2.0);
                                            continue; // 使用continue跳过，绝不Dispose！
                                        }
                                        else if (Math.Abs(ln.StartPoint.Y - ln.EndPoint.Y) < 1.0)
                                        {
                                            // Likewise a line whose end Y values differ by less
                                            // than 1 unit stores its mean Y as a horizontal cut.
                                            _hLines.Add((ln.StartPoint.Y + ln.EndPoint.Y) / 2.0);
                                            continue; // 使用continue跳过，绝不Dispose！
                                        }
                                        // Slanted lines on the stretch layer are dropped; non-Line
                                        // entities on that layer fall through and join the
                                        // template.
                                        continue;
                                    }
                                }

                                // The clone is an in-memory master copy; it is never added to the
                                // database.
                                Entity tplClone = ent.Clone() as Entity;
                                if (tplClone is Hatch h && h.Associative) { h.Associative = false; } // 解除关联，防止关联性影响克隆物
                                _templateEntities.Add(tplClone);
                                // An entity whose extents cannot be computed still stays in the
                                // template but leaves _templateExtents unchanged.
                                try {
                                    // The first entity with extents seeds _templateExtents; each
                                    // later one is merged with AddExtents.
                                    if (!firstT) { _templateExtents = ent.GeometricExtents; firstT = true; }
                                    else { _templateExtents.AddExtents(ent.GeometricExtents); }
                                } catch {}
                            }
                        }
                        // If no entity yielded extents, the selection acts as no template even
                        // though clones may have been stored.
                        if (firstT) _hasTemplate = true;

                        // 检查是否有任意比例拉伸线，并排序
                        _vLines.Sort();
                        // GetStretchOffset only counts the lines below a value, so its result does
                        // not depend on this order.
                        _hLines.Sort();
                        // Reference lines switch the mode even without template geometry;
                        // DrawIntegratedDrawer checks _hasTemplate first and ignores them then.
                        _useArbitraryStretch = (_vLines.Count > 0 || _hLines.Count > 0);
                        // An axis without stretch lines stretches at the template's centre line.
                        if (_useArbitraryStretch && _hasTemplate && _vLines.Count == 0) _vLines.Add((_templateExtents.MinPoint.X + _templateExtents.MaxPoint.X) / 2.0);
                        if (_useArbitraryStretch && _hasTemplate && _hLines.Count == 0) _hLines.Add((_templateExtents.MinPoint.Y + _templateExtents.MaxPoint.Y) / 2.0);
                    }
                    // Reached whether or not the selection succeeded; nothing was written through
                    // this transaction.
                    trTemp.Commit();
                }

            // === 第 2 步：选择生成方式 (内空 N 或 两点 P) ===
            PromptKeywordOptions pkoCat = new PromptKeywordOptions("\n请选择生成方式: ");
            // N finds the enclosed space around one picked point, P takes the region from two
            // corners; Enter accepts the default N.
            pkoCat.Keywords.Add("N", "N", "内空生成(N)");
            pkoCat.Keywords.Add("P", "P", "两点生成(P)");
            pkoCat.Keywords.Default = "N";
            pkoCat.AppendKeywordsToMessage = true;
            
            PromptResult prCat = ed.GetKeywords(pkoCat);
            // Escape or any non-keyword answer ends the command before any geometry is created.
            if (prCat.Status != PromptStatus.OK) return;

            // The extreme values act as "not found yet" markers for the N branch; the P branch
            // overwrites all four.
            double minX = double.MinValue;
            double maxX = double.MaxValue;
            double minY = double.MinValue;
            double maxY = double.MaxValue;
            double baseZ = 0.0;
            // True means left-to-right; it decides which side gets a single avoidance strip, the
            // hinge pattern of the columns, and is passed to the preview.
            bool isVertical = true;
            // === 核心：根据 P/N 选择流向两个不同的分支 ===
            if (prCat.StringResult == "P")
            {
                PromptPointOptions ppo1 = new PromptPointOptions("\n[两点生成] 请指定抽面区域起始点: ");
                PromptPointResult ppr1 = ed.GetPoint(ppo1);
                if (ppr1.Status != PromptStatus.OK) return;

                PromptPointOptions ppo2 = new PromptPointOptions("\n[两点生成] 请指定对角点: ") { BasePoint = ppr1.Value, UseBasePoint = true };
                PromptPointResult ppr2 = ed.GetPoint(ppo2);
                if (ppr2.Status != PromptStatus.OK) return;
                
                // The corners are normalised, so pick order does not matter; e.g. (800,0) then
                // (200,600) gives X 200..800, Y 0..600 and isVertical false.
                minX = Math.Min(ppr1.Value.X, ppr2.Value.X);
                maxX = Math.Max(ppr1.Value.X, ppr2.Value.X);
                minY = Math.Min(ppr1.Value.Y, ppr2.Value.Y);
                maxY = Math.Max(ppr1.Value.Y, ppr2.Value.Y);
                // Z is taken from the first point only.
                baseZ = ppr1.Value.Z;
                isVertical = ppr1.Value.X < ppr2.Value.X;
            }
            else // 内空 N (智能边界嗅探)
            {
                // For N, the point must lie inside an area bounded on all four sides by lines or
                // polyline segments.
                PromptPointOptions ppo = new PromptPointOptions("\n请点击空间内部: ");
                PromptPointResult ppr = ed.GetPoint(ppo);
                if (ppr.Status != PromptStatus.OK) return;
                
                Point3d pt = ppr.Value;
                baseZ = pt.Z; // 动态获取目标空间的Z轴高度

                using (Transaction trForge = db.TransactionManager.StartTransaction())
                {
                    // Half-size of the search square: candidates must cross a 4000 by 4000 window
                    // centred on the picked point.
                    double search = 2000.0;
                    SelectionFilter filter = new SelectionFilter(new[] { new TypedValue((int)DxfCode.Start, "LINE,LWPOLYLINE") });
                    // A crossing window also catches lines that only partly enter the square.
                    PromptSelectionResult lnSel = ed.SelectCrossingWindow(new Point3d(pt.X - search, pt.Y - search, 0), new Point3d(pt.X + search, pt.Y + search, 0), filter);
                    if (lnSel.Status != PromptStatus.OK) { ed.WriteMessage("\n[提示] 未能找到周围的有效边界线。"); return; }
                    
                    bool hasLeft = false, hasRight = false, hasBottom = false, hasTop = false;
                    List<Entity> bounds = new List<Entity>();
                    foreach (SelectedObject so in lnSel.Value) {
                        Entity ent = (Entity)trForge.GetObject(so.ObjectId, OpenMode.ForRead);
                        // Lightweight polylines are exploded into in-memory segments so each side
                        // is tested on its own; the originals are not modified.
                        if (ent is Polyline pl) {
                            DBObjectCollection coll = new DBObjectCollection();
                            pl.Explode(coll);
                            foreach (DBObject dbobj in coll) if (dbobj is Entity e) bounds.Add(e);
                        } else bounds.Add(ent);
                    }
                    
                    // A piece whose Y range spans the point (0.1 tolerance) is a left or right
                    // wall, and a piece spanning the point's X is a floor or ceiling; the nearest
                    // wall on each side wins.
                    foreach (Entity ent in bounds) {
                        Extents3d ext = ent.GeometricExtents;
                        if (ext.MinPoint.Y - 0.1 <= pt.Y && ext.MaxPoint.Y + 0.1 >= pt.Y) {
                            // The marker is replaced by -999999 before Math.Max so the first hit
                            // wins; e.g. left walls ending at X 50 and 120 with the point at 300
                            // leave minX 120.
                            if (ext.MaxPoint.X < pt.X) { minX = Math.Max(minX == double.MinValue ? -999999 : minX, ext.MaxPoint.X); hasLeft = true; }
                            if (ext.MinPoint.X > pt.X) { maxX = Math.Min(maxX == double.MaxValue ? 999999 : maxX, ext.MinPoint.X); hasRight = true; }
                        }
                        if (ext.MinPoint.X - 0.1 <= pt.X && ext.MaxPoint.X + 0.1 >= pt.X) {
                            // Same nearest-wins rule vertically: the highest top below the point
                            // becomes minY, the lowest bottom above it becomes maxY.
                            if (ext.MaxPoint.Y < pt.Y) { minY = Math.Max(minY == double.MinValue ? -999999 : minY, ext.MaxPoint.Y); hasBottom = true; }
                            if (ext.MinPoint.Y > pt.Y) { maxY = Math.Min(maxY == double.MaxValue ? 999999 : maxY, ext.MinPoint.Y); hasTop = true; }
                        }
                    }
                    
                    // Only exploded pieces have a null ObjectId; they are disposed here, while
                    // database-resident lines stay with the transaction.
                    foreach (Entity ent in bounds) if (ent.ObjectId.IsNull) ent.Dispose();
                    // A missing side aborts the command; the read-only transaction is disposed
                    // without Commit.
                    if (!hasLeft || !hasRight || !hasBottom || !hasTop) { ed.WriteMessage("\n[提示] 未能识别完整的封闭空间边界（缺少上下或左右边界）。"); return; }
                    trForge.Commit(); 
                }
            }

            // === 第 4 步：交互设置行列并预览 (Jig) ===
            DrawerParams p = DrawerParams.Instance;
            // Non-positive row or column settings fall back to 1 for the preview.
            int rows = p.Rows > 0 ? p.Rows : 1;    // 读取抽面参数内的行列设置值
            int cols = p.Cols > 0 ? p.Cols : 1;
            DrawerPreviewJig jig = new DrawerPreviewJig(ed, minX, maxX, minY, maxY, p.Gap, rows, cols, baseZ, p.AvoidMode, p.AvoidWidth, isVertical);
            jig.Register();
            PromptResult jigRes;
            // Unregister sits in finally, so it runs whether Drag returns or throws.
            try { jigRes = ed.Drag(jig); } finally { jig.Unregister(); }

            if (jigRes.Status != PromptStatus.OK) return;

            // 预览结束后，把行数回写，保持系统状态一致
            p.Rows = jig.Rows; 

            // === 提取免拉手参数 ===
            bool isHandleless = GetBoolProp(p, "IsHandleless", false);
            double handlelessGap = GetDoubleProp(p, "HandlelessGap", 25.0);

            // === 第 5 步：由外向内生成数据库图元 ===
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                // 搭建图层
                // 1. 承载抽屉框体的面板图层（赋予参数设置的色号）
                short initPanelColorIndex = 6;
                try
                {
                    // The panel colour comes from DoorParams.PanelColorIndex when it converts to
                    // 1..256; e.g. 0 or 300 leave index 6.
                    int c = (int)GetDoubleProp(DoorParams.Instance, "PanelColorIndex", 6);
                    if (c > 0 && c <= 256) initPanelColorIndex = (short)c;
                }
                catch { }
                // GetOrCreateLayerId reapplies this colour to the panel layer on every run, while
                // other existing layers keep their colour.
                ObjectId panelsLayerId = GetOrCreateLayerId(db, tr, LayerConstants.LayerPanels, initPanelColorIndex, "Continuous");
                
                // 2. 承载开启参考线的图层（隐藏虚线，颜色灰色 8）
                ObjectId openingLayerId = GetOrCreateLayerId(db, tr, LayerConstants.LayerDoorOpening, 8, "HIDDEN");

                // 3. 承载底层白膜的图层
                ObjectId maskLayerId = GetOrCreateLayerId(db, tr, LayerConstants.LayerDoorMask, 7, "Continuous");

                // 4. 承载拉手图块的图层
                ObjectId handleLayerId = GetOrCreateLayerId(db, tr, LayerConstants.LayerHandle, 252, "Continuous");

                ObjectId concealedHandleLayerId = GetOrCreateLayerId(db, tr, LayerConstants.LayerConcealedHandle, 252, "Continuous");

                // Opened for write so new entities can be appended to the current space.
                BlockTableRecord btr = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite);
                BlockTable bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);

                // 注册抽面类型标记
                RegAppTable rat = (RegAppTable)tr.GetObject(db.RegAppTableId, OpenMode.ForWrite);
                // The application name must be registered before DrawIntegratedDrawer attaches
                // XData that refers to it.
                if (!rat.Has("LS_Door_Type"))
                {
                    RegAppTableRecord ratr = new RegAppTableRecord { Name = "LS_Door_Type" };
                    rat.Add(ratr);
                    tr.AddNewlyCreatedDBObject(ratr, true);
                }

                // ================= 计算包含避让左右吃空间的防干涉修正坐标 =================
                if (p.AvoidMode != "无")
                {
                    ObjectId cabLayerId = GetOrCreateLayerId(db, tr, "柜体结构", 7, "Continuous");
                    // 双边 draws an AvoidWidth-wide full-height rectangle at both ends of the
                    // region; 单边 draws one, at the left end when isVertical and otherwise at the
                    // right.
                    if (p.AvoidMode == "双边")
                    {
                        Polyline lAvoid = CreateRect(minX, minY, p.AvoidWidth, maxY - minY);
                        lAvoid.SetDatabaseDefaults();
                        lAvoid.LayerId = cabLayerId;
                        lAvoid.ColorIndex = 256;
                        lAvoid.Linetype = "ByLayer";
                        btr.AppendEntity(lAvoid);
                        tr.AddNewlyCreatedDBObject(lAvoid, true);

                        Polyline rAvoid = CreateRect(maxX - p.AvoidWidth, minY, p.AvoidWidth, maxY - minY);
                        rAvoid.SetDatabaseDefaults();
                        rAvoid.LayerId = cabLayerId;
                        rAvoid.ColorIndex = 256;
                        rAvoid.Linetype = "ByLayer";
                        btr.AppendEntity(rAvoid);
                        tr.AddNewlyCreatedDBObject(rAvoid, true);
                    }
                    else if (p.AvoidMode == "单边")
                    {
                        if (isVertical) // 起点在左，靠左侧墙
                        {
                            Polyline lAvoid = CreateRect(minX, minY, p.AvoidWidth, maxY - minY);
                            lAvoid.SetDatabaseDefaults();
                            lAvoid.LayerId = cabLayerId;
                            lAvoid.ColorIndex = 256;
                            lAvoid.Linetype = "ByLayer";
                            btr.AppendEntity(lAvoid);
                            tr.AddNewlyCreatedDBObject(lAvoid, true);
                        }
                        else // 起点在右，靠右侧墙
                        {
                            Polyline rAvoid = CreateRect(maxX - p.AvoidWidth, minY, p.AvoidWidth, maxY - minY);
                            rAvoid.SetDatabaseDefaults();
                            rAvoid.LayerId = cabLayerId;
                            rAvoid.ColorIndex = 256;
                            rAvoid.Linetype = "ByLayer";
                            btr.AppendEntity(rAvoid);
                            tr.AddNewlyCreatedDBObject(rAvoid, true);
                        }
                    }
                }

                // Usable width after the strips are removed; currentX moves only when a strip sits
                // on the left. E.g. region 0..1000, 双边, AvoidWidth 20: validWidth 960, currentX
                // 20.
                double validWidth = maxX - minX;
                double currentX = minX;
                if (p.AvoidMode == "双边")
                {
                    validWidth -= p.AvoidWidth * 2;
                    currentX = minX + p.AvoidWidth;
                }
                else if (p.AvoidMode == "单边")
                {
                    validWidth -= p.AvoidWidth;
                    if (isVertical) currentX = minX + p.AvoidWidth;
                }

                // Cols+1 gaps are taken from the usable width before dividing; e.g. validWidth
                // 960, Gap 3, 2 columns: (960-9)/2 = 475.5.
                double currentW = (validWidth - p.Gap * (p.Cols + 1)) / (p.Cols > 0 ? p.Cols : 1);
                // Row pitch is computed over the full region height in the same way; drawH may be
                // shortened, but realH stays the row pitch.
                double realH = (maxY - minY - p.Gap * (p.Rows + 1)) / (p.Rows > 0 ? p.Rows : 1);
                double drawH = realH;
                if (isHandleless)
                {
                    // In handleless mode each front loses handlelessGap at its top while rows
                    // still step by realH, leaving that extra strip above every front.
                    drawH -= handlelessGap;
                    // Returning here disposes the transaction without Commit, so the layers,
                    // RegApp record and avoidance rectangles created above are rolled back.
                    if (drawH <= 0) { ed.WriteMessage("\n错误：免拉手间距过大，无法生成抽面！"); return; }
                }

                for (int c = 0; c < p.Cols; c++)
                {
                    bool isLeftHinge;
                    // Hinge side per column: one column follows isVertical; an even count
                    // alternates left, right from column 0. With an odd count and isVertical,
                    // three columns give left, right, right; otherwise they give left, left,
                    // right.
                    if (p.Cols == 1) isLeftHinge = isVertical; 
                    else if (p.Cols % 2 == 0) isLeftHinge = (c % 2 == 0);
                    else 
                    {
                        if (isVertical) isLeftHinge = (c == p.Cols - 1 && c > 0) ? (c - 1) % 2 == 0 : (c % 2 == 0);
                        else isLeftHinge = (c == 0 || c % 2 != 0);
                    }

                    for (int r = 0; r < p.Rows; r++)
                    {
                        // Columns start one gap inside the usable edge and step by width plus gap;
                        // e.g. currentX 20, Gap 3, width 475.5 gives 23 and 501.5.
                        double fx = currentX + p.Gap + c * (currentW + p.Gap);
                        
                        // 平铺行距计算：按等分行高对齐
                        double drawY = minY + p.Gap + r * (realH + p.Gap);
                        
                        // Rows start at minY plus one gap and step upward by realH plus Gap, so
                        // row 0 is the bottom front.
                        DrawIntegratedDrawer(btr, tr, fx, drawY, currentW, drawH, p.IsWipeoutEnabled, maskLayerId, panelsLayerId, openingLayerId, isLeftHinge);

                        // Handles are skipped in handleless mode and when HandleType is 无;
                        // otherwise one goes at the centre of the drawn front.
                        if (!isHandleless && p.HandleType != "无")
                        {
                            InsertHandle(btr, tr, bt, fx + currentW / 2, drawY + drawH / 2, handleLayerId, concealedHandleLayerId);
                        }
                    }
                }

                tr.Commit();
            }

            // The template clones were never added to the database, so they are disposed
            // explicitly after all fronts are built.
            foreach (Entity ent in _templateEntities) ent.Dispose();
            _templateEntities.Clear();
            ed.Regen();
            } // Document Lock 结束
        }

        // ================= 支持克隆切割的底图挂载系统 =================
        private void DrawIntegratedDrawer(BlockTableRecord btr, Transaction tr, double x, double y, double w, double h, bool useWipeout, ObjectId maskLayerId, ObjectId panelsLayerId, ObjectId openingLayerId, bool isHingeLeft)
        {
            // Builds one front at (x,y), w by h: an optional wipeout, the template deformed to
            // size or a plain rectangle, and an opening line; the collected ids drive the
            // draw-order step at the end.
            ObjectId wipeoutId = ObjectId.Null;
            ObjectIdCollection drawerIds = new ObjectIdCollection();

            if (useWipeout)
            {
                // The wipeout boundary repeats its first point at the end to close the outline.
                Point2dCollection pts = new Point2dCollection { new Point2d(x, y), new Point2d(x+w, y), new Point2d(x+w, y+h), new Point2d(x, y+h), new Point2d(x, y) };
                Wipeout wo = new Wipeout();
                wo.SetFrom(pts, new Vector3d(0, 0, 1));
                wo.SetDatabaseDefaults();
                wo.LayerId = maskLayerId;
                wo.ColorIndex = 256;
                // The wipeout id is kept out of drawerIds so it can be moved below the front
                // afterwards.
                wipeoutId = btr.AppendEntity(wo);
                tr.AddNewlyCreatedDBObject(wo, true);
            }

            if (_hasTemplate)
            {
                // 获取原图形的真实边界尺寸与中心
                double oW = _templateExtents.MaxPoint.X - _templateExtents.MinPoint.X;
                double oH = _templateExtents.MaxPoint.Y - _templateExtents.MinPoint.Y;
                double oCx = (_templateExtents.MinPoint.X + _templateExtents.MaxPoint.X) / 2.0;
                double oCy = (_templateExtents.MinPoint.Y + _templateExtents.MaxPoint.Y) / 2.0;

                // dw and dh are how much the template must grow, negative to shrink; e.g. template
                // 400x200 to a 475.5x180 front gives dw 75.5 and dh -20.
                double dw = w - oW;
                double dh = h - oH;

                // 目标中心点
                double cx = x + w / 2.0;
                double cy = y + h / 2.0;

                // 在拉伸之前，先计算模板边界范围在拉伸后的真实中心偏移
                double newOCx = 0, newOCy = 0;
                // The reference-line stretch is not symmetric, so the template's corners are
                // mapped the same way to find its new centre, and that centre is moved onto the
                // target centre.
                if (_useArbitraryStretch) {
                    Point3d newMin = CalculateNewPoint(_templateExtents.MinPoint, _vLines, _hLines, dw, dh);
                    Point3d newMax = CalculateNewPoint(_templateExtents.MaxPoint, _vLines, _hLines, dw, dh);
                    newOCx = (newMin.X + newMax.X) / 2.0;
                    newOCy = (newMin.Y + newMax.Y) / 2.0;
                }

                foreach (Entity ent in _templateEntities)
                {
                    // Each front gets a fresh clone, so the master template stays unchanged for
                    // the next front.
                    Entity cloneEnt = ent.Clone() as Entity;
                    if (cloneEnt == null) continue;

                    if (_useArbitraryStretch)
                    {
                        // Both the master and the clone are passed: hatch loops are read from the
                        // master and written to the clone.
                        ApplyArbitraryStretch(ent, cloneEnt, _vLines, _hLines, dw, dh);
                        // 任意比例拉伸后，使拉伸后的模板范围中心对位目标中心
                        Vector3d moveVec = new Vector3d(cx - newOCx, cy - newOCy, 0);
                        cloneEnt.TransformBy(Matrix3d.Displacement(moveVec));
                    }
                    else
                    {
                        // The centre split moves each side by half of dw and dh around the
                        // template centre, so that centre stays fixed and a plain translation
                        // lands it on the target.
                        ApplyCenterStretch(ent, cloneEnt, oCx, oCy, dw, dh);
                        Vector3d moveVec = new Vector3d(cx - oCx, cy - oCy, 0);
                        cloneEnt.TransformBy(Matrix3d.Displacement(moveVec));
                    }

                    // 如果是右手开门，则对整个拉伸后的抽面副本沿中心竖线镜像
                    if (!isHingeLeft)
                    {
                        // The mirror axis is the vertical line through the target centre, so the
                        // front flips left to right in place; the 100-unit point only sets the
                        // direction.
                        Line3d mirrorLine = new Line3d(new Point3d(cx, cy, 0), new Point3d(cx, cy + 100.0, 0));
                        cloneEnt.TransformBy(Matrix3d.Mirroring(mirrorLine));
                    }

                    // SetDatabaseDefaults comes before the layer, colour and linetype assignments
                    // so it cannot overwrite them.
                    cloneEnt.SetDatabaseDefaults();
                    cloneEnt.LayerId = panelsLayerId; // 指派给面板图层
                    cloneEnt.ColorIndex = 256;
                    cloneEnt.Linetype = "ByLayer";

                    // 凡是与抽面等面积的闭合外框，自动写入类型标记
                    if (cloneEnt is Polyline clPoly && cloneEnt.LayerId == panelsLayerId && clPoly.Closed && Math.Abs(clPoly.Area - (w * h)) < 5.0)
                    {
                        using (ResultBuffer rb = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "LS_Door_Type"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, "FRAME_DRAWER"))) {
                            cloneEnt.XData = rb;
                        }
                    }

                    drawerIds.Add(btr.AppendEntity(cloneEnt));
                    tr.AddNewlyCreatedDBObject(cloneEnt, true);
                }
            }
            else
            {
                // 如果未选仿形图案模板，依旧默认生成标准的实心抽屉框体
                Polyline panel = CreateRect(x, y, w, h);
                panel.SetDatabaseDefaults();
                panel.LayerId = panelsLayerId; // 指派给面板图层
                panel.ColorIndex = 256;
                panel.Linetype = "ByLayer";
                using (ResultBuffer rb = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "LS_Door_Type"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, "NORMAL_DRAWER"))) {
                    panel.XData = rb;
                }
                drawerIds.Add(btr.AppendEntity(panel));
                tr.AddNewlyCreatedDBObject(panel, true);
            }

            // 挂载开启参考虚线，线型随图层
            Polyline tri = new Polyline();
            tri.AddVertexAt(0, new Point2d(x, y + h), 0, 0, 0);
            tri.AddVertexAt(1, new Point2d(x + w / 2.0, y), 0, 0, 0);
            tri.AddVertexAt(2, new Point2d(x + w, y + h), 0, 0, 0);
            tri.SetDatabaseDefaults();
            tri.LayerId = openingLayerId; // 指派参考虚线给开启线图层
            tri.ColorIndex = 256;
            tri.Linetype = "ByLayer";
            drawerIds.Add(btr.AppendEntity(tri));
            tr.AddNewlyCreatedDBObject(tri, true);

            // Skipped when the space has no draw-order table; otherwise the front's entities, and
            // the wipeout if any, are brought above existing drawing content.
            if (btr.DrawOrderTableId != ObjectId.Null && drawerIds.Count > 0)
            {
                DrawOrderTable dot = (DrawOrderTable)tr.GetObject(btr.DrawOrderTableId, OpenMode.ForWrite);
                ObjectIdCollection finalOrder = new ObjectIdCollection();
                if (!wipeoutId.IsNull) finalOrder.Add(wipeoutId);
                foreach (ObjectId id in drawerIds) finalOrder.Add(id);

                // 置顶，确保白膜在最底层
                if (finalOrder.Count > 0)
                {
                    dot.MoveToTop(finalOrder);
                    if (!wipeoutId.IsNull)
                    {
                        // The wipeout then goes just below drawerIds[0], the first template clone
                        // or the plain rectangle, so it hides older geometry but not its own
                        // front.
                        dot.MoveBelow(new ObjectIdCollection { wipeoutId }, drawerIds[0]);
                    }
                }
            }
        }

        // ================= 基础统一比例几何拉伸 =================
        private void ApplyCenterStretch(Entity origEnt, Entity ent, double cx, double cy, double dw, double dh)
        {
            // Coordinates more than 0.1 left of or below the centre shift by minus half of dw or
            // dh, those more than 0.1 right of or above it by plus half, and those near the centre
            // stay. Only polylines, lines, circles, arcs and hatches are reshaped; other entities
            // are only moved afterwards.
            if (ent is Polyline poly)
            {
                for (int i = 0; i < poly.NumberOfVertices; i++)
                {
                    Point2d pt = poly.GetPoint2dAt(i);
                    double nx = pt.X; double ny = pt.Y;
                    // E.g. centre X 200, dw 75.5: a vertex at X 0 moves to -37.75, one at 400 to
                    // 437.75, and one at 200 stays.
                    if (pt.X < cx - 0.1) nx -= dw / 2.0; else if (pt.X > cx + 0.1) nx += dw / 2.0;
                    if (pt.Y < cy - 0.1) ny -= dh / 2.0; else if (pt.Y > cy + 0.1) ny += dh / 2.0;
                    poly.SetPointAt(i, new Point2d(nx, ny));
                }
            }
            else if (ent is Line ln)
            {
                ln.StartPoint = StretchPoint(ln.StartPoint, cx, cy, dw, dh);
                ln.EndPoint = StretchPoint(ln.EndPoint, cx, cy, dw, dh);
            }
            else if (ent is Circle circ)
            {
                // A circle keeps its radius; only its centre is shifted.
                circ.Center = StretchPoint(circ.Center, cx, cy, dw, dh);
            }
            else if (ent is Arc arc)
            {
                // The arc is rebuilt through its stretched start, mid-parameter and end points,
                // with angles taken by Atan2 in the XY plane; an exception is swallowed and leaves
                // whatever was already assigned.
                try {
                    Point3d pStart = StretchPoint(arc.StartPoint, cx, cy, dw, dh);
                    Point3d pMid = StretchPoint(arc.GetPointAtParameter((arc.StartParam + arc.EndParam) / 2.0), cx, cy, dw, dh);
                    Point3d pEnd = StretchPoint(arc.EndPoint, cx, cy, dw, dh);
                    
                    CircularArc3d newArc = new CircularArc3d(pStart, pMid, pEnd);
                    arc.Center = newArc.Center;
                    arc.Radius = newArc.Radius;
                    
                    Vector3d vecStart = pStart - newArc.Center;
                    Vector3d vecEnd = pEnd - newArc.Center;
                    arc.StartAngle = Math.Atan2(vecStart.Y, vecStart.X);
                    arc.EndAngle = Math.Atan2(vecEnd.Y, vecEnd.X);
                } catch { }
            }
            else if (ent is Hatch hatch)
            {
                // Loops are read from the master hatch, so each front starts from the unmodified
                // source boundary.
                Hatch origHatch = origEnt as Hatch;
                if (origHatch == null) return;
                try {
                    hatch.Associative = false; // 禁用关联防止拉伸报错
                    int loopCnt = origHatch.NumberOfLoops;
                    
                    List<Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>> polyData = new List<Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>>();
                    List<Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>> edgeData = new List<Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>>();

                    for (int i = 0; i < loopCnt; i++)
                    {
                        HatchLoop loop = origHatch.GetLoopAt(i);
                        
                        HatchLoopTypes loopType = loop.LoopType;
                        loopType &= ~HatchLoopTypes.Derived; // 清掉派生标志，否则报错！

                        // Vertices are stretched while bulges are copied; a bulge encodes the
                        // sweep angle, so each arc segment keeps its sweep over the new chord.
                        if (loop.IsPolyline)
                        {
                            loopType |= HatchLoopTypes.Polyline;
                            Point2dCollection pts = new Point2dCollection();
                            DoubleCollection bulges = new DoubleCollection();
                            foreach (BulgeVertex bv in loop.Polyline) {
                                pts.Add(StretchPoint2d(bv.Vertex, cx, cy, dw, dh));
                                bulges.Add(bv.Bulge);
                            }
                            polyData.Add(new Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>(loopType, pts, bulges));
                        }
                        else
                        {
                            // Edge loops have the Polyline flag cleared, and an edge loop with no
                            // curves is dropped.
                            loopType &= ~HatchLoopTypes.Polyline;
                            Curve2dCollection crvs = loop.Curves;
                            if (crvs == null || crvs.Count == 0) continue;

                            Curve2dCollection newCrvs = new Curve2dCollection();
                            IntegerCollection types = new IntegerCollection();
                            foreach(Curve2d c in crvs) {
                                // Line edges get both ends stretched; circular and elliptical arcs
                                // move only their centre and keep radii and angles; any other
                                // curve is copied unchanged and typed as a spline.
                                if (c is LineSegment2d ls2d) {
                                    newCrvs.Add(new LineSegment2d(StretchPoint2d(ls2d.StartPoint, cx, cy, dw, dh), StretchPoint2d(ls2d.EndPoint, cx, cy, dw, dh)));
                                    types.Add((int)HatchEdgeType.Line);
                                } else if (c is CircularArc2d ca2d) {
                                    Point2d newCenter = StretchPoint2d(ca2d.Center, cx, cy, dw, dh);
                                    newCrvs.Add(new CircularArc2d(newCenter, ca2d.Radius, ca2d.StartAngle, ca2d.EndAngle, ca2d.ReferenceVector, ca2d.IsClockWise));
                                    types.Add((int)HatchEdgeType.CircularArc);
                                } else if (c is EllipticalArc2d ea2d) {
                                    Point2d newCenter = StretchPoint2d(ea2d.Center, cx, cy, dw, dh);
                                    newCrvs.Add(new EllipticalArc2d(newCenter, ea2d.MajorAxis, ea2d.MinorAxis, ea2d.MajorRadius, ea2d.MinorRadius, ea2d.StartAngle, ea2d.EndAngle));
                                    types.Add((int)HatchEdgeType.EllipticalArc);
                                } else {
                                    newCrvs.Add((Curve2d)c.Clone());
                                    types.Add((int)HatchEdgeType.Spline);
                                }
                            }
                            edgeData.Add(new Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>(loopType, newCrvs, types));
                        }
                    }

                    // 清空旧循环
                    for (int i = hatch.NumberOfLoops - 1; i >= 0; i--) hatch.RemoveLoopAt(i);

                    // All polyline loops are appended first, followed by all edge loops.
                    foreach (var pd in polyData) hatch.AppendLoop(pd.Item1, pd.Item2, pd.Item3);
                    foreach (var ed in edgeData) hatch.AppendLoop(ed.Item1, ed.Item2, ed.Item3);

                    if (hatch.NumberOfLoops > 0) {
                        // EvaluateHatch recomputes the fill for the new boundaries and runs only
                        // when at least one loop was appended.
                        hatch.EvaluateHatch(true);
                    }
                } catch { }
            }
        }

        /// <summary>
        /// Same centre-split rule as the polyline branch, applied to 3D points; Z is kept.
        /// </summary>
        private Point3d StretchPoint(Point3d pt, double cx, double cy, double dw, double dh)
        {
            double nx = pt.X; double ny = pt.Y;
            if (pt.X < cx - 0.1) nx -= dw / 2.0; else if (pt.X > cx + 0.1) nx += dw / 2.0;
            if (pt.Y < cy - 0.1) ny -= dh / 2.0; else if (pt.Y > cy + 0.1) ny += dh / 2.0;
            return new Point3d(nx, ny, pt.Z);
        }

        /// <summary>
        /// 2D form of the same rule, used for hatch vertices and edge points.
        /// </summary>
        private Point2d StretchPoint2d(Point2d pt, double cx, double cy, double dw, double dh)
        {
            double nx = pt.X; double ny = pt.Y;
            if (pt.X < cx - 0.1) nx -= dw / 2.0; else if (pt.X > cx + 0.1) nx += dw / 2.0;
            if (pt.Y < cy - 0.1) ny -= dh / 2.0; else if (pt.Y > cy + 0.1) ny += dh / 2.0;
            return new Point2d(nx, ny);
        }

        // ================= 任意比例(网格)拉伸引擎 =================

        private void ApplyArbitraryStretch(Entity origEnt, Entity ent, List<double> vLines, List<double> hLines, double dw, double dh)
        {
            // Covers the same entity types as ApplyCenterStretch, but every coordinate is remapped
            // through CalculateNewPoint by the reference lines.
            if (ent is Polyline poly)
            {
                for (int i = 0; i < poly.NumberOfVertices; i++)
                {
                    Point2d pt = poly.GetPoint2dAt(i);
                    poly.SetPointAt(i, CalculateNewPoint(pt, vLines, hLines, dw, dh));
                }
            }
            else if (ent is Line ln)
            {
                ln.StartPoint = CalculateNewPoint(ln.StartPoint, vLines, hLines, dw, dh);
                ln.EndPoint = CalculateNewPoint(ln.EndPoint, vLines, hLines, dw, dh);
            }
            else if (ent is Circle circ)
            {
                circ.Center = CalculateNewPoint(circ.Center, vLines, hLines, dw, dh);
            }
            else if (ent is Arc arc)
            {
                try {
                    Point3d pStart = CalculateNewPoint(arc.StartPoint, vLines, hLines, dw, dh);
                    Point3d pMid = CalculateNewPoint(arc.GetPointAtParameter((arc.StartParam + arc.EndParam) / 2.0), vLines, hLines, dw, dh);
                    Point3d pEnd = CalculateNewPoint(arc.EndPoint, vLines, hLines, dw, dh);
                    
                    CircularArc3d newArc = new CircularArc3d(pStart, pMid, pEnd);
                    arc.Center = newArc.Center;
                    arc.Radius = newArc.Radius;
                    
                    Vector3d vecStart = pStart - newArc.Center;
                    Vector3d vecEnd = pEnd - newArc.Center;
                    arc.StartAngle = Math.Atan2(vecStart.Y, vecStart.X);
                    arc.EndAngle = Math.Atan2(vecEnd.Y, vecEnd.X);
                } catch { }
            }
            else if (ent is Hatch hatch)
            {
                Hatch origHatch = origEnt as Hatch;
                if (origHatch == null) return;
                ProcessHatchArbitraryStretch(hatch, origHatch, vLines, hLines, dw, dh);
            }
        }

        /// <summary>
        /// X is offset by the vertical lines and Y by the horizontal ones, independently; Z is
        /// kept.
        /// </summary>
        private Point3d CalculateNewPoint(Point3d pt, List<double> vLines, List<double> hLines, double dw, double dh)
        {
            double nx = pt.X + GetStretchOffset(pt.X, vLines, dw);
            double ny = pt.Y + GetStretchOffset(pt.Y, hLines, dh);
            return new Point3d(nx, ny, pt.Z);
        }

        private Point2d CalculateNewPoint(Point2d pt, List<double> vLines, List<double> hLines, double dw, double dh)
        {
            double nx = pt.X + GetStretchOffset(pt.X, vLines, dw);
            double ny = pt.Y + GetStretchOffset(pt.Y, hLines, dh);
            return new Point2d(nx, ny);
        }

        /// <summary>
        /// Each line carries an equal share of the total change, and a value moves by one share for
        /// each line it lies more than 0.1 beyond. E.g. lines at 100 and 300, delta 60: X 50 stays,
        /// 200 moves 30, 350 moves 60. Geometry on or before the first line never moves.
        /// </summary>
        private double GetStretchOffset(double val, List<double> lines, double totalDelta)
        {
            // Guards the division below for an axis with no lines.
            if (lines.Count == 0) return 0;
            int lineCross = 0;
            double deltaPerLine = totalDelta / lines.Count;
            
            foreach(double l in lines) {
                // 如果图形点的坐标大于参考线的坐标，说明它在参考线的右侧或上面，必须整体平移
                if (val > l + 0.1) lineCross++;
            }
            return lineCross * deltaPerLine;
        }

        private void ProcessHatchArbitraryStretch(Hatch hatch, Hatch origHatch, List<double> vLines, List<double> hLines, double dw, double dh)
        {
            try {
                // Any exception is swallowed and leaves the clone's loops in whatever state they
                // had reached.
                hatch.Associative = false;
                int loopCnt = origHatch.NumberOfLoops;
                
                var polyData = new List<Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>>();
                var edgeData = new List<Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>>();
                
                for (int i = 0; i < loopCnt; i++)
                {
                    HatchLoop loop = origHatch.GetLoopAt(i);
                    // Polyline loops are carried over vertex by vertex, edge-type loops edge by
                    // edge.
                    if (loop.IsPolyline) 
                    {
                        Point2dCollection pts = new Point2dCollection();
                        DoubleCollection bulges = new DoubleCollection();
                        foreach (BulgeVertex bv in loop.Polyline) 
                        {
                            pts.Add(CalculateNewPoint(bv.Vertex, vLines, hLines, dw, dh));
                            bulges.Add(bv.Bulge);
                        }
                        // Only the Derived flag is cleared from the loop type read from the master
                        // loop.
                        polyData.Add(new Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>(loop.LoopType & ~HatchLoopTypes.Derived, pts, bulges));
                    }
                    else if (loop.Curves != null && loop.Curves.Count > 0)
                    {
                        Curve2dCollection newCrvs = new Curve2dCollection();
                        IntegerCollection types = new IntegerCollection();
                        foreach (Curve2d c in loop.Curves) {
                            if (c is LineSegment2d ls2d) {
                                // As in the centre stretch, line ends are remapped, arcs move only
                                // their centres and other curves are copied unchanged.
                                newCrvs.Add(new LineSegment2d(CalculateNewPoint(ls2d.StartPoint, vLines, hLines, dw, dh), CalculateNewPoint(ls2d.EndPoint, vLines, hLines, dw, dh)));
                                types.Add((int)HatchEdgeType.Line);
                            } else if (c is CircularArc2d ca2d) {
                                newCrvs.Add(new CircularArc2d(CalculateNewPoint(ca2d.Center, vLines, hLines, dw, dh), ca2d.Radius, ca2d.StartAngle, ca2d.EndAngle, ca2d.ReferenceVector, ca2d.IsClockWise));
                                types.Add((int)HatchEdgeType.CircularArc);
                            } else if (c is EllipticalArc2d ea2d) {
                                newCrvs.Add(new EllipticalArc2d(CalculateNewPoint(ea2d.Center, vLines, hLines, dw, dh), ea2d.MajorAxis, ea2d.MinorAxis, ea2d.MajorRadius, ea2d.MinorRadius, ea2d.StartAngle, ea2d.EndAngle));
                                types.Add((int)HatchEdgeType.EllipticalArc);
                            } else {
                                newCrvs.Add((Curve2d)c.Clone());
                                types.Add((int)HatchEdgeType.Spline);
                            }
                        }
                        edgeData.Add(new Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>(loop.LoopType & ~HatchLoopTypes.Derived, newCrvs, types));
                    }
                }

                // 清空旧循环
                for (int i = hatch.NumberOfLoops - 1; i >= 0; i--) hatch.RemoveLoopAt(i);

                foreach (var pd in polyData) hatch.AppendLoop(pd.Item1, pd.Item2, pd.Item3);
                foreach (var ed in edgeData) hatch.AppendLoop(ed.Item1, ed.Item2, ed.Item3);
                
                if (hatch.NumberOfLoops > 0) {
                    hatch.EvaluateHatch(true);
                }
            } catch { }
        }
        /// <summary>
        /// Creates the stretch reference layer in colour 3 with the HIDDEN linetype when it is
        /// missing; an existing layer is not touched.
        /// </summary>
        private void EnsureStretchLayerExists(Database db)
        {
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                LayerTable lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
                if (!lt.Has(LayerConstants.LayerDoorStretchLine))
                {
                    lt.UpgradeOpen();
                    LayerTableRecord ltr = new LayerTableRecord();
                    ltr.Name = LayerConstants.LayerDoorStretchLine;
                    ltr.Color = Color.FromColorIndex(ColorMethod.ByAci, 3); // 3 = 绿色
                    try 
                    {
                        // If loading from acad.lin throws, acdb.lin is tried and the layer is
                        // added without a linetype assigned here.
                        db.LoadLineTypeFile("HIDDEN", "acad.lin");
                        LinetypeTable ltt = (LinetypeTable)tr.GetObject(db.LinetypeTableId, OpenMode.ForRead);
                        if (ltt.Has("HIDDEN"))
                        {
                            ltr.LinetypeObjectId = ltt["HIDDEN"];
                        }
                    }
                    catch 
                    {
                        try { db.LoadLineTypeFile("HIDDEN", "acdb.lin"); } catch {}
                    }
                    
                    lt.Add(ltr);
                    tr.AddNewlyCreatedDBObject(ltr, true);
                }
                tr.Commit();
            }
        }

        // ================= 拉手图块插入与定向旋转 =================
        private void InsertHandle(BlockTableRecord btr, Transaction tr, BlockTable bt, double cx, double cy, ObjectId handleLayerId, ObjectId concealedHandleLayerId)
        {
            // Nothing is inserted when no handle name was recorded or the drawing has no block of
            // that name.
            string tpl = DrawerParams.Instance.SelectedDrawerHandleName;
            if (string.IsNullOrEmpty(tpl) || !bt.Has(tpl)) return;

            // The block's base point lands on the front centre, so the handle's position depends
            // on where its definition's base point sits.
            BlockReference br = new BlockReference(new Point3d(cx, cy, 0), bt[tpl]);
            
            // 根据拉手类型决定放入暗拉手图层，还是留在拉手图层
            ObjectId targetLayer = handleLayerId;
            // The 暗拉手 handle type goes to the concealed-handle layer; every other type goes to the
            // regular handle layer.
            if (DrawerParams.Instance.HandleLayerType == "暗拉手")
            {
                targetLayer = concealedHandleLayerId;
            }
            
            br.SetDatabaseDefaults();
            br.LayerId = targetLayer; 
            br.ColorIndex = 256;  
            br.Linetype = "ByLayer";

            // 1. 获取用户面板设置的旋转偏移量（角度）
            double userAngleOffsetRad = GetDoubleProp(DrawerParams.Instance, "HandleRotation", 0.0) * (Math.PI / 180.0);

            // 2. 基础方位法则：竖向拉手额外旋转 90 度
            try 
            {
                // Extents are measured before any rotation; a block taller than wide, e.g. 20 by
                // 160, gets an extra 90 degrees. If extents fail, only the user offset applies.
                Extents3d ext = br.GeometricExtents;
                double width = ext.MaxPoint.X - ext.MinPoint.X;
                double height = ext.MaxPoint.Y - ext.MinPoint.Y;

                if (height > width) 
                {
                    br.Rotation = (Math.PI / 2.0) + userAngleOffsetRad;
                }
                else 
                {
                    br.Rotation = userAngleOffsetRad;
                }
            }
            catch { br.Rotation = userAngleOffsetRad; }

            btr.AppendEntity(br);
            tr.AddNewlyCreatedDBObject(br, true);
        }

        // ================= 图层获取与创建工具 =================
        private ObjectId GetOrCreateLayerId(Database db, Transaction tr, string layerName, short colorIdx, string linetype)
        {
            // Returns the named layer's id, creating the layer if needed. Existing layers are
            // opened for write so the colour, linetype and visibility changes below can be made.
            LayerTable lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
            LayerTableRecord ltr;
            bool isNew = false;

            if (lt.Has(layerName))
            {
                ltr = (LayerTableRecord)tr.GetObject(lt[layerName], OpenMode.ForWrite);
            }
            else
            {
                // The table is upgraded only when a layer must be added; later calls in the same
                // transaction find it already writable.
                if (!lt.IsWriteEnabled) lt.UpgradeOpen();
                ltr = new LayerTableRecord { Name = layerName };
                lt.Add(ltr);
                tr.AddNewlyCreatedDBObject(ltr, true);
                isNew = true;
            }

            // New layers get the given colour; the panel layer is recoloured on every call so it
            // follows the current setting.
            if (isNew || layerName == LayerConstants.LayerPanels) // 面板图层每次强制刷新色号
            {
                // 将 AutoCAD 内置色号通过标准 Color 对象赋给图层
                ltr.Color = Color.FromColorIndex(ColorMethod.ByAci, colorIdx);
            }

            if (linetype != "Continuous")
            {
                LinetypeTable ltt = (LinetypeTable)tr.GetObject(db.LinetypeTableId, OpenMode.ForRead);
                if (!ltt.Has(linetype))
                {
                    // A missing linetype is loaded from acad.lin, then from acadiso.lin; both
                    // failures are swallowed.
                    try { db.LoadLineTypeFile(linetype, "acad.lin"); }
                    catch { try { db.LoadLineTypeFile(linetype, "acadiso.lin"); } catch {} }
                }
                // Checked again because loading may have failed; if the linetype is still missing,
                // the layer keeps its current one.
                if (ltt.Has(linetype))
                {
                    if (isNew || ltr.LinetypeObjectId != ltt[linetype])
                    {
                        ltr.LinetypeObjectId = ltt[linetype];
                    }
                }
            }

            // Unlocking and turning the layer on makes the new entities editable and visible.
            if (ltr.IsLocked) ltr.IsLocked = false; // 自动解除图层锁定状态
            if (ltr.IsOff) ltr.IsOff = false;       // 自动打开图层，杜绝图层关闭导致的不显形

            return ltr.ObjectId;
        }

        // ================= 特征工厂 =================
        private Polyline CreateRect(double x, double y, double w, double h)
        {
            // A closed four-vertex rectangle counter-clockwise from lower-left (x,y); it is not
            // added to any database, so callers append it.
            Polyline pl = new Polyline();
            pl.AddVertexAt(0, new Point2d(x, y), 0, 0, 0);
            pl.AddVertexAt(1, new Point2d(x + w, y), 0, 0, 0);
            pl.AddVertexAt(2, new Point2d(x + w, y + h), 0, 0, 0);
            pl.AddVertexAt(3, new Point2d(x, y + h), 0, 0, 0);
            pl.Closed = true;
            return pl;
        }

        // ================= 宽容属性提取器 =================
        private double GetDoubleProp(object obj, string propName, double defaultVal)
        {
            try { var p = obj.GetType().GetProperty(propName, BindingFlags.Public | BindingFlags.Instance); if (p != null) return Convert.ToDouble(p.GetValue(obj)); } catch {}
            return defaultVal;
        }
        private bool GetBoolProp(object obj, string propName, bool defaultVal)
        {
            // Same rule for booleans; a null value converts to false through Convert.ToBoolean.
            try { var p = obj.GetType().GetProperty(propName, BindingFlags.Public | BindingFlags.Instance); if (p != null) return Convert.ToBoolean(p.GetValue(obj)); } catch {}
            return defaultVal;
        }
    }
}

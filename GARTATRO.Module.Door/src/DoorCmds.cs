/*
 * Adds AutoCAD commands that draw cabinet door panels into the current space: one opens a docked
 * settings palette, one records which block serves as the handle, and one builds the doors. The
 * door command first stores an optional template selection and its stretch positions in instance
 * fields. It then finds a rectangle, either from two picked corners or by scanning lines around a
 * clicked point, and lets a jig choose the door count. Each door is then drawn as a stretched copy
 * of the template or as a plain rectangle, with an optional wipeout, opening line, handle block
 * and hinges, plus XData tags and draw order. Settings come from the DoorParams singleton, some of
 * them through reflection with fallback defaults.
 */
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows;
using GARTATRO.Common;
using GARTATRO.Module.Door.Models;
using GARTATRO.Module.Door.UI;
using System;
using System.Collections.Generic;
using System.Drawing;
using AcAp = Autodesk.AutoCAD.ApplicationServices.Application;
 
namespace GARTATRO.Module.Door
{
    public class DoorCmds
    {
        /// <summary>
        /// Static, so it is shared by every instance: the palette set is built on the first call
        /// and later calls only show it again.
        /// </summary>
        private static PaletteSet _ps;

        /// <summary>
        /// Clones of the selected template entities that are not in the database. DrawDoors fills
        /// this list, every door clones from it again, and the clones are disposed once all doors
        /// are drawn.
        /// </summary>
        private List<Entity> _templateEntities = new List<Entity>();
        /// <summary>
        /// Union of the geometric extents of those template entities whose extents could be read.
        /// It has a value only when _hasTemplate is true.
        /// </summary>
        private Extents3d _templateExtents;
        /// <summary>
        /// Becomes true once at least one template entity added its extents; while false, each door
        /// is drawn as a plain tagged rectangle.
        /// </summary>
        private bool _hasTemplate = false;
        
        /// <summary>
        /// X positions of vertical stretch lines and, below, Y positions of horizontal ones, sorted
        /// ascending. A template point moves by one share of the size change for each line it lies
        /// beyond.
        /// </summary>
        private List<double> _vLines = new List<double>();
        private List<double> _hLines = new List<double>();
        /// <summary>
        /// Selects stretch-line mode instead of stretching about the template centre. It is set
        /// when at least one stretch line was found.
        /// </summary>
        private bool _useArbitraryStretch = false;

        /// <summary>
        /// Loads the configuration on every call. On first use it then creates the palette set with
        /// a fixed size, left or right docking, and the settings window as its single visual.
        /// </summary>
        [CommandMethod("MBS")]
        public void ShowDoorPalette()
        {
            ConfigManager.LoadConfig();

            if (_ps == null)
            {
                // The GUID identifies the palette set, so AutoCAD can keep its docking and size
                // between sessions.
                _ps = new PaletteSet("门板参数设置", new Guid("D7B24E60-4C9D-4D3E-9B2F-9A2E67D1F7B4"));
                
                _ps.Size = new System.Drawing.Size(300, 600); 
                _ps.DockEnabled = Autodesk.AutoCAD.Windows.DockSides.Left | Autodesk.AutoCAD.Windows.DockSides.Right;
                _ps.KeepFocus = true; 

                var winUI = new GARTATRO.Module.Door.UI.DoorSettingWindow();
                _ps.AddVisual("参数控制面板", winUI);
            }
            _ps.Visible = true;
        }

        /// <summary>
        /// Stores the name of the picked reference's block definition in DoorParams. CreateHandle
        /// later inserts that definition on every door; this command draws nothing.
        /// </summary>
        [CommandMethod("SDH")]
        public void SetHandleStyle()
        {
            Document doc = AcAp.DocumentManager.MdiActiveDocument;
            if (doc == null) return;
            // Gives the main window focus before prompting. The command may be started while the
            // palette, which has KeepFocus set, still holds the input focus.
            AcAp.MainWindow.Focus(); 

            PromptEntityOptions peo = new PromptEntityOptions("\n选择拉手块: ");
            peo.SetRejectMessage("\n错误：所选对象不是块参照。");
            // The second argument is exactMatch, so only plain BlockReference objects pass, not
            // subclasses of it.
            peo.AddAllowedClass(typeof(BlockReference), true);
            
            PromptEntityResult per = doc.Editor.GetEntity(peo);
            
            if (per.Status != PromptStatus.OK) return;

            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                BlockReference br = (BlockReference)tr.GetObject(per.ObjectId, OpenMode.ForRead);
                // BlockReference.BlockTableRecord is the id of the definition the reference points
                // to; that record is opened only to read its name.
                BlockTableRecord btr = (BlockTableRecord)tr.GetObject(br.BlockTableRecord, OpenMode.ForRead);
                
                DoorParams.Instance.SelectedHandleBlockName = btr.Name;

                // The commit only ends a read-only transaction. The chosen name is kept in
                // DoorParams, not in the drawing.
                tr.Commit();
            }
        }

        /// <summary>
        /// Runs the whole door workflow under a document lock: template capture, mode choice,
        /// rectangle detection, the count jig and size checks. A final transaction then creates the
        /// layers, registers the XData application and draws every door. Any cancelled prompt or
        /// failed check returns early, before anything is written.
        /// </summary>
        [CommandMethod("MB")]
        public void DrawDoors()
        {
            Document doc = AcAp.DocumentManager.MdiActiveDocument;
            if (doc == null) return;
            AcAp.MainWindow.Focus();
            
            Editor ed = doc.Editor;
            Database db = doc.Database;

            // Locks the document so the command can write to the database even when it is started
            // while the modeless palette is in use. Every database step below runs inside this
            // lock.
            using (doc.LockDocument())
            {
                var selOpts = new PromptSelectionOptions { MessageForAdding = "\n[智能门板生成] 请框选【门板造型模板】(自动嗅探拉伸线，按空格跳过生成纯矩形): " };
                // Space or Esc returns a status other than OK. Template capture is then skipped
                // and the doors become plain rectangles.
                PromptSelectionResult selRes = ed.GetSelection(selOpts);
                
                // State from the previous run is reset first, so an empty or cancelled selection
                // really means that there is no template and no stretch line.
                _hasTemplate = false;
                _templateEntities.Clear();
                _vLines.Clear();
                _hLines.Clear();
                _useArbitraryStretch = false;

                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    if (selRes.Status == PromptStatus.OK)
                    {
                        // Turns true after the first entity whose extents can be read. Until then,
                        // extents are assigned; after that, they are grown.
                        bool isFirst = false;
                        foreach (var id in selRes.Value)
                        {
                            // Opened for read; a selected associative hatch is made
                            // non-associative on its clone.
                            Entity ent = tr.GetObject(id.ObjectId, OpenMode.ForRead) as Entity;
                            if (ent == null) continue;
                            
                            // 完全剔除标注类实体
                            if (ent is Dimension || ent is MLeader) continue;

                            // Every Line on the stretch-line layer becomes a stretch position and
                            // is kept out of the template. Other entity types on that layer fall
                            // through and are copied like any other geometry.
                            if (ent.Layer == GARTATRO.Common.LayerConstants.LayerDoorStretchLine)
                            {
                                if (ent is Line ln)
                                {
                                    // A line whose two ends differ by less than 1 in X counts as
                                    // vertical and stores its mean X; otherwise one whose ends
                                    // differ by less than 1 in Y stores its mean Y. E.g. (300,0)
                                    // to (300.4,800) adds 300.2 to _vLines. A slanted line is
                                    // dropped.
                                    if (Math.Abs(ln.StartPoint.X - ln.EndPoint.X) < 1.0) 
                                        _vLines.Add((ln.StartPoint.X + ln.EndPoint.X) / 2.0);
                                    else if (Math.Abs(ln.StartPoint.Y - ln.EndPoint.Y) < 1.0) 
                                        _hLines.Add((ln.StartPoint.Y + ln.EndPoint.Y) / 2.0);
                                    continue; 
                                }
                            }

                            // The clone stays outside the database, so it is not owned by the
                            // transaction. DrawDoors disposes it after all doors are drawn.
                            Entity tplClone = (Entity)ent.Clone();
                            // 解除填充图案的关联性
                            if (tplClone is Hatch hatchObj && hatchObj.Associative) 
                            {
                                hatchObj.Associative = false;
                            }
                            _templateEntities.Add(tplClone);
                            
                            // GeometricExtents can throw, for example for an entity without
                            // geometry. Such an entity stays in the template but does not widen
                            // the extents.
                            try {
                                if (!isFirst) { _templateExtents = ent.GeometricExtents; isFirst = true; }
                                else { _templateExtents.AddExtents(ent.GeometricExtents); }
                            } catch { }
                        }
                        if (isFirst) _hasTemplate = true;
                        
                        // Keeps the positions in ascending order. GetStretchOffset only counts the
                        // lines below a value, so the order does not change its result.
                        _vLines.Sort(); _hLines.Sort();
                        _useArbitraryStretch = _vLines.Count > 0 || _hLines.Count > 0;
                        // An axis without stretch lines stretches at the template's centre line.
                        if (_useArbitraryStretch && _hasTemplate && _vLines.Count == 0) _vLines.Add((_templateExtents.MinPoint.X + _templateExtents.MaxPoint.X) / 2.0);
                        if (_useArbitraryStretch && _hasTemplate && _hLines.Count == 0) _hLines.Add((_templateExtents.MinPoint.Y + _templateExtents.MaxPoint.Y) / 2.0);
                    }
                    // Nothing was written, so the commit only closes the transaction opened for
                    // reading.
                    tr.Commit();
                }

                // N finds the rectangle from a click inside an enclosed space; P takes it from two
                // corners. Pressing Enter accepts N.
                PromptKeywordOptions pko = new PromptKeywordOptions("\n请选择生成方式: ");
                pko.Keywords.Add("N", "N", "内空生成(N)");
                pko.Keywords.Add("P", "P", "两点生成(P)");
                pko.Keywords.Default = "N";
                pko.AppendKeywordsToMessage = true;
                PromptResult pkr = ed.GetKeywords(pko);
                if (pkr.Status != PromptStatus.OK) return;

                // Extreme sentinel values. The two-point branch overwrites them, and the scan
                // branch tightens them toward the click point.
                double min_x = double.MinValue, max_x = double.MaxValue;
                double min_y = double.MinValue, max_y = double.MaxValue;
                double base_z = 0;
                bool is2P_Opening = false;

                if (pkr.StringResult == "P")
                {
                    PromptPointOptions p1 = new PromptPointOptions("\n[两点生成] 请指定柜体起始点: ");
                    PromptPointResult r1 = ed.GetPoint(p1);
                    if (r1.Status != PromptStatus.OK) return;

                    PromptPointOptions p2 = new PromptPointOptions("\n[两点生成] 请指定对角点: ");
                    p2.BasePoint = r1.Value; p2.UseBasePoint = true;
                    PromptPointResult r2 = ed.GetPoint(p2);
                    if (r2.Status != PromptStatus.OK) return;

                    min_x = Math.Min(r1.Value.X, r2.Value.X);
                    max_x = Math.Max(r1.Value.X, r2.Value.X);
                    min_y = Math.Min(r1.Value.Y, r2.Value.Y);
                    max_y = Math.Max(r1.Value.Y, r2.Value.Y);
                    base_z = r1.Value.Z;
                    // True when the first corner lies to the right of the second, i.e. the
                    // rectangle was picked right to left. It flips the hinge side of a single door
                    // and changes the pattern used for odd counts below.
                    is2P_Opening = r1.Value.X > r2.Value.X; 
                }
                else
                {
                    PromptPointOptions pPt = new PromptPointOptions("\n请点击空间内部: ");
                    PromptPointResult rPt = ed.GetPoint(pPt);
                    if (rPt.Status != PromptStatus.OK) return;

                    Point3d pt = rPt.Value;
                    base_z = pt.Z;

                    using (Transaction tr = db.TransactionManager.StartTransaction())
                    {
                        // Boundaries are searched only within 2000 units of the click in each
                        // direction. Edges farther away are not found, and the command reports an
                        // incomplete boundary.
                        double scanSize = 2000.0; 
                        // Only lines and lightweight polylines can act as boundaries.
                        SelectionFilter filter = new SelectionFilter(new[] { new TypedValue((int)DxfCode.Start, "LINE,LWPOLYLINE") });
                        PromptSelectionResult psr = ed.SelectCrossingWindow(new Point3d(pt.X - scanSize, pt.Y - scanSize, 0), new Point3d(pt.X + scanSize, pt.Y + scanSize, 0), filter);
                        
                        if (psr.Status != PromptStatus.OK) { ed.WriteMessage("\n[提示] 未能找到周围的有效边界线。"); return; }
                        
                        bool foundTop = false, foundBottom = false, foundLeft = false, foundRight = false;
                        
                        List<Autodesk.AutoCAD.DatabaseServices.Entity> candidates = new List<Entity>();
                        foreach (SelectedObject selObj in psr.Value)
                        {
                            Entity ent = (Entity)tr.GetObject(selObj.ObjectId, OpenMode.ForRead);
                            // Polylines are exploded into separate segments so that each side is
                            // tested on its own extents. The extents of a closed outline around
                            // the click would span the point on both axes and never count as lying
                            // to one side.
                            if (ent is Polyline poly)
                            {
                                DBObjectCollection subClassicObjs = new DBObjectCollection();
                                poly.Explode(subClassicObjs);
                                foreach (DBObject dbObj in subClassicObjs)
                                {
                                    if (dbObj is Entity subEnt)
                                    {
                                        candidates.Add(subEnt);
                                    }
                                }
                            }
                            else
                            {
                                candidates.Add(ent);
                            }
                        }

                        foreach (Autodesk.AutoCAD.DatabaseServices.Entity ent in candidates)
                        {
                            Autodesk.AutoCAD.DatabaseServices.Extents3d ext = ent.GeometricExtents;

                            // A candidate whose Y range covers the click, with 0.1 tolerance, can
                            // bound the space on the left or right, and the nearest one on each
                            // side wins. E.g. with the click at X 500 and vertical edges at X 100,
                            // 300 and 900, min_x becomes 300 and max_x becomes 900.
                            if (ext.MinPoint.Y - 0.1 <= pt.Y && ext.MaxPoint.Y + 0.1 >= pt.Y)
                            {
                                // The ±999999 value replaces only the untouched sentinel in the
                                // first comparison; later candidates are compared with the edge
                                // already found.
                                if (ext.MaxPoint.X < pt.X) { min_x = Math.Max(min_x == double.MinValue ? -999999 : min_x, ext.MaxPoint.X); foundLeft = true; }
                                if (ext.MinPoint.X > pt.X) { max_x = Math.Min(max_x == double.MaxValue ? 999999 : max_x, ext.MinPoint.X); foundRight = true; }
                            }
                            // The same test on the other axis: candidates whose X range covers the
                            // click give the nearest bottom and top edges.
                            if (ext.MinPoint.X - 0.1 <= pt.X && ext.MaxPoint.X + 0.1 >= pt.X)
                            {
                                if (ext.MaxPoint.Y < pt.Y) { min_y = Math.Max(min_y == double.MinValue ? -999999 : min_y, ext.MaxPoint.Y); foundBottom = true; }
                                if (ext.MinPoint.Y > pt.Y) { max_y = Math.Min(max_y == double.MaxValue ? 999999 : max_y, ext.MinPoint.Y); foundTop = true; }
                            }
                        }

                        foreach (Autodesk.AutoCAD.DatabaseServices.Entity ent in candidates)
                        {
                            // Exploded segments were never added to the database, so their
                            // ObjectId is null and they are disposed here. Entities opened from
                            // the database are left to the transaction.
                            if (ent.ObjectId.IsNull) ent.Dispose();
                        }

                        // All four sides must be found. Otherwise the command stops, and the
                        // transaction, which was never committed, is aborted when it is disposed.
                        if (!foundLeft || !foundRight || !foundTop || !foundBottom)
                        {
                            ed.WriteMessage("\n[提示] 未能识别完整的封闭空间边界（缺少上下或左右边界）。");
                            return; 
                        }
                        tr.Commit();
                    }
                }

                // 默认值优先读取记忆数量
                int doorCount = DoorParams.Instance.DoorCount > 0 ? DoorParams.Instance.DoorCount : 1;
                // The gap is used between neighbouring doors, at both outer sides, and at the top
                // and bottom.
                double gap = DoorParams.Instance.Gap;

                // 使用支持 3D 预览的 DoorPreviewJig
                DoorPreviewJig jigInstance = new DoorPreviewJig(ed, min_x, max_x, min_y, max_y, gap, doorCount, base_z);
                
                // The jig is given the rectangle, gap, count and elevation for its preview. It is
                // registered only while Drag runs and is unregistered in finally, even when
                // dragging throws.
                jigInstance.Register();
                PromptResult jigResult;
                try { jigResult = ed.Drag(jigInstance); }
                finally { jigInstance.Unregister(); }

                // Cancelling the drag leaves the drawing and the remembered door count unchanged.
                if (jigResult.Status != PromptStatus.OK) return;

                // 获取拖拽后的数量，并保存到参数中以便下次打开时保留记忆
                doorCount = jigInstance.DoorCount;
                // The count picked in the jig is saved as the default for the next run.
                DoorParams.Instance.DoorCount = doorCount;

                double total_w = max_x - min_x;
                double total_h = max_y - min_y;

                double startX = min_x;
                double startY = min_y;
                // The width is what remains after doorCount + 1 gaps, split evenly. E.g. total_w
                // 1000, gap 2 and 2 doors give (1000 − 3×2) / 2 = 497. The doors then start at
                // min_x + 2 and min_x + 501, and the last ends 2 units short of max_x.
                double w = (total_w - (doorCount + 1) * gap) / doorCount;
                if (w <= 0) { ed.WriteMessage("\n错误：缝隙太大或格数过多，无法生成门板！"); return; }
                
                // E.g. a total_h of 1000 with a gap of 2 gives a door height of 996.
                double h = total_h - (2 * gap); // 门高计算：考虑上下预留缝隙 gap
                if (h <= 0) { ed.WriteMessage("\n错误：高度过小或上下缝隙太大，无法生成门板！"); return; }

                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    // Layers are created or reset before anything is drawn, because
                    // DrawIntegratedDoor looks up their ids by name.
                    EnsureLayersCreated(db, tr);
                    BlockTableRecord currentSpace = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite);

                    // 🔥 禁用系统自动添加矩形外边框
                    try { AcAp.SetSystemVariable("WIPEOUTFRAME", 0); } catch { }

                    // These optional DoorParams properties are read by name with defaults. A
                    // missing property yields false and 25 instead of an error.
                    bool isHLess = GetBoolProp(DoorParams.Instance, "IsHandleless", false);
                    double hGap = GetDoubleProp(DoorParams.Instance, "HandlelessGap", 25.0);
                    double actualH = h;
                    
                    if (isHLess)
                    {
                        // Only the top is trimmed: curY stays at startY + gap, so a handleless
                        // door is hGap shorter at its upper end.
                        actualH = h - hGap; // 免拉手高度扣除
                        // Returning here leaves the transaction uncommitted, so the layers created
                        // above are rolled back as well.
                        if (actualH <= 0) { ed.WriteMessage("\n错误：免拉手间距过大，无法生成门板！"); return; }
                    }

                    // 🔥 1️⃣ 初始化动态 RegApp
                    RegAppTable regTable = (RegAppTable)tr.GetObject(db.RegAppTableId, OpenMode.ForWrite);
                    // XData may only name a registered application, so LS_Door_Type is added to
                    // the RegApp table once, before any door is tagged.
                    if (!regTable.Has("LS_Door_Type"))
                    {
                        var appRec = new RegAppTableRecord { Name = "LS_Door_Type" };
                        regTable.Add(appRec);
                        tr.AddNewlyCreatedDBObject(appRec, true);
                    }

                    for (int i = 0; i < doorCount; i++)
                    {
                        // Each door starts one gap plus i steps of door width and gap from the
                        // left edge.
                        double curX = startX + gap + i * (w + gap);
                        double curY = startY + gap;
                        
                        // Picks the hinged side. One door is left-hinged unless it was picked
                        // right to left. Even counts alternate, starting with left. For odd counts
                        // picked left to right, 3 doors give L,R,R and 5 give L,R,L,R,R; picked
                        // right to left, 3 give L,L,R and 5 give L,L,R,L,R.
                        bool actualIsLeft;
                        if (doorCount == 1)
                            actualIsLeft = !is2P_Opening;
                        else if (doorCount % 2 == 0) // 偶数算法
                            actualIsLeft = (i % 2 == 0);
                        else // 奇数算法
                        {
                            if (is2P_Opening)
                                actualIsLeft = (i == 0 || i % 2 != 0); 
                            else
                                actualIsLeft = (i == doorCount - 1 && i > 0) ? ((i - 1) % 2 == 0) : (i % 2 == 0);
                        }
                        
                        // Every door is drawn inside this one transaction, so a failure before the
                        // commit leaves none of them in the drawing.
                        DrawIntegratedDoor(currentSpace, tr, db, curX, curY, w, actualH, actualIsLeft);
                    }
                    
                    tr.Commit();
                }
                
                // 🔥 2️⃣ 清理 _templateEntities 内存
                foreach (var ent in _templateEntities) ent.Dispose();
                // The clones are disposed and the list is cleared after drawing, because the next
                // run fills it again.
                _templateEntities.Clear();

                ed.Regen();
            }
        }

        /// <summary>
        /// Draws one door in the rectangle (x, y, w, h) into btr. The parts are an optional
        /// wipeout, then the stretched template or a tagged rectangle, then an optional opening
        /// line, handle and hinges. Every new id except the wipeout goes into combinedIds, so that
        /// draw order can bring the door to the front with the mask just beneath it. isHingeLeft
        /// decides the mirroring and which side the handle and opening line use.
        /// </summary>
        private void DrawIntegratedDoor(BlockTableRecord btr, Transaction tr, Database db, double x, double y, double w, double h, bool isHingeLeft)
        {
            ObjectId maskId = ObjectId.Null;
            ObjectIdCollection combinedIds = new ObjectIdCollection();

            // 获取所有需要的图层 ID
            LayerTable lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
            // The layer table indexer fails for a missing name. EnsureLayersCreated has already
            // created these layers in the same transaction.
            ObjectId maskLayerId = lt[GARTATRO.Common.LayerConstants.LayerDoorMask];
            ObjectId panelsLayerId = lt[GARTATRO.Common.LayerConstants.LayerPanels];
            ObjectId middleRailLayerId = lt[GARTATRO.Common.LayerConstants.LayerDoorMiddleRail];
            ObjectId openingLayerId = lt[GARTATRO.Common.LayerConstants.LayerDoorOpening];
            ObjectId handleLayerId = lt[GARTATRO.Common.LayerConstants.LayerHandle];

            // 1. 创建遮罩 (Wipeout)
            if (DoorParams.Instance.IsWipeoutEnabled)
            {
                // The last point repeats the first, so the wipeout boundary is closed.
                Point2dCollection maskPts = new Point2dCollection(new[] {
                    new Point2d(x, y), new Point2d(x+w, y), new Point2d(x+w, y+h), new Point2d(x, y+h), new Point2d(x, y)
                });
                Wipeout mask = new Wipeout();
                mask.SetFrom(maskPts, Vector3d.ZAxis);
                mask.SetDatabaseDefaults();
                mask.LayerId = maskLayerId;
                // In the AutoCAD colour index, 256 means ByLayer; the same value is used for every
                // part below.
                mask.ColorIndex = 256;
                maskId = btr.AppendEntity(mask);
                tr.AddNewlyCreatedDBObject(mask, true);
            }

            // 2. 克隆模板并变形
            if (_hasTemplate)
            {
                // Template size and centre come from its extents. dw and dh are how much wider and
                // taller the door is than the template, and are negative when the door is smaller.
                double tw = _templateExtents.MaxPoint.X - _templateExtents.MinPoint.X;
                double th = _templateExtents.MaxPoint.Y - _templateExtents.MinPoint.Y;
                double tcx = (_templateExtents.MinPoint.X + _templateExtents.MaxPoint.X) / 2.0;
                double tcy = (_templateExtents.MinPoint.Y + _templateExtents.MaxPoint.Y) / 2.0;

                double dw = w - tw; double dh = h - th;       
                double nCx = x + w / 2.0; double nCy = y + h / 2.0;           
                
                // The anchor is the centre of the template extents after stretching, so moving it
                // onto the door centre places the stretched copy. E.g. extents X 0..400, one
                // stretch line at X 200 and dw 100: the minimum stays 0, the maximum becomes 500,
                // and the anchor X is 250.
                double oldAnchorX = 0, oldAnchorY = 0;
                if (_useArbitraryStretch)
                {
                    Point3d origAnchor1 = CalculateNewPoint(_templateExtents.MinPoint, _vLines, _hLines, dw, dh);
                    Point3d origAnchor2 = CalculateNewPoint(_templateExtents.MaxPoint, _vLines, _hLines, dw, dh);
                    oldAnchorX = (origAnchor1.X + origAnchor2.X) / 2.0;
                    oldAnchorY = (origAnchor1.Y + origAnchor2.Y) / 2.0;
                }

                foreach (var templateEnt in _templateEntities)
                {
                    // Each door gets its own clone, so the stored template is never changed and
                    // can serve every door.
                    Entity newEnt = templateEnt.Clone() as Entity;
                    if (newEnt == null) continue;

                    if (_useArbitraryStretch)
                    {
                        // The stretch writes into newEnt and reads templateEnt only for hatch
                        // loops. The move then puts the stretched anchor on the door centre.
                        ApplyArbitraryStretch(templateEnt, newEnt, _vLines, _hLines, dw, dh);
                        Vector3d moveVec = new Vector3d((nCx - oldAnchorX), (nCy - oldAnchorY), 0.0);
                        newEnt.TransformBy(Matrix3d.Displacement(moveVec));
                    }
                    else
                    {
                        // Centre mode keeps the template centre fixed while stretching, so the
                        // move is simply from (tcx, tcy) to the door centre.
                        ApplyCenterStretch(templateEnt, newEnt, tcx, tcy, dw, dh);
                        Vector3d moveVec = new Vector3d((nCx - tcx), (nCy - tcy), 0.0);
                        newEnt.TransformBy(Matrix3d.Displacement(moveVec));
                    }

                    // Right-hinged doors are mirrored about the vertical line through the door
                    // centre. This is done after the move, so the door stays inside its rectangle.
                    if (!isHingeLeft)
                    {
                        Line3d mir = new Line3d(new Point3d(nCx, nCy, 0), new Point3d(nCx, nCy + 100, 0));
                        newEnt.TransformBy(Matrix3d.Mirroring(mir));
                    }

                    // Defaults are set first, then layer, colour and linetype are forced, so the
                    // template's own properties are not carried over.
                    newEnt.SetDatabaseDefaults();
                    // Entities from the middle-rail layer stay on the middle-rail layer, and
                    // everything else goes to the panels layer. The layer name is compared without
                    // regard to case.
                    if (templateEnt.Layer.Equals(GARTATRO.Common.LayerConstants.LayerDoorMiddleRail, StringComparison.OrdinalIgnoreCase))
                    {
                        newEnt.LayerId = middleRailLayerId;
                    }
                    else
                    {
                        newEnt.LayerId = panelsLayerId;
                    }
                    newEnt.ColorIndex = 256; 
                    newEnt.Linetype = "ByLayer";

                    // 🔥 保持外轮廓矩形 XData，供侦测系统识别
                    if (newEnt is Polyline poly && newEnt.LayerId == panelsLayerId && poly.Closed)
                    {
                        // Only a closed polyline on the panels layer whose area is within 5 of w ×
                        // h is tagged FRAME_DOOR; this is the outline that was stretched to the
                        // door size. E.g. w 497 and h 996 need an area within 5 of 495012.
                        if (Math.Abs(poly.Area - (w * h)) < 5.0) 
                        {
                            using (ResultBuffer rb = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "LS_Door_Type"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, "FRAME_DOOR")))
                            {
                                newEnt.XData = rb;
                            }
                        }
                    }

                    combinedIds.Add(btr.AppendEntity(newEnt));
                    tr.AddNewlyCreatedDBObject(newEnt, true);
                }
            }
            else
            {
                // 默认纯矩形兜底
                Polyline door = CreateRect(x, y, w, h);
                door.SetDatabaseDefaults();
                door.LayerId = panelsLayerId;
                door.ColorIndex = 256; 
                door.Linetype = "ByLayer";
                
                // A door drawn without a template is tagged NORMAL_DOOR, so doors of both kinds
                // carry LS_Door_Type XData.
                using (ResultBuffer rb = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, "LS_Door_Type"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, "NORMAL_DOOR")))
                {
                    door.XData = rb;
                }
                
                combinedIds.Add(btr.AppendEntity(door));
                tr.AddNewlyCreatedDBObject(door, true);
            }

            // 3. 创建开门线 (PolyLine)
            if (GetBoolProp(DoorParams.Instance, "IsDoorOpeningLineEnabled", true))
            {
                // The opening line is a V whose point lies at the middle of the hinged edge and
                // whose ends are the two corners on the handle side.
                Polyline openingLine = CreateOpeningLines(x, y, w, h, isHingeLeft); // 传递 isHingeLeft 参数
                openingLine.SetDatabaseDefaults();
                openingLine.LayerId = openingLayerId;
                openingLine.ColorIndex = 256;
                openingLine.Linetype = "ByLayer"; // 继承图层线型
                combinedIds.Add(btr.AppendEntity(openingLine));
                tr.AddNewlyCreatedDBObject(openingLine, true);
            }

            // 4. 创建拉手
            BlockReference handle = CreateHandle(db, tr, x, y, w, h, isHingeLeft);
            if (handle != null)
            {
                handle.SetDatabaseDefaults();
                handle.LayerId = handleLayerId;
                handle.ColorIndex = 256;
                handle.Linetype = "ByLayer";
                combinedIds.Add(btr.AppendEntity(handle));
                tr.AddNewlyCreatedDBObject(handle, true);
            }

            // --- 铰链 ---
            if (GetBoolProp(DoorParams.Instance, "IsHingeEnabled", false))
            {
                // Hinge distances default to 100 from the top and bottom. The 80.0 below is passed
                // to GenerateHinges as a fixed value.
                double hTop = GetDoubleProp(DoorParams.Instance, "HingeDistTop", 100.0);
                double hBot = GetDoubleProp(DoorParams.Instance, "HingeDistBottom", 100.0);

                var hIds = HingeGenerator.GenerateHinges(
                    btr, tr, db, x, y, w, h, isHingeLeft, hTop, hBot, 80.0);

                // Hinge ids join combinedIds so that draw order treats them like the rest of the
                // door.
                foreach (ObjectId hid in hIds) combinedIds.Add(hid);
            }

            // 绘图次序
            if (btr.DrawOrderTableId != ObjectId.Null) 
            {
                var dot = (DrawOrderTable)tr.GetObject(btr.DrawOrderTableId, OpenMode.ForWrite);
                ObjectIdCollection toTop = new ObjectIdCollection();
                if (!maskId.IsNull) toTop.Add(maskId);
                foreach (ObjectId id in combinedIds) toTop.Add(id);
                
                if (toTop.Count > 0) {
                    // Everything is moved to the top first. The mask is then placed just below the
                    // first door entity, so it hides older geometry behind the door while staying
                    // under the door's own lines.
                    dot.MoveToTop(toTop);
                    if (!maskId.IsNull) dot.MoveBelow(new ObjectIdCollection { maskId }, combinedIds[0]); 
                }
            }
        }

        /// <summary>
        /// Stretches a clone about the template centre. A coordinate more than 0.1 below the centre
        /// moves by −dw/2 or −dh/2, one more than 0.1 above moves by +dw/2 or +dh/2, and one within
        /// 0.1 stays put. Types other than polyline, line, circle, arc and hatch are left
        /// unchanged. E.g. template X 0..400 (cx 200) and a door 500 wide: dw 100, so X 0 becomes
        /// −50 and X 400 becomes 450, a width of 500.
        /// </summary>
        private void ApplyCenterStretch(Entity origEnt, Entity ent, double cx, double cy, double dw, double dh)
        {
            if (ent is Polyline poly)
            {
                for (int i = 0; i < poly.NumberOfVertices; i++)
                {
                    Point2d pt = poly.GetPoint2dAt(i);
                    double nx = pt.X, ny = pt.Y;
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
                // Only the centre of a circle moves; its radius is kept.
                circ.Center = StretchPoint(circ.Center, cx, cy, dw, dh);
            }
            else if (ent is Arc arc)
            {
                try {
                    // An arc is rebuilt through its stretched start, middle and end points, and
                    // its angles are recomputed from the new centre. If the construction throws,
                    // the arc stays as it was cloned.
                    Point3d sp = StretchPoint(arc.StartPoint, cx, cy, dw, dh);
                    Point3d mp = StretchPoint(arc.GetPointAtParameter((arc.StartParam + arc.EndParam) / 2.0), cx, cy, dw, dh);
                    Point3d ep = StretchPoint(arc.EndPoint, cx, cy, dw, dh);
                    CircularArc3d ca = new CircularArc3d(sp, mp, ep);
                    arc.Center = ca.Center;
                    arc.Radius = ca.Radius;
                    var v1 = sp - ca.Center; var v2 = ep - ca.Center;
                    arc.StartAngle = Math.Atan2(v1.Y, v1.X);
                    arc.EndAngle = Math.Atan2(v2.Y, v2.X);
                } catch {}
            }
            else if (ent is Hatch hatchEnt && origEnt is Hatch origHatch)
            {
                 // The loops are rebuilt from the template hatch, not from the clone.
                 ProcessHatchStretchPreview(hatchEnt, origHatch, cx, cy, dw, dh);
            }
        }

        /// <summary>
        /// Applies the centre rule to a 3D point; Z passes through unchanged.
        /// </summary>
        private Point3d StretchPoint(Point3d pt, double cx, double cy, double dw, double dh)
        {
            double nx = pt.X, ny = pt.Y;
            if (pt.X < cx - 0.1) nx -= dw / 2.0; else if (pt.X > cx + 0.1) nx += dw / 2.0;
            if (pt.Y < cy - 0.1) ny -= dh / 2.0; else if (pt.Y > cy + 0.1) ny += dh / 2.0;
            return new Point3d(nx, ny, pt.Z);
        }

        /// <summary>
        /// The same rule for 2D points, used for hatch loop vertices and edges.
        /// </summary>
        private Point2d StretchPoint2d(Point2d pt, double cx, double cy, double dw, double dh)
        {
            double nx = pt.X, ny = pt.Y;
            if (pt.X < cx - 0.1) nx -= dw / 2.0; else if (pt.X > cx + 0.1) nx += dw / 2.0;
            if (pt.Y < cy - 0.1) ny -= dh / 2.0; else if (pt.Y > cy + 0.1) ny += dh / 2.0;
            return new Point2d(nx, ny);
        }

        /// <summary>
        /// Handles the same entity types as ApplyCenterStretch, but shifts each coordinate by
        /// GetStretchOffset. Geometry below or left of every stretch line stays where it is, and
        /// geometry beyond the lines moves.
        /// </summary>
        private void ApplyArbitraryStretch(Entity origEnt, Entity ent, List<double> vLines, List<double> hLines, double dw, double dh)
        {
            if (ent is Polyline poly)
            {
                for (int i = 0; i < poly.NumberOfVertices; i++)
                {
                    poly.SetPointAt(i, CalculateNewPoint(poly.GetPoint2dAt(i), vLines, hLines, dw, dh));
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
                    Point3d sp = CalculateNewPoint(arc.StartPoint, vLines, hLines, dw, dh);
                    Point3d mp = CalculateNewPoint(arc.GetPointAtParameter((arc.StartParam + arc.EndParam) / 2.0), vLines, hLines, dw, dh);
                    Point3d ep = CalculateNewPoint(arc.EndPoint, vLines, hLines, dw, dh);
                    CircularArc3d ca = new CircularArc3d(sp, mp, ep);
                    arc.Center = ca.Center;
                    arc.Radius = ca.Radius;
                    var v1 = sp - ca.Center; var v2 = ep - ca.Center;
                    arc.StartAngle = Math.Atan2(v1.Y, v1.X);
                    arc.EndAngle = Math.Atan2(v2.Y, v2.X);
                } catch {}
            }
            else if (ent is Hatch hatchEnt && origEnt is Hatch origHatch)
            {
                 ProcessHatchArbitraryStretch(hatchEnt, origHatch, vLines, hLines, dw, dh);
            }
        }

        /// <summary>
        /// X is shifted by the vertical lines and Y by the horizontal lines; the two axes do not
        /// affect each other.
        /// </summary>
        private Point3d CalculateNewPoint(Point3d pt, List<double> vLines, List<double> hLines, double dw, double dh)
        {
            return new Point3d(
                pt.X + GetStretchOffset(pt.X, vLines, dw),
                pt.Y + GetStretchOffset(pt.Y, hLines, dh),
                pt.Z
            );
        }

        /// <summary>
        /// 2D overload, used for polyline vertices and hatch geometry.
        /// </summary>
        private Point2d CalculateNewPoint(Point2d pt, List<double> vLines, List<double> hLines, double dw, double dh)
        {
            return new Point2d(
                pt.X + GetStretchOffset(pt.X, vLines, dw),
                pt.Y + GetStretchOffset(pt.Y, hLines, dh)
            );
        }

        /// <summary>
        /// Returns the shift for one coordinate: totalDelta is split evenly across the lines, and
        /// the value gets one share for each line it lies beyond. E.g. lines at 100 and 300 with
        /// totalDelta 60 give 30 per line, so 50 gets 0, 200 gets 30 and 350 gets 60.
        /// </summary>
        private double GetStretchOffset(double val, List<double> lines, double totalDelta)
        {
            // With no lines there is no shift, which also avoids dividing by zero.
            if (lines.Count == 0) return 0;
            int shiftCount = 0;
            double shiftPerLine = totalDelta / lines.Count;
            foreach (var scanline in lines)
            {
                // The value must exceed the line by more than 0.1, so points on a stretch line do
                // not move.
                if (val > scanline + 0.1) shiftCount++;
            }
            return shiftCount * shiftPerLine;
        }

        /// <summary>
        /// Replaces every loop of the cloned hatch with loops read from origHatch and stretched.
        /// Polyline loops move vertex by vertex and keep their bulges. In curve loops, line edges
        /// move both ends, while circular and elliptical arcs move only their centre and keep their
        /// radii and angles. Exceptions are swallowed.
        /// </summary>
        private void ProcessHatchArbitraryStretch(Hatch hatch, Hatch origHatch, List<double> vLines, List<double> hLines, double dw, double dh)
        {
            try
            {
                hatch.Associative = false;
                int loops = origHatch.NumberOfLoops;
                
                // All new loops are built before any is removed, so a failure while reading leaves
                // the clone's loops untouched.
                var loopData = new List<Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>>();
                var curveData = new List<Tuple<HatchLoopTypes, Curve2dCollection, IntegerCollection>>();

                for (int i = 0; i < loops; i++)
                {
                    HatchLoop hLoop = origHatch.GetLoopAt(i);
                    // Polyline loops are rebuilt from their vertices; loops stored as curves
                    // are rebuilt edge by edge.
                    if (hLoop.IsPolyline)
                    {
                        Point2dCollection pts = new Point2dCollection();
                        DoubleCollection bulges = new DoubleCollection();
                        foreach (BulgeVertex v in hLoop.Polyline)
                        {
                            pts.Add(CalculateNewPoint(v.Vertex, vLines, hLines, dw, dh));
                            bulges.Add(v.Bulge);
                        }
                        // The Derived flag is cleared because the loop is appended again as
                        // explicit geometry.
                        loopData.Add(new Tuple<HatchLoopTypes, Point2dCollection, DoubleCollection>(hLoop.LoopType & ~HatchLoopTypes.Derived, pts, bulges));
                    }
                    else if (hLoop.Curves != null)
                    {
                        Curve2dCollection newCurves = new Curve2dCollection();
                        IntegerCollection edgeTypes = new IntegerCollection();
                        foreach (Curve2d crv in hLoop.Curves)
                        {
                            if (crv is LineSegment2d seg)
                            {
                                newCurves.Add(new LineSegment2d(CalculateNewPoint(seg.StartPoint, vLines, hLines, dw, dh), CalculateNewPoint(seg.EndPoint, vLines, hLines, dw, dh)));
                                // One edge-type code is recorded for each curve and passed to
                                // AppendLoop with the curves.
                                edgeTypes.Add(1);
                            }
                            else if (crv is CircularArc2d ca)
                            {
                                newCurves.Add(new CircularArc2d(CalculateNewPoint(ca.Center, vLines, hLines, dw, dh), ca.Radius, ca.StartAngle, ca.EndAngle, ca.ReferenceVector, ca.IsClockWise));
                                edgeTypes.Add(2);
                            }
                            else if (crv is EllipticalArc2d ea)
                            {
                                newCurves.Add(new EllipticalArc2d(CalculateNewPoint(ea.Center, vLines, hLines, dw, dh), ea.MajorAxis, ea.MinorAxis, ea.MajorRadius, ea.MinorRadius, ea.StartAngle, ea.EndAngle));
                                edgeTypes.Add(3);
                            }
                            else { newCurves.Add((Curve2d)crv.Clone()); edgeTypes.Add(4); }
                        }
                        curveData.Add(Tuple.Create(hLoop.LoopType & ~HatchLoopTypes.Derived, newCurves, edgeTypes));
                    }
                }

                // Loops are removed from the last index down, so the indices still to be removed
                // stay valid.
                for (int i = hatch.NumberOfLoops - 1; i >= 0; i--)
                {
                    hatch.RemoveLoopAt(i);
                }

                // Polyline loops are appended before curve loops, so a hatch that mixes both kinds
                // can end up with a loop order that differs from origHatch.
                foreach (var data in loopData)
                {
                    hatch.AppendLoop(data.Item1, data.Item2, data.Item3);
                }
                foreach (var data in curveData)
                {
                    hatch.AppendLoop(data.Item1, data.Item2, data.Item3);
                }

                if (hatch.NumberOfLoops > 0)
                {
                    // EvaluateHatch(true) regenerates the fill for the new boundaries. It is
                    // skipped when no loop was rebuilt.
                    hatch.EvaluateHatch(true);
                }
            }
            catch { }
        }

        /// <summary>
        /// Centre-rule counterpart of ProcessHatchArbitraryStretch. It also sets the Polyline loop
        /// flag for vertex loops, clears it for curve loops, and drops any loop whose curve
        /// collection is null or empty.
        /// </summary>
        private void ProcessHatchStretchPreview(Autodesk.AutoCAD.DatabaseServices.Hatch hatch, Autodesk.AutoCAD.DatabaseServices.Hatch origHatch, double cx, double cy, double dw, double dh)
        {
            try 
            {
                hatch.Associative = false;
                int loops = origHatch.NumberOfLoops;
                
                var newLoopData = new System.Collections.Generic.List<Tuple<Autodesk.AutoCAD.DatabaseServices.HatchLoopTypes, Autodesk.AutoCAD.Geometry.Point2dCollection, Autodesk.AutoCAD.Geometry.DoubleCollection>>();
                var newBoundaryLoops = new System.Collections.Generic.List<Tuple<Autodesk.AutoCAD.DatabaseServices.HatchLoopTypes, Autodesk.AutoCAD.Geometry.Curve2dCollection, Autodesk.AutoCAD.Geometry.IntegerCollection>>();

                for (int i = 0; i < loops; i++) 
                {
                    Autodesk.AutoCAD.DatabaseServices.HatchLoop hLoop = origHatch.GetLoopAt(i);
                    Autodesk.AutoCAD.DatabaseServices.HatchLoopTypes typeFlags = hLoop.LoopType;
                    
                    // 去除派生标志
                    typeFlags &= ~Autodesk.AutoCAD.DatabaseServices.HatchLoopTypes.Derived;

                    if (hLoop.IsPolyline) 
                    {
                        // The Polyline flag is set because this loop is appended as vertices and
                        // bulges.
                        typeFlags |= Autodesk.AutoCAD.DatabaseServices.HatchLoopTypes.Polyline;
                        
                        Autodesk.AutoCAD.Geometry.Point2dCollection pts = new Autodesk.AutoCAD.Geometry.Point2dCollection();
                        Autodesk.AutoCAD.Geometry.DoubleCollection bulges = new Autodesk.AutoCAD.Geometry.DoubleCollection();
                        
                        foreach (BulgeVertex v in hLoop.Polyline)
                        {
                            pts.Add(StretchPoint2d(v.Vertex, cx, cy, dw, dh));
                            bulges.Add(v.Bulge);
                        }
                        newLoopData.Add(Tuple.Create(typeFlags, pts, bulges));
                    } 
                    else 
                    {
                        // 传入的是边界曲线集合，必须去除 Polyline 标志
                        typeFlags &= ~Autodesk.AutoCAD.DatabaseServices.HatchLoopTypes.Polyline;
                        
                        Autodesk.AutoCAD.Geometry.Curve2dCollection curves = hLoop.Curves;
                        // A loop with no curves produces nothing, so it is missing from the
                        // rebuilt hatch.
                        if (curves != null && curves.Count > 0)
                        {
                            Autodesk.AutoCAD.Geometry.Curve2dCollection newCurves = new Autodesk.AutoCAD.Geometry.Curve2dCollection();
                            Autodesk.AutoCAD.Geometry.IntegerCollection edgeTypes = new Autodesk.AutoCAD.Geometry.IntegerCollection();
                            
                            foreach (Autodesk.AutoCAD.Geometry.Curve2d crv in curves)
                            {
                                if (crv is Autodesk.AutoCAD.Geometry.LineSegment2d lineSeg) 
                                {
                                    newCurves.Add(new Autodesk.AutoCAD.Geometry.LineSegment2d(StretchPoint2d(lineSeg.StartPoint, cx, cy, dw, dh), StretchPoint2d(lineSeg.EndPoint, cx, cy, dw, dh))); 
                                    edgeTypes.Add(1); // Line types -> 1
                                }
                                else if (crv is Autodesk.AutoCAD.Geometry.CircularArc2d ca) 
                                {
                                    Autodesk.AutoCAD.Geometry.Point2d newCenter = StretchPoint2d(ca.Center, cx, cy, dw, dh);
                                    newCurves.Add(new Autodesk.AutoCAD.Geometry.CircularArc2d(newCenter, ca.Radius, ca.StartAngle, ca.EndAngle, ca.ReferenceVector, ca.IsClockWise)); 
                                    edgeTypes.Add(2); // Circular Arc types -> 2
                                }
                                else if (crv is Autodesk.AutoCAD.Geometry.EllipticalArc2d ea) 
                                {
                                    Autodesk.AutoCAD.Geometry.Point2d newCenter = StretchPoint2d(ea.Center, cx, cy, dw, dh);
                                    newCurves.Add(new Autodesk.AutoCAD.Geometry.EllipticalArc2d(newCenter, ea.MajorAxis, ea.MinorAxis, ea.MajorRadius, ea.MinorRadius, ea.StartAngle, ea.EndAngle)); 
                                    edgeTypes.Add(3); // Elliptical Arc types -> 3
                                }
                                else { newCurves.Add((Autodesk.AutoCAD.Geometry.Curve2d)crv.Clone()); edgeTypes.Add(4); }
                            }
                            newBoundaryLoops.Add(new Tuple<Autodesk.AutoCAD.DatabaseServices.HatchLoopTypes, Autodesk.AutoCAD.Geometry.Curve2dCollection, Autodesk.AutoCAD.Geometry.IntegerCollection>(typeFlags, newCurves, edgeTypes));
                        }
                    }
                }

                // Loops are removed in reverse index order, as in the stretch-line version.
                for (int i = hatch.NumberOfLoops - 1; i >= 0; i--) { hatch.RemoveLoopAt(i); }

                foreach (var data in newLoopData) hatch.AppendLoop(data.Item1, data.Item2, data.Item3);
                foreach (var data in newBoundaryLoops) hatch.AppendLoop(data.Item1, data.Item2, data.Item3);

                // The hatch is evaluated only when at least one loop was appended.
                if (hatch.NumberOfLoops > 0) hatch.EvaluateHatch(true);
            } catch { }
        }

        /// <summary>
        /// Creates or resets the layers the doors use. The panels layer colour comes from
        /// PanelColorIndex when it lies between 1 and 256 and is 6 otherwise; e.g. a value of 300
        /// is ignored.
        /// </summary>
        private void EnsureLayersCreated(Database db, Transaction tr)
        {
            short panelColorIndex = 6;
            try
            {
                int pIdx = (int)GetDoubleProp(DoorParams.Instance, "PanelColorIndex", 6.0);
                if (pIdx > 0 && pIdx <= 256) panelColorIndex = (short)pIdx;
            }
            catch { }

            GetOrCreateLayerId(db, tr, GARTATRO.Common.LayerConstants.LayerPanels, panelColorIndex, "Continuous"); 
            GetOrCreateLayerId(db, tr, GARTATRO.Common.LayerConstants.LayerDoorOpening, 8, "HIDDEN");
            GetOrCreateLayerId(db, tr, GARTATRO.Common.LayerConstants.LayerDoorStretchLine, 3, "HIDDEN");  
            GetOrCreateLayerId(db, tr, GARTATRO.Common.LayerConstants.LayerDoorMask, 7, "Continuous");     
            GetOrCreateLayerId(db, tr, GARTATRO.Common.LayerConstants.LayerHardware, 252, "Continuous");   
            GetOrCreateLayerId(db, tr, GARTATRO.Common.LayerConstants.LayerHandle, 252, "Continuous");     
            GetOrCreateLayerId(db, tr, GARTATRO.Common.LayerConstants.LayerDoorMiddleRail, 6, "Continuous");
        }
        
        /// <summary>
        /// Returns the id of the named layer and creates the layer when it is missing. An existing
        /// layer is opened for write, its colour and linetype are overwritten, and it is unlocked
        /// and turned on, so every run resets these settings.
        /// </summary>
        private ObjectId GetOrCreateLayerId(Database db, Transaction tr, string layerName, short colorIdx, string linetype)
        {
            LayerTable lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
            LayerTableRecord ltr;
            if (!lt.Has(layerName))
            {
                // The table is upgraded to write only when a record has to be added.
                if (!lt.IsWriteEnabled) lt.UpgradeOpen(); 
                ltr = new LayerTableRecord { Name = layerName };
                lt.Add(ltr); 
                tr.AddNewlyCreatedDBObject(ltr, true);
            }
            else { ltr = (LayerTableRecord)tr.GetObject(lt[layerName], OpenMode.ForWrite); }

            ltr.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, colorIdx);
            // Continuous needs no loading. Other linetypes are loaded from acad.lin and, if that
            // throws, from acadiso.lin.
            if (linetype != "Continuous")
            {
                LinetypeTable encerarTable = (LinetypeTable)tr.GetObject(db.LinetypeTableId, OpenMode.ForRead);
                if (!encerarTable.Has(linetype)) { 
                    try { db.LoadLineTypeFile(linetype, "acad.lin"); } 
                    catch { try { db.LoadLineTypeFile(linetype, "acadiso.lin"); } catch {} }
                }
                // Checked again, because both loads may have failed silently. The layer then keeps
                // its current linetype.
                if (encerarTable.Has(linetype)) ltr.LinetypeObjectId = encerarTable[linetype];
            }
            // Unlocked and turned on so the new doors on this layer are editable and visible.
            if (ltr.IsLocked) ltr.IsLocked = false; 
            if (ltr.IsOff) ltr.IsOff = false;
            return ltr.ObjectId;
        }

        /// <summary>
        /// Builds an open three-point polyline from the two corners on the handle side to the
        /// middle of the hinged edge. E.g. for a left-hinged door at (0,0) of size 500×1000, the
        /// points are (500,0), (0,500) and (500,1000).
        /// </summary>
        private Polyline CreateOpeningLines(double x, double y, double w, double h, bool isHingeLeft)
        {
            Polyline pl = new Polyline();
            if (isHingeLeft) {
                pl.AddVertexAt(0, new Point2d(x + w, y), 0, 0, 0);
                pl.AddVertexAt(1, new Point2d(x, y + h / 2.0), 0, 0, 0);
                pl.AddVertexAt(2, new Point2d(x + w, y + h), 0, 0, 0);
            } else {
                pl.AddVertexAt(0, new Point2d(x, y), 0, 0, 0);
                pl.AddVertexAt(1, new Point2d(x + w, y + h / 2.0), 0, 0, 0);
                pl.AddVertexAt(2, new Point2d(x, y + h), 0, 0, 0);
            }
            pl.Closed = false; 
            return pl;
        }

        /// <summary>
        /// Returns a block reference that is not yet appended, or null. Null comes back when the
        /// door is handleless, when HandleType equals the value tested below, or when the stored
        /// block name is empty or not in the block table.
        /// </summary>
        private BlockReference CreateHandle(Database db, Transaction tr, double x, double y, double w, double h, bool isHingeLeft)
        {
            if (GetBoolProp(DoorParams.Instance, "IsHandleless", false)) return null;

            string hType = DoorParams.Instance.HandleType;
            if (hType == "无") return null;

            string hName = DoorParams.Instance.SelectedHandleBlockName;
            BlockTable bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);

            if (string.IsNullOrEmpty(hName) || !bt.Has(hName)) return null;

            BlockReference br = new BlockReference(new Point3d(0, 0, 0), bt[hName]);
            double distBottom = GetDoubleProp(DoorParams.Instance, "HandleDistBottom", 150.0);
            double distTop = GetDoubleProp(DoorParams.Instance, "HandleDistTop", 150.0);
            double distEdge = GetDoubleProp(DoorParams.Instance, "HandleDistEdge", 25.0);
            double handleRot = GetDoubleProp(DoorParams.Instance, "HandleRotation", 0.0);
            // HandlePos picks the height: one value measures distBottom up from the bottom,
            // another measures distTop down from the top, and any other value centres the handle.
            // E.g. y 0, h 996 and distTop 150 give an hY of 846.
            double hY = DoorParams.Instance.HandlePos == "下" ? y + distBottom : (DoorParams.Instance.HandlePos == "上" ? y + h - distTop : y + h / 2.0);
            // The handle sits distEdge inside the edge opposite the hinge.
            double hX = isHingeLeft ? (x + w - distEdge) : (x + distEdge);

            br.Position = new Point3d(hX, hY, 0);

            // 图块旋转角度计算
            double rotRad = handleRot * Math.PI / 180.0;
            // Rotation is in radians. Right-hinged doors turn the block a further half turn, so it
            // faces the other way.
            if (!isHingeLeft) {
                br.Rotation = Math.PI + rotRad;
            } else {
                br.Rotation = rotRad;
            }
            
            return br;
        }

        /// <summary>
        /// Closed rectangle with its vertices counter-clockwise from the lower-left corner; its
        /// area is exactly w × h, which is what the FRAME_DOOR area check compares against.
        /// </summary>
        private Polyline CreateRect(double x, double y, double w, double h) {
            Polyline pl = new Polyline();
            pl.AddVertexAt(0, new Point2d(x, y), 0, 0, 0);
            pl.AddVertexAt(1, new Point2d(x + w, y), 0, 0, 0);
            pl.AddVertexAt(2, new Point2d(x + w, y + h), 0, 0, 0);
            pl.AddVertexAt(3, new Point2d(x, y + h), 0, 0, 0);
            pl.Closed = true;
            return pl;
        }

        /// <summary>
        /// Reads a public instance property by name through reflection. A missing property or a
        /// failed conversion returns defaultVal, and a null value converts to 0.
        /// </summary>
        private double GetDoubleProp(object obj, string propName, double defaultVal)
        {
            try {
                var prop = obj.GetType().GetProperty(propName, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public);
                if (prop != null) return Convert.ToDouble(prop.GetValue(obj));
            } catch {} return defaultVal;
        }

        /// <summary>
        /// Same lookup for booleans; a null value converts to false.
        /// </summary>
        private bool GetBoolProp(object obj, string propName, bool defaultVal)
        {
            try {
                var prop = obj.GetType().GetProperty(propName, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public);
                if (prop != null) return Convert.ToBoolean(prop.GetValue(obj));
            } catch {} return defaultVal;
        }
    }
}

using System;
using System.Linq;
using AcStandIn;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using GARTATRO.Common;
using GARTATRO.Module.Cabinet.Models;
using Suite.Tests.Door;
using Xunit;

namespace Suite.Tests.Cabinet
{
    [Collection("acad")]
    public class CabinetTests
    {
        public CabinetTests()
        {
            DrawKit.Fresh();
            var c = CabinetParams.Instance;
            c.W = 600; c.H = 720; c.D = 560; c.SideThick = 18; c.KickH = 100; c.TopH = 50;
            c.TopRetract = 0; c.TopBackRetract = 0; c.BotRetract = 0; c.BotBackRetract = 0;
            c.BackRetract = 20; c.BackThk = 9; c.BackLeftEx = 0; c.BackRightEx = 0; c.BackUpEx = 10; c.BackDownEx = 10;
            c.IsSideViewEnabled = false; c.IsTopViewEnabled = false;
        }

        [Fact]
        public void DG_draws_the_front_view_between_the_sides_and_tags_one_cabinet()
        {
            AcadHost.Run("DG\n0,0\n");

            var parts = CabKit.Outlines(LayerConstants.LayerStructure).OrderBy(o => o.box.x).ThenBy(o => o.box.y).ToList();
            Assert.Equal(new[] { (0.0, 0.0, 18.0, 720.0), (18, 0, 564, 100), (18, 100, 564, 18), (18, 652, 564, 18), (18, 670, 564, 50), (582, 0, 18, 720) },
                parts.Select(p => p.box).ToArray());
            // Sides and boards run the full depth back; kick and top rail are one board thick.
            Assert.Equal(new[] { -560.0, -18, -560, -560, -18, -560 }, parts.Select(p => p.thick).ToArray());

            var label = Assert.Single(CabKit.Labels());
            Assert.Equal("宽600高720深560板厚18", label.text);
            Assert.Equal("CABINET_BOM_DATA", label.vals[0]);
            Assert.Equal(new[] { 600.0, 720, 560, 18, 100, 50, 9 }, Enumerable.Range(1, 7).Select(i => CabKit.Num(label.vals, i)).ToArray());
            var ids = DrawKit.Each<Polyline, object>(p => CabKit.XData(p, "CabinetApp_ID")?[0]).Distinct().ToList();
            Assert.Equal(new object[] { label.id }, ids);
        }

        [Fact]
        public void Parameter_changes_are_saved_and_read_back_through_the_config_manager()
        {
            CabinetParams.Instance.W = 812;
            var fresh = new CabinetParams();
            GARTATRO.Module.Cabinet.Drawings.CabinetConfigManager.LoadConfig(fresh);
            Assert.Equal(812, fresh.W);
            Assert.Equal(720, fresh.H);
            Assert.False(fresh.IsLoading);
        }

        [Fact]
        public void Side_view_back_panel_spans_bottom_to_top_board_plus_extensions()
        {
            CabinetParams.Instance.IsSideViewEnabled = true;
            AcadHost.Run("DG\n0,0\n");

            var dashed = CabKit.Outlines(LayerConstants.LayerCabinetDashed).Select(o => o.box).ToList();
            // Side view 400 right of the cabinet; the back stands BackRetract in from its back edge:
            // (720 - 50 - 18) - (100 + 18) + 10 + 10 high, from 100 + 18 - 10.
            Assert.Contains((1020.0, 108.0, 9.0, 554.0), dashed);
            // Top and bottom boards run the depth less their retracts (none here).
            Assert.Contains((1000.0, 652.0, 560.0, 18.0), dashed);
            Assert.Contains((1000.0, 100.0, 560.0, 18.0), dashed);
        }

        [Fact]
        public void ZJG_draws_an_L_cabinet_with_one_corner_label()
        {
            var p = CornerCabinetParams.Instance;
            p.ResetToDefault();
            p.IsTopViewEnabled = false; p.IsSideViewEnabled = false;
            AcadHost.Run("ZJG\n0,0\n");

            var label = Assert.Single(CabKit.Labels());
            Assert.Equal("CORNER_CABINET_BOM", label.vals[0]);
            Assert.Equal(new[] { p.W, p.H, p.D, p.BoardThk, p.InnerW, p.InnerD }, Enumerable.Range(1, 6).Select(i => CabKit.Num(label.vals, i)).ToArray());
            Assert.Equal(1, Convert.ToInt32(label.vals[13]));
            // A left corner grows to +X: the sides stand at 0 and W - T.
            var solid = CabKit.Outlines(LayerConstants.LayerStructure).Select(o => o.box).ToList();
            Assert.Contains((0.0, 0.0, p.BoardThk, p.H), solid);
            Assert.Contains((p.W - p.BoardThk, 0.0, p.BoardThk, p.H), solid);
        }

        [Fact]
        public void ZJG_centres_the_middle_shelf_between_the_boards_in_front_and_side_views()
        {
            var p = CornerCabinetParams.Instance;
            p.ResetToDefault();
            p.IsTopViewEnabled = false; p.IsSideViewEnabled = true;
            AcadHost.Run("ZJG\n0,0\n");

            // Clear gap from KickH + T up to H - TopH - T; the shelf's centre is the gap's centre.
            double shelfY = (p.KickH + p.BoardThk + p.H - p.TopH - p.BoardThk) / 2.0 - p.BoardThk / 2.0;
            var solid = CabKit.Outlines(LayerConstants.LayerStructure).Select(o => o.box).ToList();
            Assert.Contains((p.InnerW, shelfY, p.W - p.InnerW - p.BoardThk, p.BoardThk), solid);
            var dashed = CabKit.Outlines(LayerConstants.LayerCabinetDashed).Select(o => o.box).ToList();
            Assert.Contains(dashed, b => b.y == shelfY && b.w == p.D - p.BackRetract - p.BackThk && b.h == p.BoardThk);
            p.ResetToDefault();
        }

        [Fact]
        public void ZG_sides_stop_one_board_below_the_top_which_overhangs()
        {
            var p = DeskParams.Instance;
            p.ResetToDefault();
            p.W = 1200; p.H = 750; p.D = 600; p.SideThick = 18; p.TopLeftEx = 20; p.TopRightEx = 30; p.HasFrontKick = true;
            p.IsSideViewEnabled = false; p.IsTopViewEnabled = false;
            AcadHost.Run("ZG\n0,0\n");

            var solid = CabKit.Outlines(LayerConstants.LayerStructure).Select(o => o.box).ToList();
            Assert.Contains((0.0, 0.0, 18.0, 732.0), solid);
            Assert.Contains((1182.0, 0.0, 18.0, 732.0), solid);
            Assert.Contains((-20.0, 732.0, 1250.0, 18.0), solid);
            var label = Assert.Single(CabKit.Labels());
            Assert.Equal("DESK_CABINET_BOM", label.vals[0]);
            Assert.Equal(new[] { 1200.0, 750, 600, 18 }, Enumerable.Range(1, 4).Select(i => CabKit.Num(label.vals, i)).ToArray());
        }

        [Fact]
        public void CTH_two_point_opening_gives_a_box_narrower_by_the_slide_allowance()
        {
            var p = DrawerBoxParams.Instance;
            p.Y_DrawerDepth = 450; p.Z_DrawerHeight = 150; p.A_BoardThick = 16; p.B_BottomThick = 9;
            p.SlideDeduction = 26; p.BottomClearance = 10;
            p.IsFrontViewEnabled = true; p.IsTopViewEnabled = false; p.IsSideViewEnabled = false;
            AcadHost.Run("CTH\n2P\n0,0\n600,200\nE\n");

            Assert.Equal(600, p.X_NetWidth);
            Assert.Equal(200, p.C_NetDepth);
            var boxes = CabKit.Outlines(LayerConstants.LayerDrawerBox).Select(o => o.box).ToList();
            // Centred in the 200 opening: 574 wide, 150 high, from x 13 and y 25.
            Assert.Contains((13.0, 25.0, 574.0, 150.0), boxes);
            // Bottom board: 574 - 2 × 16 + 10 wide, BottomClearance above the box bottom.
            Assert.Contains((24.0, 35.0, 552.0, 9.0), boxes);
            var label = Assert.Single(CabKit.Labels("CabinetApp_DrawerStatistics"));
            Assert.Equal("宽574高150深450板厚16", label.text);
            Assert.Equal(new[] { 600.0, 200, 450, 150, 16, 9, 26 }, Enumerable.Range(1, 7).Select(i => CabKit.Num(label.vals, i)).ToArray());
        }

        [Fact]
        public void XCTH_refreshes_the_labels_when_the_window_holds_an_entity_on_a_locked_layer()
        {
            var p = DrawerBoxParams.Instance;
            p.Y_DrawerDepth = 450; p.Z_DrawerHeight = 150; p.A_BoardThick = 16; p.B_BottomThick = 9;
            p.SlideDeduction = 26; p.BottomClearance = 10;
            p.IsFrontViewEnabled = true; p.IsTopViewEnabled = false; p.IsSideViewEnabled = false;
            AcadHost.Run("CTH\n2P\n0,0\n600,200\nE\n");
            // A note on a locked layer lies in the same window.
            using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
            {
                var ms = (BlockTableRecord)tr.GetObject(DrawKit.Db.CurrentSpaceId, OpenMode.ForWrite);
                // The label reads a narrower box than the one drawn, as after a stretch.
                foreach (ObjectId id in ms)
                    if (tr.GetObject(id, OpenMode.ForWrite) is DBText t) t.TextString = "宽500高150深450板厚16";
                var note = new Line(new Point3d(0, -20, 0), new Point3d(600, -20, 0)) { LayerId = DrawKit.Layer(DrawKit.Db, tr, "NOTES") };
                ms.AppendEntity(note);
                tr.AddNewlyCreatedDBObject(note, true);
                ((LayerTableRecord)tr.GetObject(note.LayerId, OpenMode.ForWrite)).IsLocked = true;
                tr.Commit();
            }

            string output = AcadHost.Run("XCTH\nw -100,-100 700,300\n\n");

            var label = Assert.Single(CabKit.Labels("CabinetApp_DrawerStatistics"));
            Assert.True(label.text == "宽574高150深450板厚16", output);
        }

        [Fact]
        public void KJ_records_every_panel_with_its_cutting_size()
        {
            var p = FrameCabinetParams.Instance;
            p.W = 600; p.H = 720; p.D = 560; p.SideThick = 18; p.KickH = 100; p.TopH = 50; p.LeftFiller = 0; p.RightFiller = 0;
            p.LeftVisible = true; p.RightVisible = false; p.LeftCoverSide = false; p.RightCoverSide = false;
            p.TopLeftEx = 0; p.TopRightEx = 0; p.LeftExtend = 0; p.RightExtend = 0; p.BackThk = 9;
            p.BackLeftEx = 0; p.BackRightEx = 0; p.BackUpEx = 0; p.BackDownEx = 0;
            p.IsTopViewEnabled = false; p.IsSideViewEnabled = false;
            AcadHost.Run("KJ\n0,0\n");

            var parts = CabKit.Parts();
            Assert.Contains(("左见光板", 720.0, 560.0, 18.0, 1), parts);
            Assert.Equal(2, parts.Count(x => x == ("侧板", 720.0, 560.0, 18.0, 1)));
            Assert.Contains(("底板", 564.0, 560.0, 18.0, 1), parts);
            Assert.Contains(("前后脚连", 564.0, 100.0, 18.0, 2), parts);
            Assert.Contains(("背板", 720 - 50 - 18 - 118.0, 564.0, 9.0, 1), parts);
            var label = Assert.Single(CabKit.Labels(), l => (string)l.vals[0] == "FRAME_CABINET_BOM");
            Assert.Equal((1, 0), (Convert.ToInt32(label.vals[5]), Convert.ToInt32(label.vals[6])));
        }

        [Fact]
        public void JG_cuts_the_side_depth_by_each_corner_cut()
        {
            var p = QiejiaoParams.Instance;
            p.W = 600; p.H = 720; p.D = 560; p.SideThick = 18; p.LeftCutW = 100; p.LeftCutD = 100; p.RightCutW = 0; p.RightCutD = 0;
            p.IsSideViewEnabled = false; p.IsTopViewEnabled = false;
            AcadHost.Run("JG\n0,0\n");

            var solid = CabKit.Outlines(LayerConstants.LayerStructure);
            Assert.Contains(((0.0, 0.0, 18.0, 720.0), -460.0), solid.Select(o => (o.box, o.thick)));
            Assert.Contains(((582.0, 0.0, 18.0, 720.0), -560.0), solid.Select(o => (o.box, o.thick)));
            var label = Assert.Single(CabKit.Labels());
            Assert.Equal("QIEJIAO_CABINET_BOM", label.vals[0]);
            Assert.Equal(new[] { 100.0, 100, 0, 0 }, Enumerable.Range(9, 4).Select(i => CabKit.Num(label.vals, i)).ToArray());
        }

        [Fact]
        public void WG_assembly_mode_decides_whether_sides_or_boards_run_through()
        {
            var p = WallCabinetParams.Instance;
            p.W = 600; p.H = 700; p.D = 350; p.SideThick = 18; p.IsSideViewEnabled = false; p.IsTopViewEnabled = false;
            p.AssemblyMode = 0;
            AcadHost.Run("WG\n0,0\n");
            var full = CabKit.Parts();
            Assert.Equal(2, full.Count(x => x == ("侧板", 700.0, 350.0, 18.0, 1)));
            Assert.Contains(("顶板", 564.0, 350.0, 18.0, 1), full);
            Assert.Equal("WALL_CABINET_BOM", Assert.Single(CabKit.Labels()).vals[0]);

            AcadHost.NewDrawing();
            p.AssemblyMode = 1;
            AcadHost.Run("WG\n0,0\n");
            var between = CabKit.Parts();
            Assert.Equal(2, between.Count(x => x == ("侧板", 664.0, 350.0, 18.0, 1)));
            Assert.Contains(("底板", 600.0, 350.0, 18.0, 1), between);
            p.AssemblyMode = 0;
        }

        [Fact]
        public void XTJG_remeasures_a_stretched_cabinet_and_keeps_each_label_tag()
        {
            AcadHost.Run("DG\n0,0\n");
            var frame = FrameCabinetParams.Instance;
            frame.LeftVisible = false; frame.RightVisible = false; frame.IsTopViewEnabled = false; frame.IsSideViewEnabled = false;
            AcadHost.Run("KJ\n2000,0\n");
            // Stretch the unit cabinet 100 wider: every vertex right of x 581 moves right.
            using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
            {
                var ms = (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(DrawKit.Db), OpenMode.ForRead);
                foreach (ObjectId id in ms)
                    if (tr.GetObject(id, OpenMode.ForWrite) is Polyline pl && pl.GeometricExtents.MaxPoint.X < 1000)
                        for (int i = 0; i < pl.NumberOfVertices; i++)
                            if (pl.GetPoint2dAt(i).X > 581) pl.SetPointAt(i, new Point2d(pl.GetPoint2dAt(i).X + 100, pl.GetPoint2dAt(i).Y));
                tr.Commit();
            }

            string output = AcadHost.Run("XTJG\nw -100,-100 3000,1000\n\n");

            Assert.True(output.Contains("2 个单元柜"), output);
            var labels = CabKit.Labels();
            var unit = Assert.Single(labels, l => (string)l.vals[0] == "CABINET_BOM_DATA");
            Assert.Equal("宽700高720深560板厚18", unit.text);
            Assert.Equal(700, CabKit.Num(unit.vals, 1));
            Assert.Single(labels, l => (string)l.vals[0] == "FRAME_CABINET_BOM");
        }

        [Fact]
        public void Editing_the_depth_in_a_cabinet_label_is_kept_by_the_auto_refresh()
        {
            AcadHost.Run("DG\n0,0\n");
            // The core starts every loaded module; the stand-in host cannot run it under Mono.
            new GARTATRO.Module.Cabinet.CabinetPlugin().Initialize();
            ObjectId labelId = DrawKit.Each<DBText, ObjectId>(t => t.ObjectId).Single();
            // The label is edited as TEXTEDIT does; the refresh runs as the command ends.
            Autodesk.AutoCAD.Internal.Utils.AddCommand("TESTS", "TEXTEDIT", "TEXTEDIT", Autodesk.AutoCAD.Runtime.CommandFlags.Modal, () =>
            {
                using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
                {
                    ((DBText)tr.GetObject(labelId, OpenMode.ForWrite)).TextString = "宽600高720深600板厚18";
                    tr.Commit();
                }
            });
            string output;
            try { output = AcadHost.Run("TEXTEDIT\n"); }
            finally { Autodesk.AutoCAD.Internal.Utils.RemoveCommand("TESTS", "TEXTEDIT"); }

            var label = Assert.Single(CabKit.Labels());
            Assert.True(CabKit.Num(label.vals, 3) == 600, output);
            Assert.Equal("宽600高720深600板厚18", label.text);
        }
    }
}

using System;
using System.Collections.Generic;
using System.Linq;
using AcStandIn;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using GARTATRO.Common;
using GARTATRO.Module.Bom.Drawings;
using GARTATRO.Module.Bom.Models;
using GARTATRO.Module.Cabinet.Models;
using GARTATRO.Module.Door.Models;
using Suite.Tests.Door;
using Xunit;

namespace Suite.Tests.Bom
{
    /// <summary>
    /// The statistics commands on drawings made by the cabinet (DG, KJ) and door (MB) commands
    /// through the host. Tables go below y = -3000, where nothing else is drawn.
    /// </summary>
    [Collection("acad")]
    public class BomTests
    {
        public BomTests()
        {
            DrawKit.Fresh();
            var c = CabinetParams.Instance;
            c.W = 600; c.H = 720; c.D = 560; c.SideThick = 18; c.KickH = 100; c.TopH = 50; c.BackThk = 9;
            c.BackLeftEx = 0; c.BackRightEx = 0; c.BackUpEx = 10; c.BackDownEx = 10;
            c.IsSideViewEnabled = false; c.IsTopViewEnabled = false;
            var f = FrameCabinetParams.Instance;
            f.W = 600; f.H = 720; f.D = 560; f.SideThick = 18; f.LeftVisible = true; f.RightVisible = false;
            f.IsSideViewEnabled = false; f.IsTopViewEnabled = false;
            var d = DoorParams.Instance;
            d.DoorCount = 2; d.Gap = 2; d.HandlePos = "中"; d.HandleType = "标准"; d.SelectedHandleBlockName = "";
            d.IsHandleless = false; d.IsHingeEnabled = false;
            CabinetBomParams.Instance.MaxRows = 30;
            BomParams.Instance.MaxRows = 30;
        }

        /// <summary>A drawing frame (block reference) over x, y .. x + w, y + h, titled by a plain text.</summary>
        private static void Frame(double x, double y, double w, double h, string title)
        {
            ObjectId btr;
            using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
            {
                btr = DrawKit.DefineBlock(DrawKit.Db, tr, "图框" + Guid.NewGuid().ToString("N"), DrawKit.Rect(0, 0, w, h));
                tr.Commit();
            }
            DrawKit.Add(new BlockReference(new Point3d(x, y, 0), btr));
            DrawKit.Add(new DBText { TextString = title, Height = 50, Position = new Point3d(x + 20, y + h - 80, 0) });
        }

        /// <summary>The table texts below y, as rows (same height) of cells left to right.</summary>
        private static List<string[]> Rows(double belowY = -2900) =>
            DrawKit.Each<DBText, (double x, double y, string t)>(t => (t.Position.X, t.Position.Y, t.TextString))
                .Where(t => t.y < belowY).GroupBy(t => Math.Round(t.y, 3)).OrderByDescending(g => g.Key)
                .Select(g => g.OrderBy(t => t.x).Select(t => t.t).ToArray()).ToList();

        private static bool HasRow(List<string[]> rows, params string[] cells) => rows.Any(r => r.Skip(1).Take(cells.Length).SequenceEqual(cells));

        [Fact]
        public void TJG_lists_the_panels_of_each_cabinet_with_same_sizes_counted_together()
        {
            Frame(-100, -100, 1500, 1000, "衣柜A");
            AcadHost.Run("DG\n0,0\nDG\n700,0\nKJ\n3000,0\n");

            AcadHost.Run("TJG\nall\n\n0,-3000\n");

            var rows = Rows();
            Assert.Equal("柜体拆单明细", rows[0][0]);
            Assert.True(HasRow(rows, "衣柜A", "整体尺寸", "600", "720", "560", "2"));
            Assert.True(HasRow(rows, "衣柜A", "侧板", "720", "560", "18", "4"));
            Assert.True(HasRow(rows, "衣柜A", "底板", "564", "560", "18", "2"));
            Assert.True(HasRow(rows, "衣柜A", "踢脚板", "564", "100", "18", "2"));
            // Back: (720 - 50 - 18) - (100 + 18) + 10 + 10 long, between the sides wide.
            Assert.True(HasRow(rows, "衣柜A", "背板", "554", "564", "9", "2"));
            // The frame cabinet outside the frame: its visible panel from the label, its sides
            // from the drawn parts, each once.
            Assert.Single(rows, r => r.Length > 2 && r[1] == "未命名柜体" && r[2] == "左见光板");
            Assert.True(HasRow(rows, "未命名柜体", "侧板", "720", "560", "18", "2"));
        }

        [Fact]
        public void Tables_longer_than_MaxRows_continue_in_further_tables_to_the_right()
        {
            CabinetBomParams.Instance.MaxRows = 3;
            AcadHost.Run("DG\n0,0\nTJG\nall\n\n0,-3000\n");

            // Seven rows (summary, sides, bottom, top, kick, top rail, back): three tables.
            var titles = DrawKit.Each<DBText, (double x, string t)>(t => (t.Position.X, t.TextString)).Where(t => t.t.StartsWith("柜体拆单明细")).OrderBy(t => t.x).ToList();
            Assert.Equal(new[] { "柜体拆单明细 (1/3)", "柜体拆单明细 (2/3)", "柜体拆单明细 (3/3)" }, titles.Select(t => t.t).ToArray());
            Assert.Equal(3, DrawKit.Each<DBText, string>(t => t.TextString).Count(t => t == "序号"));
            var rows = Rows();
            Assert.Equal(new[] { "1", "4", "7" }, rows[2].Where((c, i) => i % 7 == 0).ToArray());
        }

        [Fact]
        public void TJM_counts_the_doors_of_each_frame_by_size()
        {
            Frame(-100, -100, 900, 1000, "衣柜A");
            AcadHost.Run("DG\n0,0\nMB\n\nN\n300,400\n600,400\n\n");

            AcadHost.Run("TJM\nall\n\n0,-3000\n");

            var rows = Rows();
            Assert.Equal("门板拆单明细", rows[0][0]);
            Assert.True(HasRow(rows, "衣柜A", "平板门", "530", "279", "18", "2"));
            Assert.Equal(new[] { "合计", "2" }, rows.Last());
        }

        [Fact]
        public void BKM_splits_frame_doors_into_profiles_and_glass()
        {
            var p = FrameDoorParams.Instance;
            p.IsMiddleCentered = true; p.C = 18; p.D = 2; p.E = 60; p.E1 = 60; p.E2 = 60; p.E3 = 60; p.G = 10; p.M = 10;
            p.I_TopTenon = 8; p.J_BottomTenon = 8; p.K_LeftTenon = 8; p.L_RightTenon = 8;
            // A frame-door template with a middle rail, stretched into the cabinet by MB.
            DrawKit.Add(DrawKit.Rect(3000, 0, 3400, 800), LayerConstants.LayerPanels);
            DrawKit.Add(DrawKit.Rect(3000, 390, 3400, 410), LayerConstants.LayerDoorMiddleRail);
            AcadHost.Run("DG\n0,0\nMB\nw 2990,-10 3410,810\n\nN\n300,400\n600,400\n\n");
            Assert.Equal(2, DrawKit.Each<Polyline, string>(DrawKit.DoorType).Count(t => t == "FRAME_DOOR"));

            AcadHost.Run("BKM\nw -10,-10 700,800\n\n0,-3000\n");

            var rows = Rows();
            // Two 279 × 530 doors: full-width rails, stiles between them plus both tenons,
            // a middle rail between the stiles plus both tenons, and two glass panes each.
            Assert.True(HasRow(rows, "未命名柜体", "门上横框", "279", "60", "18", "2"));
            Assert.True(HasRow(rows, "未命名柜体", "门竖框", "426", "60", "18", "4"));
            Assert.True(HasRow(rows, "未命名柜体", "门中横梁", "175", "60", "18", "2"));
            Assert.True(HasRow(rows, "未命名柜体", "玻璃", "161", "155", "10", "4"));
        }

        [Fact]
        public void TJ_counts_cabinets_doors_and_hardware_with_lengths_and_totals()
        {
            Frame(-100, -100, 900, 1000, "衣柜A");
            AcadHost.Run("DG\n0,0\nMB\n\nN\n300,400\n600,400\n\n");
            ObjectId handle;
            using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
            {
                handle = DrawKit.DefineBlock(DrawKit.Db, tr, "拉手A", DrawKit.Rect(-5, -30, 5, 30));
                tr.Commit();
            }
            DrawKit.Add(new BlockReference(new Point3d(280, 385, 0), handle), StatLayerConstants.LayerHandle);
            DrawKit.Add(new BlockReference(new Point3d(320, 385, 0), handle), StatLayerConstants.LayerHandle);
            DrawKit.Add(new Line(new Point3d(18, 600, 0), new Point3d(582, 600, 0)), StatLayerConstants.LayerClothesRail);

            AcadHost.Run("TJ\nall\n\n0,-3000\n");

            var rows = Rows();
            Assert.Equal("五金配件统计表", rows[0][0]);
            Assert.True(HasRow(rows, "衣柜A", "柜体", "600×720×560", "1"));
            Assert.True(HasRow(rows, "衣柜A", "平板门", "530×279", "2"));
            Assert.True(HasRow(rows, "衣柜A", "拉手", "拉手A", "2"));
            // No size for a rail: its row gives the count and the summed length.
            Assert.True(HasRow(rows, "衣柜A", "衣杆", "1", "564"));
            Assert.Contains(rows, r => r.SequenceEqual(new[] { "合计", "合计", "平板门", "530×279", "2" }));
        }

        [Fact]
        public void CD_lays_out_the_cabinet_door_and_hardware_tables_side_by_side()
        {
            AcadHost.Run("DG\n0,0\nMB\n\nN\n300,400\n600,400\n\n");

            AcadHost.Run("CD\nall\n\n0,-3000\n");

            var titles = DrawKit.Each<DBText, (double x, double y, string t)>(t => (t.Position.X, t.Position.Y, t.TextString))
                .Where(t => t.t.EndsWith("明细") || t.t.EndsWith("统计表")).OrderBy(t => t.x).ToList();
            Assert.Equal(new[] { "柜体拆单明细", "门板拆单明细", "五金配件统计表" }, titles.Select(t => t.t).ToArray());
            Assert.Single(titles.Select(t => Math.Round(t.y, 3)).Distinct());
        }

        [Fact]
        public void COO_copies_carry_no_statistics_so_the_lists_skip_them()
        {
            AcadHost.Run("DG\n0,0\n");

            AcadHost.Run("COO\nall\n\n0,0\n2000,0\n\n");

            var copies = DrawKit.Each<Entity, (double x, bool stat, bool ignore)>(e => (e.GeometricExtents.MinPoint.X,
                e.GetXDataForApplication("CabinetApp_CabinetStatistics") != null, e.GetXDataForApplication("LS_IGNORE") != null)).Where(e => e.x >= 1900).ToList();
            Assert.Equal(7, copies.Count);
            Assert.All(copies, c => Assert.True(!c.stat && c.ignore));
            AcadHost.Run("TJG\nall\n\n0,-3000\n");
            Assert.True(HasRow(Rows(), "未命名柜体", "整体尺寸", "600", "720", "560", "1"));
        }
    }
}

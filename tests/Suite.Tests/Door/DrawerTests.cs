using System;
using System.Linq;
using AcStandIn;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using GARTATRO.Common;
using GARTATRO.Module.Door.Models;
using Xunit;

namespace Suite.Tests.Door
{
    [Collection("acad")]
    public class DrawerTests : IDisposable
    {
        private readonly DrawerParams _drawer = DrawerParams.Instance;

        public DrawerTests()
        {
            DrawKit.Fresh();
            _drawer.Rows = 3;
            _drawer.Cols = 1;
            _drawer.Gap = 3;
            _drawer.AvoidMode = "无";
            _drawer.HandleType = "标准";
            _drawer.HandleLayerType = "明拉手";
            _drawer.SelectedDrawerHandleName = "";
            _drawer.IsHandleless = false;
        }

        public void Dispose()
        {
            _drawer.SelectedDrawerHandleName = "";
            _drawer.IsHandleless = false;
            _drawer.AvoidMode = "无";
        }

        private static (double x, double y, double w, double h)[] Fronts() =>
            DrawKit.Each<Polyline, (Extents3d e, string t)>(p => (p.GeometricExtents, DrawKit.DoorType(p)))
                .Where(d => d.t == "NORMAL_DRAWER")
                .Select(d => (d.e.MinPoint.X, d.e.MinPoint.Y, d.e.MaxPoint.X - d.e.MinPoint.X, d.e.MaxPoint.Y - d.e.MinPoint.Y))
                .OrderBy(d => d.Item2).ToArray();

        [Fact]
        public void Drawer_command_stacks_tagged_fronts_with_a_centred_upright_handle()
        {
            ObjectId btrId;
            using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
            {
                // Taller than wide, so it is turned a quarter.
                btrId = DrawKit.DefineBlock(DrawKit.Db, tr, "抽拉手", DrawKit.Rect(-5, -40, 5, 40));
                tr.Commit();
            }
            ObjectId sample = DrawKit.Add(new BlockReference(new Point3d(5000, 5000, 0), btrId));
            AcadHost.Run("GARTATRO-CTRL-SELECTDRAWERHANDLE\n#" + sample.Handle + "\n");
            Assert.Equal("抽拉手", _drawer.SelectedDrawerHandleName);
            using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
            {
                tr.GetObject(sample, OpenMode.ForWrite).Erase();
                tr.Commit();
            }

            AcadHost.Run("GARTATRO-CTRL-DRAWER\n\nP\n0,0\n600,900\n300,450\n\n");

            var fronts = Fronts();
            Assert.Equal(3, fronts.Length);
            // (900 - 4 gaps of 3) / 3 high, 600 - 2 gaps wide.
            Assert.All(fronts, f => Assert.Equal((594, 296), (Math.Round(f.w, 6), Math.Round(f.h, 6))));
            Assert.Equal(new[] { 3.0, 302, 601 }, fronts.Select(f => Math.Round(f.y, 6)));
            var handles = DrawKit.Each<BlockReference, (Point3d p, double r, string l)>(b => (b.Position, b.Rotation, b.Layer)).OrderBy(h => h.p.Y).ToList();
            Assert.Equal(3, handles.Count);
            Assert.Equal(new Point3d(300, 3 + 148, 0), handles[0].p);
            Assert.All(handles, h => Assert.Equal(Math.PI / 2, h.r, 6));
            Assert.All(handles, h => Assert.Equal(LayerConstants.LayerHandle, h.l));
        }

        [Fact]
        public void Drawer_command_takes_a_template_that_holds_an_entity_on_a_locked_layer()
        {
            DrawKit.Add(DrawKit.Rect(2000, 0, 2400, 200), "锁定");
            DrawKit.LockLayer("锁定");

            Run_over_the_template_gives_three_594_by_296_fronts();
        }

        private static void Run_over_the_template_gives_three_594_by_296_fronts()
        {
            AcadHost.Run("GARTATRO-CTRL-DRAWER\nw 1990,-10 2410,210\n\nP\n0,0\n600,900\n300,450\n\n");

            var fronts = DrawKit.Each<Polyline, (Extents3d e, string t)>(p => (p.GeometricExtents, DrawKit.DoorType(p)))
                .Where(d => d.t == "FRAME_DRAWER").ToList();
            Assert.Equal(3, fronts.Count);
            Assert.All(fronts, f => Assert.Equal((594, 296), (Math.Round(f.e.MaxPoint.X - f.e.MinPoint.X, 6), Math.Round(f.e.MaxPoint.Y - f.e.MinPoint.Y, 6))));
        }

        [Fact]
        public void Drawer_command_stretches_a_template_with_only_a_horizontal_stretch_line_to_the_front_width()
        {
            DrawKit.Add(DrawKit.Rect(2000, 0, 2400, 200));
            DrawKit.Add(new Line(new Point3d(2000, 100, 0), new Point3d(2400, 100, 0)), LayerConstants.LayerDoorStretchLine);

            Run_over_the_template_gives_three_594_by_296_fronts();
        }

        [Fact]
        public void Avoid_strips_narrow_the_fronts_and_handleless_fronts_keep_the_finger_gap()
        {
            _drawer.AvoidMode = "双边";
            _drawer.AvoidWidth = 20;
            _drawer.IsHandleless = true;
            _drawer.HandlelessGap = 25;
            _drawer.Rows = 2;

            AcadHost.Run("GARTATRO-CTRL-DRAWER\n\nP\n0,0\n1000,600\n500,300\n\n");

            var fronts = Fronts();
            Assert.Equal(2, fronts.Length);
            // Width 1000 - 2·20 - 2·3; row slot (600 - 3·3) / 2 = 295.5, front 25 shorter.
            Assert.All(fronts, f => Assert.Equal(954, f.w, 6));
            Assert.All(fronts, f => Assert.Equal(23, f.x, 6));
            Assert.All(fronts, f => Assert.Equal(270.5, f.h, 6));
            Assert.Equal(new[] { 3.0, 301.5 }, fronts.Select(f => Math.Round(f.y, 6)));
            Assert.Equal(2, DrawKit.Each<Polyline, string>(p => p.Layer).Count(l => l == "柜体结构"));
        }
    }
}

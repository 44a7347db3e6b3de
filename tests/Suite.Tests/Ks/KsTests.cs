using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AcStandIn;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using GARTATRO.Common;
using GARTATRO.Module.Ks.Models;
using Suite.Tests.Cabinet;
using Suite.Tests.Door;
using Xunit;

namespace Suite.Tests.Ks
{
    [Collection("acad")]
    public class KsTests
    {
        private static readonly string[] DoorLayers =
        {
            LayerConstants.LayerPanels, LayerConstants.LayerDoorMask, LayerConstants.LayerDoorOpening,
            LayerConstants.LayerDimPanels, LayerConstants.LayerHinge, LayerConstants.LayerDoorMiddleRail
        };

        public KsTests()
        {
            DrawKit.Fresh();
        }

        private static List<(double x, double y, double w, double h)> Boxes() =>
            DrawKit.Each<Polyline, (double, double, double, double)>(CabKit.Box).OrderBy(b => b.Item1).ThenBy(b => b.Item2).ToList();

        [Fact]
        public void KS_front_view_spreads_the_width_change_over_the_doors()
        {
            KsParams.Instance.TargetW = 1200;
            // Two 300-wide doors over a 600-wide carcass.
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 720), LayerConstants.LayerStructure);
            DrawKit.Add(DrawKit.Rect(0, 0, 300, 720), LayerConstants.LayerPanels);
            DrawKit.Add(DrawKit.Rect(300, 0, 600, 720), LayerConstants.LayerPanels);

            AcadHost.Run("KS\nall\n\nF\n*cancel*\n");

            // Each door takes half of the 600 added; the carcass spans both.
            Assert.Equal(new[] { (0.0, 0.0, 1200.0, 720.0), (0, 0, 600, 720), (600, 0, 600, 720) }, Boxes().OrderBy(b => b.x).ThenByDescending(b => b.w).ToArray());
        }

        [Fact]
        public void KS_top_and_side_views_move_the_depth_to_the_target()
        {
            KsParams.Instance.TargetD = 500;
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 560), LayerConstants.LayerStructure);
            AcadHost.Run("KS\nall\n\nT\n*cancel*\n");
            // The back 50 stays; the front edge moves down by 60.
            Assert.Equal((0.0, 60.0, 600.0, 500.0), Boxes().Single());

            AcadHost.NewDrawing();
            DrawKit.Add(DrawKit.Rect(0, 0, 560, 720), LayerConstants.LayerStructure);
            AcadHost.Run("KS\nall\n\nS\n*cancel*\n");
            Assert.Equal((0.0, 0.0, 500.0, 720.0), Boxes().Single());
        }

        [Fact]
        public void KS_top_view_lengthens_a_dynamic_block_across_the_cut_as_the_depth_grows()
        {
            KsParams.Instance.TargetD = 600;
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 560), LayerConstants.LayerStructure);
            ObjectId blockId;
            using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
            {
                blockId = DrawKit.DefineBlock(DrawKit.Db, tr, "KS_DYN", DrawKit.Rect(0, 0, 100, 400));
                DynamicBlocks.AddParameter((BlockTableRecord)tr.GetObject(blockId, OpenMode.ForWrite), "长度", 400.0, units: DynamicBlockReferencePropertyUnitsType.Distance);
                tr.Commit();
            }
            // The block runs from Y 150 to 550, across the cut at 510.
            DrawKit.Add(new BlockReference(new Point3d(250, 150, 0), blockId));

            AcadHost.Run("KS\nall\n\nT\n*cancel*\n");

            double length = DrawKit.Each<BlockReference, double>(b => Convert.ToDouble(b.DynamicBlockReferencePropertyCollection
                .Cast<DynamicBlockReferenceProperty>().Single(p => p.PropertyName == "长度").Value)).Single();
            Assert.Equal(440, length, 6);
        }

        [Fact]
        public void SS_moves_the_points_inside_the_crossing_window()
        {
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 720));
            AcadHost.Run("SS\n500,-10\n700,800\n0,0\n100,0\n\n");
            Assert.Equal((0.0, 0.0, 700.0, 720.0), Boxes().Single());
        }

        [Fact]
        public void SS_keeps_a_hatch_arc_edge_joined_to_the_moved_lines()
        {
            // The arc edge bulges right into the window; its centre (400,100) lies left of it.
            var h = new Hatch();
            h.SetHatchPattern(HatchPatternType.PreDefined, "SOLID");
            h.AppendLoop(HatchLoopTypes.External, new Curve2dCollection(new Curve2d[]
            {
                new LineSegment2d(new Point2d(0, 0), new Point2d(500, 0)),
                new CircularArc2d(new Point2d(500, 0), new Point2d(400 + 100 * Math.Sqrt(2), 100), new Point2d(500, 200)),
                new LineSegment2d(new Point2d(500, 200), new Point2d(0, 200)),
                new LineSegment2d(new Point2d(0, 200), new Point2d(0, 0))
            }), new IntegerCollection(new[] { 1, 2, 1, 1 }));
            DrawKit.Add(h);

            AcadHost.Run("SS\n450,-10\n700,300\n0,0\n100,0\n\n");

            var arc = DrawKit.Each<Hatch, CircularArc2d>(x => (CircularArc2d)x.GetLoopAt(0).Curves[1]).Single();
            Assert.True(arc.StartPoint.GetDistanceTo(new Point2d(600, 0)) < 1e-6, arc.StartPoint.ToString());
            Assert.True(arc.EndPoint.GetDistanceTo(new Point2d(600, 200)) < 1e-6, arc.EndPoint.ToString());
        }

        [Fact]
        public void KZD_move_grip_drags_the_selection()
        {
            // The runner's shadow copy of the module leaves the user32 stand-in behind: put it beside the copy.
            string built = Path.Combine(Path.GetDirectoryName(new Uri(typeof(KsTests).Assembly.CodeBase).LocalPath), "libuser32.so");
            string used = Path.Combine(Path.GetDirectoryName(typeof(GraphicGripsParams).Assembly.Location), "libuser32.so");
            if (File.Exists(built) && !File.Exists(used)) File.Copy(built, used);
            GraphicGripsParams.Instance.GripOffset = 100;
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 720));
            // The move grip sits GripOffset above the top centre.
            AcadHost.Run("KZD\nall\n\n300,820\n400,920\n\n*cancel*\n*cancel*\n");
            Assert.Equal((100.0, 100.0, 600.0, 720.0), Boxes().Single());
        }

        private static Dictionary<string, bool> Locks()
        {
            using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
            {
                var lt = (LayerTable)tr.GetObject(DrawKit.Db.LayerTableId, OpenMode.ForRead);
                var locks = new Dictionary<string, bool>();
                foreach (ObjectId id in lt)
                {
                    var ltr = (LayerTableRecord)tr.GetObject(id, OpenMode.ForRead);
                    locks[ltr.Name] = ltr.IsLocked;
                }
                return locks;
            }
        }

        private static void MakeLayers()
        {
            using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
            {
                foreach (var name in DoorLayers.Concat(new[] { LayerConstants.LayerStructure })) DrawKit.Layer(DrawKit.Db, tr, name);
                tr.Commit();
            }
        }

        [Fact]
        public void SDG_locks_the_door_layers_and_frees_the_rest()
        {
            MakeLayers();
            AcadHost.Run("SDM\nSDG\n");
            var locks = Locks();
            Assert.All(DoorLayers, l => Assert.True(locks[l], l));
            Assert.False(locks[LayerConstants.LayerStructure]);
            Assert.False(locks["0"]);
        }

        [Fact]
        public void SDM_locks_everything_but_the_door_layers()
        {
            MakeLayers();
            AcadHost.Run("SDG\nSDM\n");
            var locks = Locks();
            Assert.All(DoorLayers, l => Assert.False(locks[l], l));
            Assert.True(locks[LayerConstants.LayerStructure]);
            Assert.True(locks["0"]);
        }

        [Fact]
        public void SDN_unlocks_every_layer()
        {
            MakeLayers();
            AcadHost.Run("SDG\nSDN\n");
            Assert.All(Locks().Values, Assert.False);
        }

        [Fact]
        public void SS_after_SDG_stretches_the_body_and_skips_the_locked_doors()
        {
            MakeLayers();
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 720), LayerConstants.LayerStructure);
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 720), LayerConstants.LayerPanels);
            string log = AcadHost.Run("SDG\nSS\n500,-10\n700,800\n0,0\n100,0\n\n");
            Assert.Contains("自动跳过了锁定图层: " + LayerConstants.LayerPanels, log);
            Assert.Equal(new[] { (0.0, 0.0, 600.0, 720.0), (0, 0, 700, 720) }, Boxes().OrderBy(b => b.w).ToArray());
        }

        [Fact]
        public void The_module_start_keeps_the_stretch_and_grip_values_saved_before()
        {
            KsParams.Instance.TargetW = 1500;
            GraphicGripsParams.Instance.GripSize = 8;
            try
            {
                new GARTATRO.Module.Ks.KsPlugin().Initialize();
                Assert.Equal(1500, KsParams.Instance.TargetW);
                Assert.Equal(8, GraphicGripsParams.Instance.GripSize);
            }
            finally
            {
                KsParams.Instance.ResetToDefault();
                GraphicGripsParams.Instance.ResetToDefault();
            }
        }
    }
}

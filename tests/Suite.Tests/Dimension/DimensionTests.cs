using System;
using System.IO;
using System.Linq;
using AcStandIn;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using GARTATRO.Common;
using GARTATRO.Module.Dimension.Models;
using Suite.Tests.Door;
using Xunit;

namespace Suite.Tests.Dimension
{
    [Collection("acad")]
    public class DimensionTests
    {
        private readonly DimensionParams _p = DimensionParams.Instance;

        public DimensionTests()
        {
            DrawKit.Fresh();
            _p.IsFilterLayer = _p.FilterLine = _p.FilterCircle = _p.FilterArc = _p.FilterPolyline = false;
            _p.FilterText = _p.FilterBlock = _p.FilterHatch = _p.FilterDashedLine = false;
            _p.IsFilterThickness = _p.IsFilterMinDim = false;
            foreach (var f in _p.LayerFilters) f.IsSelected = false;
            _p.OffsetInner = 100;
            _p.OffsetOuter = 200;
        }

        private static double[] Measures(Func<Autodesk.AutoCAD.DatabaseServices.Dimension, bool> where = null) =>
            DrawKit.Each<Autodesk.AutoCAD.DatabaseServices.Dimension, (double m, Autodesk.AutoCAD.DatabaseServices.Dimension d)>(d => (Math.Round(d.Measurement, 6), d))
                .Where(x => where == null || where(x.d)).Select(x => x.m).OrderBy(m => m).ToArray();

        private static double DimLineY(Autodesk.AutoCAD.DatabaseServices.Dimension d) => d is AlignedDimension a ? a.DimLinePoint.Y : ((RotatedDimension)d).DimLinePoint.Y;

        /// <summary>Two 600 × 720 cabinets side by side on the structure layer.</summary>
        private static void TwoCabinets()
        {
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 720), LayerConstants.LayerStructure);
            DrawKit.Add(DrawKit.Rect(600, 0, 1200, 720), LayerConstants.LayerStructure);
        }

        [Theory]
        [InlineData("BG\nall\n\n", 8)]
        [InlineData("BZ\nall\n\n", 4)]
        [InlineData("BY\nall\n\n", 4)]
        [InlineData("BD\n1500,360\nall\n\n", 1)]
        public void Structure_dimensions_chain_each_asked_side(string script, int count)
        {
            TwoCabinets();
            AcadHost.Run(script);

            var dims = DrawKit.Each<Autodesk.AutoCAD.DatabaseServices.Dimension, string>(d => d.Layer);
            Assert.Equal(count, dims.Count);
            Assert.All(dims, l => Assert.Equal(_p.LayerDimStructure, l));
            if (count == 8) Assert.Equal(new[] { 600.0, 600, 600, 600, 720, 720, 1200, 1200 }, Measures());
            if (count == 1) Assert.Equal(new[] { 720.0 }, Measures());
        }

        [Fact]
        public void BG_brings_in_the_template_dimstyle_and_makes_it_current()
        {
            _p.UseTemplateStyle = true;
            string dir = DimensionParams.GetTemplateDir();
            foreach (var f in Directory.GetFiles(dir, "*.dwg")) File.Delete(f);
            DrawKit.SaveDrawing(Path.Combine(dir, "雷神样式.dwg"), (db, tr, ms) =>
            {
                var table = (DimStyleTable)tr.GetObject(db.DimStyleTableId, OpenMode.ForWrite);
                var rec = new DimStyleTableRecord { Name = "雷神标注", Dimtxt = 40 };
                table.Add(rec);
                tr.AddNewlyCreatedDBObject(rec, true);
            });
            _p.SelectedTemplate = "";
            TwoCabinets();

            AcadHost.Run("BG\nall\n\n");

            using (var tr = DrawKit.Db.TransactionManager.StartTransaction())
            {
                var current = (DimStyleTableRecord)tr.GetObject(DrawKit.Db.Dimstyle, OpenMode.ForRead);
                Assert.Equal("雷神标注", current.Name);
                tr.Commit();
            }
        }

        [Fact]
        public void BM_dimensions_only_the_outermost_panel_outlines()
        {
            DrawKit.Add(DrawKit.Rect(0, 0, 800, 600), LayerConstants.LayerPanels);
            DrawKit.Add(DrawKit.Rect(100, 100, 300, 500), LayerConstants.LayerPanels);

            AcadHost.Run("BM\nall\n\n");

            Assert.Equal(new[] { 600.0, 600, 800, 800 }, Measures());
            Assert.All(DrawKit.Each<Autodesk.AutoCAD.DatabaseServices.Dimension, string>(d => d.Layer), l => Assert.Equal(_p.LayerDimPanels, l));
        }

        // ---------- filters, on the bottom chain of BZ over a 600 × 720 cabinet ----------

        private double[] BottomChain(params (Entity e, string layer)[] extra)
        {
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 720), LayerConstants.LayerStructure);
            foreach (var x in extra) DrawKit.Add(x.e, x.layer);
            AcadHost.Run("BZ\nall\n\n");
            return Measures(d => DimLineY(d) < 0);
        }

        [Fact]
        public void Thickness_filter_drops_segments_within_0_1_of_a_listed_thickness()
        {
            _p.IsFilterThickness = true;
            _p.FilterThicknessValues = "9，18";
            Assert.Equal(new[] { 582.0, 600 }, BottomChain((DrawKit.Rect(0, 0, 18, 720), LayerConstants.LayerStructure)));
        }

        [Fact]
        public void Min_size_filter_drops_short_segments_but_keeps_the_overall()
        {
            _p.IsFilterMinDim = true;
            _p.FilterMinDimValue = 50;
            Assert.Equal(new[] { 570.0, 600 }, BottomChain((DrawKit.Rect(0, 0, 30, 720), LayerConstants.LayerStructure)));
        }

        [Fact]
        public void Kind_filter_leaves_out_lines()
        {
            var divider = new Line(new Point3d(300, 0, 0), new Point3d(300, 720, 0));
            _p.FilterLine = true;
            Assert.Equal(new[] { 600.0 }, BottomChain((divider, LayerConstants.LayerStructure)));
        }

        [Fact]
        public void Layer_filter_leaves_out_the_ticked_layers()
        {
            var ticked = _p.LayerFilters.First();
            ticked.IsSelected = true;
            _p.IsFilterLayer = true;
            // Nothing on the structure layer, so the other layers are dimensioned.
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 720), "柜体");
            DrawKit.Add(DrawKit.Rect(0, 0, 200, 720), ticked.Name);
            AcadHost.Run("BZ\nall\n\n");
            Assert.Equal(new[] { 600.0 }, Measures(d => DimLineY(d) < 0));
        }

        // ---------- editing dimensions ----------

        private static ObjectId AddDim(double x1, double x2, double y)
            => DrawKit.Add(new AlignedDimension(new Point3d(x1, 0, 0), new Point3d(x2, 0, 0), new Point3d((x1 + x2) / 2, y, 0), "", DrawKit.Db.Dimstyle));

        [Fact]
        public void BJ_joins_dimensions_into_one_over_the_farthest_points()
        {
            AddDim(0, 300, -50);
            AddDim(300, 650, -50);
            AcadHost.Run("BJ\nall\n\n");
            Assert.Equal(new[] { 650.0 }, Measures());
        }

        [Fact]
        public void BF_divides_a_dimension_into_equal_parts()
        {
            ObjectId id = AddDim(0, 600, -50);
            AcadHost.Run("BF\n#" + id.Handle + "\nD\n3\n");
            Assert.Equal(new[] { 200.0, 200, 200 }, Measures());
        }

        [Fact]
        public void BQ_erases_only_dimensions()
        {
            AddDim(0, 600, -50);
            DrawKit.Add(new Line(new Point3d(0, 0, 0), new Point3d(600, 0, 0)));
            AcadHost.Run("BQ\nall\n\n");
            Assert.Empty(Measures());
            Assert.Single(DrawKit.Each<Line, int>(l => 0));
        }

        [Fact]
        public void BDQ_moves_dimension_lines_to_the_picked_level()
        {
            AddDim(0, 300, -50);
            AddDim(300, 600, -90);
            AcadHost.Run("BDQ\nall\n\n0,-120\n");
            Assert.All(DrawKit.Each<Autodesk.AutoCAD.DatabaseServices.Dimension, double>(DimLineY), y => Assert.Equal(-120, y, 6));
        }

        // ---------- placing dimensions ----------

        [Fact]
        public void BP_chains_the_key_points_on_the_dragged_side()
        {
            DrawKit.Add(DrawKit.Rect(0, 0, 600, 720));
            DrawKit.Add(new Line(new Point3d(200, 0, 0), new Point3d(200, 720, 0)));

            AcadHost.Run("BP\nall\n\n300,-100\n\n");

            Assert.Equal(new[] { 200.0, 400 }, Measures());
            Assert.All(DrawKit.Each<Autodesk.AutoCAD.DatabaseServices.Dimension, double>(DimLineY), y => Assert.Equal(-100, y, 6));
        }

        [Fact]
        public void BDX_dimensions_each_segment_and_circle()
        {
            DrawKit.Add(new Line(new Point3d(0, 0, 0), new Point3d(500, 0, 0)));
            DrawKit.Add(new Circle(new Point3d(1000, 0, 0), Vector3d.ZAxis, 50));
            AcadHost.Run("BDX\nall\n\n");
            Assert.Equal(new[] { 100.0, 500 }, Measures());
        }

        [Fact]
        public void BL_chains_from_the_last_point_and_skips_filtered_lengths()
        {
            _p.IsFilterThickness = true;
            _p.FilterThicknessValues = "18";
            AcadHost.Run("BL\n0,0\n300,0\n150,-80\n\n318,0\n\n700,0\n\n\n");
            Assert.Equal(new[] { 300.0, 382 }, Measures());
        }

        [Fact]
        public void BN_dimensions_the_walls_of_the_clicked_room()
        {
            DrawKit.Add(DrawKit.Rect(0, 0, 3000, 2000));
            AcadHost.Run("BN\n1000,800\n");
            // Opposite walls of equal span are dimensioned once.
            Assert.Equal(new[] { 2000.0, 3000 }, Measures());
        }
    }
}

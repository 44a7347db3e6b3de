using System.IO;
using System.Linq;
using AcStandIn;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using GARTATRO.Module.UnitInserts.Drawings;
using Suite.Tests.Door;
using Xunit;

namespace Suite.Tests.UnitInserts
{
    /// <summary>
    /// The library window (ZJ) sets CommandData.CurrentFolder and PendingFileName from the clicked tile and sends
    /// IN, IN2D or ING; the tests do the same.
    /// </summary>
    [Collection("acad")]
    public class UnitInsertsTests
    {
        private static string Library(string folder, string file) => Path.Combine(DrawKit.ModulesDir("zujianku", folder), file);

        /// <summary>A block of a w × h rectangle with 宽度 / 高度 distance parameters stretching its right and top edges.</summary>
        private static void StretchBlock(Database db, Transaction tr, string name, double w, double h, params Entity[] more)
        {
            var id = DrawKit.DefineBlock(db, tr, name, new[] { (Entity)DrawKit.Rect(0, 0, w, h) }.Concat(more).ToArray());
            var btr = (BlockTableRecord)tr.GetObject(id, OpenMode.ForWrite);
            DynamicBlocks.AddStretchParameter(btr, "宽度", w, new Point2d(w - 10, -10), new Point2d(w + 10, h + 10), new Vector2d(1, 0));
            DynamicBlocks.AddStretchParameter(btr, "高度", h, new Point2d(-10, h - 10), new Point2d(w + 10, h + 10), new Vector2d(0, 1));
            DynamicBlocks.AddParameter(btr, "深度", 600.0, units: DynamicBlockReferencePropertyUnitsType.Distance);
        }

        [Theory]
        [InlineData("ING", "测试衣柜")]
        [InlineData("IN3D", "3门衣柜")]
        public void Copies_the_library_drawing_with_its_lower_left_at_the_point(string command, string folder)
        {
            DrawKit.SaveDrawing(Library(folder, "柜A.dwg"), (db, tr, ms) =>
            {
                var r = DrawKit.Rect(50, 30, 650, 830);
                ms.AppendEntity(r);
                tr.AddNewlyCreatedDBObject(r, true);
            });
            DrawKit.Fresh();
            CommandData.CurrentFolder = folder;
            CommandData.PendingFileName = "柜A.dwg";

            AcadHost.Run(command + "\n1000,0\n");

            var e = DrawKit.Each<Polyline, Extents3d>(p => p.GeometricExtents).Single();
            Assert.Equal(new Point3d(1000, 0, 0), e.MinPoint);
            Assert.Equal(new Point3d(1600, 800, 0), e.MaxPoint);
            Assert.Equal("", CommandData.PendingFileName);
            Assert.Equal("柜A.dwg", CommandData.LastFileName);
        }

        [Fact]
        public void IN_fits_the_library_block_into_the_clicked_opening()
        {
            DrawKit.SaveDrawing(Library("内空组件", "格子.dwg"), (db, tr, ms) => StretchBlock(db, tr, "格子", 500, 400));
            DrawKit.Fresh();
            DrawKit.Add(DrawKit.Rect(100, 0, 1000, 700));
            CommandData.CurrentFolder = "内空组件";
            CommandData.PendingFileName = "格子.dwg";

            AcadHost.Run("IN\n450,350\n");

            var e = DrawKit.Each<BlockReference, Extents3d>(b => b.GeometricExtents).Single();
            Assert.Equal(new Point3d(100, 0, 0), e.MinPoint);
            Assert.Equal(new Point3d(1000, 700, 0), e.MaxPoint);
        }

        [Fact]
        public void IN2D_inserts_the_frame_block_sized_by_Door2Params()
        {
            DrawKit.SaveDrawing(Library("动态块", "双门.dwg"), (db, tr, ms) => StretchBlock(db, tr, "基础框架三视图", 1200, 2400));
            DrawKit.Fresh();
            CommandData.CurrentFolder = "动态块";
            CommandData.PendingFileName = "双门.dwg";
            Door2Params.Instance.Width = 1500;
            Door2Params.Instance.Height = 2000;
            Door2Params.Instance.Depth = 550;

            AcadHost.Run("IN2D\n100,100\n");

            var br = DrawKit.Each<BlockReference, (Extents3d e, object depth)>(b => (b.GeometricExtents,
                b.DynamicBlockReferencePropertyCollection.Cast<DynamicBlockReferenceProperty>().Single(p => p.PropertyName == "深度").Value)).Single();
            Assert.Equal(new Point3d(100, 100, 0), br.e.MinPoint);
            Assert.Equal(new Point3d(1600, 2100, 0), br.e.MaxPoint);
            Assert.Equal(550.0, br.depth);
        }
    }
}

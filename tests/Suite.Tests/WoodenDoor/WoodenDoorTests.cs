using System.IO;
using System.Linq;
using AcStandIn;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using GARTATRO.Module.WoodenDoor.Drawings;
using Suite.Tests.Door;
using Xunit;

namespace Suite.Tests.WoodenDoor
{
    [Collection("acad")]
    public class WoodenDoorTests
    {
        /// <summary>
        /// Both styles hold a 门.dwg with a 木门模板 block 900 × 2100 (宽度 / 高度 stretch its right and top edges);
        /// the 欧式 one also has a crown circle reaching y = 2400, which its 外高度 (300) raises.
        /// </summary>
        private static void MakeLibraries()
        {
            foreach (string style in new[] { "简约木门", "欧式木门" })
            {
                DrawKit.SaveDrawing(Path.Combine(DrawKit.ModulesDir("WoodenDoor", style), "门.dwg"), (db, tr, ms) =>
                {
                    var parts = style == "欧式木门"
                        ? new Entity[] { DrawKit.Rect(0, 0, 900, 2100), new Circle(new Point3d(450, 2300, 0), Vector3d.ZAxis, 100) }
                        : new Entity[] { DrawKit.Rect(0, 0, 900, 2100) };
                    var btr = (BlockTableRecord)tr.GetObject(DrawKit.DefineBlock(db, tr, "木门模板", parts), OpenMode.ForWrite);
                    DynamicBlocks.AddStretchParameter(btr, "门洞宽度", 900, new Point2d(890, -10), new Point2d(910, 2110), new Vector2d(1, 0));
                    DynamicBlocks.AddStretchParameter(btr, "门洞高度", 2100, new Point2d(-10, 2090), new Point2d(910, 2110), new Vector2d(0, 1));
                    if (style == "欧式木门")
                        DynamicBlocks.AddStretchParameter(btr, "外高度", 300, new Point2d(340, 2190), new Point2d(560, 2410), new Vector2d(0, 1));
                });
            }
        }

        [Theory]
        [InlineData("简约木门", 2000)]
        [InlineData("欧式木门", 2500)]
        public void INMM_inserts_the_door_of_the_chosen_style_sized_by_Door2Params(string style, double top)
        {
            MakeLibraries();
            DrawKit.Fresh();
            Door2Params.Instance.DoorWidth = 1000;
            Door2Params.Instance.DoorHeight = 2000;
            Door2Params.Instance.OuterHeight = 400;
            // What the window's tile click leaves for INMM.
            CommandData.PendingFileName = "门.dwg";
            CommandData.PendingStyle = style;

            AcadHost.Run("INMM\n0,0\n");

            var e = DrawKit.Each<BlockReference, Extents3d>(b => b.GeometricExtents).Single();
            Assert.Equal(new Point3d(0, 0, 0), e.MinPoint);
            Assert.Equal(new Point3d(1000, top, 0), e.MaxPoint);
        }
    }
}

using System.Linq;
using AcStandIn;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using GARTATRO.Common;
using GARTATRO.Module.Text.Models;
using Suite.Tests.Door;
using Xunit;

namespace Suite.Tests.Text
{
    [Collection("acad")]
    public class TextTests
    {
        [Fact]
        public void ZT_places_an_anonymous_block_holding_the_text_as_an_attribute_at_each_point()
        {
            DrawKit.Fresh();
            TextParams.Instance.LastAsBlock = true;
            TextParams.Instance.LastHeight = 50;
            TextParams.Instance.LastColorIndex = 3;

            AcadHost.Run("ZT\n左收口\n100,100\n300,100\n\n");

            var labels = DrawKit.Each<BlockReference, (string layer, Point3d pos, string block, AttributeDefinition att)>(b =>
            {
                var def = (BlockTableRecord)b.BlockTableRecord.GetObject(OpenMode.ForRead);
                var att = def.Cast<ObjectId>().Select(id => id.GetObject(OpenMode.ForRead)).OfType<AttributeDefinition>().Single();
                return (b.Layer, b.Position, def.Name, att);
            });
            Assert.Equal(2, labels.Count);
            Assert.Equal(new[] { new Point3d(100, 100, 0), new Point3d(300, 100, 0) }, labels.Select(l => l.pos).OrderBy(p => p.X).ToArray());
            Assert.All(labels, l =>
            {
                Assert.Equal(LayerConstants.LayerText, l.layer);
                Assert.StartsWith("*U", l.block);
                Assert.Equal("左收口", l.att.TextString);
                Assert.Equal(50, l.att.Height);
                Assert.Equal(3, l.att.Color.ColorIndex);
            });
            Assert.NotEqual(labels[0].block, labels[1].block);
        }

        [Fact]
        public void ZT_without_block_mode_places_plain_text_on_the_text_layer()
        {
            DrawKit.Fresh();
            TextParams.Instance.LastAsBlock = false;
            TextParams.Instance.LastHeight = 50;

            AcadHost.Run("ZT\n主卧 衣柜\n100,100\n\n");

            var text = DrawKit.Each<DBText, DBText>(t => t).Single();
            Assert.Equal("主卧 衣柜", text.TextString);
            Assert.Equal(LayerConstants.LayerText, text.Layer);
            Assert.Empty(DrawKit.Each<BlockReference, BlockReference>(b => b));
        }
    }
}

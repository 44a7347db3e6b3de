using System.Linq;
using AcStandIn;
using Autodesk.AutoCAD.DatabaseServices;
using GARTATRO.Common;
using GARTATRO.Module.Furniture.Models;
using Suite.Tests.Door;
using Xunit;

namespace Suite.Tests.FurnitureDrawings
{
    [Collection("acad")]
    public class DoorDividerTests
    {
        [Fact]
        public void FQ_draws_count_plus_one_dividers_across_the_span_on_the_zone_layer()
        {
            DrawKit.Fresh();
            AcadHost.Run("FQ\n1200,500\n0,900\n6\n");

            var lines = DrawKit.Each<Line, (double x, double y1, double y2, string layer)>(l => (l.StartPoint.X, l.StartPoint.Y, l.EndPoint.Y, l.Layer))
                .OrderBy(l => l.x).ToList();
            Assert.Equal(new[] { 0.0, 200, 400, 600, 800, 1000, 1200 }, lines.Select(l => l.x));
            // Every line runs from A.Y - ExtendBottom to A.Y + ExtendTop; B's Y is ignored.
            Assert.All(lines, l => Assert.Equal(500 - DoorDividerParams.Instance.ExtendBottom, l.y1, 6));
            Assert.All(lines, l => Assert.Equal(500 + DoorDividerParams.Instance.ExtendTop, l.y2, 6));
            Assert.All(lines, l => Assert.Equal(LayerConstants.LayerZoneLine, l.layer));
        }
    }
}

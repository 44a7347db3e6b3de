using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Suite.Tests.Door;

namespace Suite.Tests.Cabinet
{
    /// <summary>
    /// Reading what the cabinet commands leave: outlines as (x, y, w, h) and the XData records.
    /// </summary>
    internal static class CabKit
    {
        public const string StatApp = "CabinetApp_CabinetStatistics";

        public static (double x, double y, double w, double h) Box(Entity e)
        {
            Extents3d x = e.GeometricExtents;
            return (Math.Round(x.MinPoint.X, 3), Math.Round(x.MinPoint.Y, 3), Math.Round(x.MaxPoint.X - x.MinPoint.X, 3), Math.Round(x.MaxPoint.Y - x.MinPoint.Y, 3));
        }

        /// <summary>The values of one XData application (without the name), or null.</summary>
        public static object[] XData(Entity e, string app)
        {
            ResultBuffer rb = e.GetXDataForApplication(app);
            return rb?.AsArray().Skip(1).Select(v => v.Value).ToArray();
        }

        public static double Num(object[] vals, int i) => Convert.ToDouble(vals[i]);

        /// <summary>Statistics records of the labels (DBText) in model space.</summary>
        public static List<(string text, object[] vals, string id)> Labels(string app = StatApp) =>
            DrawKit.Each<DBText, (string, object[], string)>(t => (t.TextString, XData(t, app), XData(t, "CabinetApp_ID")?[0] as string))
                .Where(l => l.Item2 != null).ToList();

        /// <summary>Polylines of a layer: box, polyline thickness and the statistics record.</summary>
        public static List<((double x, double y, double w, double h) box, double thick, object[] vals)> Outlines(string layer) =>
            DrawKit.Each<Polyline, (string layer, (double, double, double, double) box, double thick, object[] vals)>(p => (p.Layer, Box(p), p.Thickness, XData(p, StatApp)))
                .Where(p => p.layer == layer).Select(p => (p.box, p.thick, p.vals)).ToList();

        /// <summary>Part records (CABINET_INNER_PART) as name, length, width, thickness, count.</summary>
        public static List<(string name, double len, double wid, double thk, int count)> Parts() =>
            DrawKit.Each<Polyline, object[]>(p => XData(p, StatApp)).Where(v => v != null && (string)v[0] == "CABINET_INNER_PART")
                .Select(v => ((string)v[1], Num(v, 2), Num(v, 3), Num(v, 4), Convert.ToInt32(v[5]))).ToList();
    }
}

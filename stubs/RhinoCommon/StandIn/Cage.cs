// Stand-in for the Rhino program, not Rhino: the Cage and CageEdit commands that the plug-in runs through scripts.
// A cage is a B-spline volume over a box (control points at the Greville positions, so the untouched cage maps
// every point onto itself); moving its grips and calling GripUpdate deforms the captive objects through it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Morphs;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace RhinoStandIn
{
    /// <summary>The geometry of a cage (a morph control) object.</summary>
    internal sealed class CageGeometry : GeometryBase
    {
        public BoundingBox Box;
        public int[] Count = new int[3], Degree = new int[3];
        public Point3d[,,] Points;

        public override ObjectType ObjectType => ObjectType.Cage;
        public override bool IsValid => Points != null && Box.IsValid;
        internal override IEnumerable<Point3d> BoxPoints() => Points.Cast<Point3d>();

        public static CageGeometry Create(BoundingBox box, int nx, int ny, int nz, int dx, int dy, int dz)
        {
            var c = new CageGeometry { Box = box, Count = new[] { Math.Max(2, nx), Math.Max(2, ny), Math.Max(2, nz) } };
            c.Degree = new[] { Math.Max(1, Math.Min(dx, c.Count[0] - 1)), Math.Max(1, Math.Min(dy, c.Count[1] - 1)), Math.Max(1, Math.Min(dz, c.Count[2] - 1)) };
            c.Points = new Point3d[c.Count[0], c.Count[1], c.Count[2]];
            var g = Enumerable.Range(0, 3).Select(a => Greville(c.Count[a], c.Degree[a])).ToArray();
            Vector3d d = box.Diagonal;
            for (int i = 0; i < c.Count[0]; i++)
                for (int j = 0; j < c.Count[1]; j++)
                    for (int k = 0; k < c.Count[2]; k++)
                        c.Points[i, j, k] = new Point3d(box.Min.X + d.X * g[0][i], box.Min.Y + d.Y * g[1][j], box.Min.Z + d.Z * g[2][k]);
            return c;
        }

        static double[] Greville(int n, int p)
        {
            var U = Nurbs.ClampedUniformKnots(n, p);
            return Enumerable.Range(0, n).Select(i => Enumerable.Range(i + 1, p).Sum(k => U[k]) / p).ToArray();
        }

        /// <summary>Box coordinates (0..1 inside) of a point.</summary>
        public Point3d Normalized(Point3d p)
        {
            Vector3d d = Box.Diagonal;
            return new Point3d(d.X > 0 ? (p.X - Box.Min.X) / d.X : 0, d.Y > 0 ? (p.Y - Box.Min.Y) / d.Y : 0, d.Z > 0 ? (p.Z - Box.Min.Z) / d.Z : 0);
        }

        public Point3d Evaluate(double u, double v, double w)
        {
            var prm = new[] { u, v, w }; var spans = new int[3]; var N = new double[3][];
            for (int a = 0; a < 3; a++)
            {
                var U = Nurbs.ClampedUniformKnots(Count[a], Degree[a]);
                double t = RhinoMath.Clamp(prm[a], 0, 1);
                spans[a] = Nurbs.FindSpan(Count[a], Degree[a], t, U);
                N[a] = Nurbs.BasisFuns(spans[a], t, Degree[a], U);
            }
            double x = 0, y = 0, z = 0;
            for (int a = 0; a <= Degree[0]; a++)
                for (int b = 0; b <= Degree[1]; b++)
                    for (int c = 0; c <= Degree[2]; c++)
                    {
                        double f = N[0][a] * N[1][b] * N[2][c];
                        var p = Points[spans[0] - Degree[0] + a, spans[1] - Degree[1] + b, spans[2] - Degree[2] + c];
                        x += f * p.X; y += f * p.Y; z += f * p.Z;
                    }
            return new Point3d(x, y, z);
        }

        public override GeometryBase Duplicate() => new CageGeometry { Box = Box, Count = (int[])Count.Clone(), Degree = (int[])Degree.Clone(), Points = (Point3d[,,])Points.Clone() };
        public override bool Transform(Transform xform)
        {
            foreach (int i in Enumerable.Range(0, Count[0])) foreach (int j in Enumerable.Range(0, Count[1])) foreach (int k in Enumerable.Range(0, Count[2])) Points[i, j, k] = xform * Points[i, j, k];
            return true;
        }

        public List<Point3d> GripPoints() => Points.Cast<Point3d>().ToList();
        public CageGeometry WithGrips(IList<Point3d> grips)
        {
            var c = (CageGeometry)Duplicate(); int n = 0;
            for (int i = 0; i < Count[0]; i++) for (int j = 0; j < Count[1]; j++) for (int k = 0; k < Count[2]; k++) c.Points[i, j, k] = grips[n++];
            return c;
        }
    }

    /// <summary>Space through a cage: a point keeps its box coordinates in the moved cage (outside the box it keeps its offset).</summary>
    internal sealed class CageMorph : SpaceMorph
    {
        readonly CageGeometry m_original, m_moved;
        public CageMorph(CageGeometry original, CageGeometry moved) { m_original = original; m_moved = moved; }
        public override Point3d MorphPoint(Point3d point)
        {
            var n = m_original.Normalized(point);
            var c = new Point3d(RhinoMath.Clamp(n.X, 0, 1), RhinoMath.Clamp(n.Y, 0, 1), RhinoMath.Clamp(n.Z, 0, 1));
            var inside = m_original.Evaluate(c.X, c.Y, c.Z);
            return m_moved.Evaluate(c.X, c.Y, c.Z) + (point - inside);
        }
    }

    /// <summary>Captives of each cage: their geometry when they were captured, and how to morph them.</summary>
    internal static class Cages
    {
        internal sealed class Binding
        {
            public CageGeometry Original;
            public Dictionary<Guid, GeometryBase> Captives = new Dictionary<Guid, GeometryBase>();
            public bool PreserveStructure;
        }
        internal static readonly Dictionary<Guid, Binding> Bindings = new Dictionary<Guid, Binding>();

        /// <summary>After a cage's grips moved: each captive becomes its captured geometry morphed through the cage.</summary>
        internal static void Apply(RhinoDoc doc, RhinoObject cage)
        {
            if (!Bindings.TryGetValue(cage.Id, out var b) || !(cage.Geometry is CageGeometry moved)) return;
            var morph = new CageMorph(b.Original, moved) { PreserveStructure = b.PreserveStructure };
            foreach (var kv in b.Captives)
            {
                var obj = doc.Objects.FindId(kv.Key);
                if (obj == null) continue;
                var g = kv.Value.Duplicate();
                if (morph.Morph(g)) doc.Objects.ReplaceGeometry(obj, g, false);
            }
        }

        internal static void Register()
        {
            HostCommands.AddCommand("Cage", (d, m) => Cage(d));
            HostCommands.AddCommand("CageEdit", (d, m) => CageEdit(d));
        }

        static Result Cage(RhinoDoc doc)
        {
            var opts = new[] { "XPointCount", "YPointCount", "ZPointCount", "XDegree", "YDegree", "ZDegree" };
            var values = new[] { 4, 4, 4, 3, 3, 3 };
            var ints = opts.Select((o, i) => new OptionInteger(values[i], i < 3 ? 2 : 1, i < 3 ? 200 : 11)).ToArray();
            var pts = new List<Point3d>();
            using (var gp = new GetPoint())
            {
                while (pts.Count < 3)
                {
                    gp.ClearCommandOptions();
                    for (int i = 0; i < opts.Length; i++) { var oi = ints[i]; gp.AddOptionInteger(new LocalizeStringPair(opts[i], opts[i]), ref oi); }
                    gp.SetCommandPrompt(pts.Count == 0 ? "First corner of cage box" : pts.Count == 1 ? "Other corner of base" : "Height");
                    gp.AcceptNumber(pts.Count == 2, false);
                    var r = gp.Get();
                    if (r == GetResult.Option) continue;
                    if (r == GetResult.Number) { pts.Add(new Point3d(pts[1].X, pts[1].Y, pts[0].Z + gp.Number())); continue; }
                    if (r != GetResult.Point) return Result.Cancel;
                    pts.Add(gp.Point());
                }
            }
            var box = new BoundingBox(new Point3d(Math.Min(pts[0].X, pts[1].X), Math.Min(pts[0].Y, pts[1].Y), Math.Min(pts[0].Z, pts[2].Z)),
                                      new Point3d(Math.Max(pts[0].X, pts[1].X), Math.Max(pts[0].Y, pts[1].Y), Math.Max(pts[0].Z, pts[2].Z)));
            if (!box.IsValid || box.Diagonal.X <= 0 || box.Diagonal.Y <= 0 || box.Diagonal.Z <= 0) { HostIO.WriteLine("The cage box is flat."); return Result.Failure; }
            var cage = CageGeometry.Create(box, ints[0].CurrentValue, ints[1].CurrentValue, ints[2].CurrentValue, ints[3].CurrentValue, ints[4].CurrentValue, ints[5].CurrentValue);
            var id = doc.Objects.AddObject(cage, null, false);
            HostIO.WriteLine($"Cage {id}: {cage.Count[0]}x{cage.Count[1]}x{cage.Count[2]} points.");
            return Result.Success;
        }

        static Result CageEdit(RhinoDoc doc)
        {
            List<RhinoObject> captives;
            using (var go = new GetObject())
            {
                go.SetCommandPrompt("Select captive objects");
                go.SetCustomGeometryFilter((o, g, c) => !(g is CageGeometry));
                go.EnablePreSelect(false, true);
                if (go.GetMultiple(1, 0) != GetResult.Object) return Result.Cancel;
                captives = Enumerable.Range(0, go.ObjectCount).Select(i => go.Object(i).Object()).ToList();
            }
            RhinoObject control;
            using (var go = new GetObject())
            {
                go.SetCommandPrompt("Select control object");
                go.SetCustomGeometryFilter((o, g, c) => g is CageGeometry);
                go.EnablePreSelect(false, true);
                if (go.GetMultiple(1, 1) != GetResult.Object) return Result.Cancel;
                control = go.Object(0).Object();
            }
            bool preserve = false;
            using (var opt = new GetOption())
            {
                var deformation = new[] { new LocalizeStringPair("Accurate", "Accurate"), new LocalizeStringPair("Fast", "Fast") };
                var toggle = new OptionToggle(false, new LocalizeStringPair("No", "No"), new LocalizeStringPair("Yes", "Yes"));
                while (true)
                {
                    opt.ClearCommandOptions();
                    opt.AddOptionList(new LocalizeStringPair("Deformation", "Deformation"), deformation, 0);
                    opt.AddOptionToggle(new LocalizeStringPair("PreserveStructure", "PreserveStructure"), ref toggle);
                    opt.AddOption(new LocalizeStringPair("Global", "Global"));
                    opt.AddOption(new LocalizeStringPair("Local", "Local"));
                    opt.SetCommandPrompt("Region to edit");
                    opt.AcceptNothing(true);
                    var r = opt.Get();
                    if (r == GetResult.Option) continue;
                    if (r == GetResult.Nothing) break;
                    return Result.Cancel;
                }
                preserve = toggle.CurrentValue;
            }
            var binding = new Binding { Original = (CageGeometry)control.Geometry.Duplicate(), PreserveStructure = preserve };
            foreach (var c in captives) binding.Captives[c.Id] = c.Geometry.Duplicate();
            Bindings[control.Id] = binding;
            HostIO.WriteLine($"{captives.Count} captive object(s) on cage {control.Id}.");
            return Result.Success;
        }
    }
}

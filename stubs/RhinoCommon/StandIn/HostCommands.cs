// Stand-in for the Rhino program, not Rhino: the console host's own commands, to make input and read results
// (Line, Polyline, InterpCrv, Box, Sphere, Open, Save, List, SelAll, SelNone, Delete, Undo, Toolbar, Commands).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace RhinoStandIn
{
    internal sealed class HostCommand : Command
    {
        readonly string m_name; readonly Func<RhinoDoc, RunMode, Result> m_run;
        public HostCommand(string name, Func<RhinoDoc, RunMode, Result> run) { m_name = name; m_run = run; }
        public override string EnglishName => m_name;
        protected override Result RunCommand(RhinoDoc doc, RunMode mode) => m_run(doc, mode);
    }

    internal static class HostCommands
    {
        static string F(double x) => x.ToString("0.######", CultureInfo.InvariantCulture);
        static string F(Point3d p) => $"{F(p.X)},{F(p.Y)},{F(p.Z)}";

        internal static void AddCommand(string name, Func<RhinoDoc, RunMode, Result> run)
        {
            if (Command.Find(name) == null) Command.s_registry.Add(new HostCommand(name, run));
        }

        internal static void Register()
        {
            void Add(string name, Func<RhinoDoc, RunMode, Result> run) => AddCommand(name, run);
            Cages.Register();
            Add("Line", (d, m) => Line(d));
            Add("Polyline", (d, m) => Points(d, false));
            Add("InterpCrv", (d, m) => Points(d, true));
            Add("Box", (d, m) => Box(d));
            Add("Sphere", (d, m) => Sphere(d));
            Add("Open", (d, m) => Open(d));
            Add("Save", (d, m) => Save(d));
            Add("SaveAs", (d, m) => Save(d));
            Add("List", (d, m) => List(d));
            Add("SelAll", (d, m) => { foreach (var o in d.Objects) o.Select(true); return Result.Success; });
            Add("SelNone", (d, m) => { d.Objects.UnselectAll(); return Result.Success; });
            Add("Delete", (d, m) => Delete(d));
            Add("Undo", (d, m) => { d.EndActiveRecord(true); bool ok = d.Undo(); HostIO.WriteLine(ok ? "Undone." : "Nothing to undo."); return ok ? Result.Success : Result.Nothing; });
            Add("Toolbar", (d, m) => Toolbar());
            Add("MeshSplit", (d, m) => MeshSplit(d));
            Add("Commands", (d, m) => { HostIO.WriteLine(string.Join(" ", Command.s_registry.Select(c => c.EnglishName).OrderBy(n => n))); return Result.Success; });
        }

        static bool GetPoint(string prompt, bool acceptNothing, out Point3d p)
        {
            using (var gp = new GetPoint())
            {
                gp.SetCommandPrompt(prompt); gp.AcceptNothing(acceptNothing);
                var r = gp.Get(); p = gp.Point();
                return r == GetResult.Point;
            }
        }

        static bool GetNumber(string prompt, out double x)
        {
            using (var go = new GetOption())
            {
                go.SetCommandPrompt(prompt); go.AcceptNumber(true, false);
                var r = go.Get(); x = go.Number();
                return r == GetResult.Number;
            }
        }

        static Result Line(RhinoDoc doc)
        {
            if (!GetPoint("Start of line", false, out Point3d a)) return Result.Cancel;
            if (!GetPoint("End of line", false, out Point3d b)) return Result.Cancel;
            var id = doc.Objects.AddLine(new Line(a, b));
            if (id == Guid.Empty) return Result.Failure;
            HostIO.WriteLine("Added " + id); doc.Views.Redraw();
            return Result.Success;
        }

        static Result Points(RhinoDoc doc, bool interpolate)
        {
            var pts = new List<Point3d>();
            while (GetPoint(pts.Count == 0 ? "Start of curve" : "Next point (Enter when done)", pts.Count > 0, out Point3d p)) pts.Add(p);
            if (pts.Count < 2) return Result.Cancel;
            // ending on the start point closes the curve (an interpolated one smoothly, through the seam)
            bool closed = pts.Count > 3 && pts[0].DistanceTo(pts[pts.Count - 1]) <= RhinoMath.ZeroTolerance;
            Curve c = interpolate ? Curve.CreateInterpolatedCurve(pts, 3, closed ? CurveKnotStyle.ChordPeriodic : CurveKnotStyle.Chord) : new PolylineCurve(pts);
            var id = c == null ? Guid.Empty : doc.Objects.AddCurve(c);
            if (id == Guid.Empty) return Result.Failure;
            HostIO.WriteLine("Added " + id); doc.Views.Redraw();
            return Result.Success;
        }

        static Result Box(RhinoDoc doc)
        {
            if (!GetPoint("First corner of base", false, out Point3d a)) return Result.Cancel;
            if (!GetPoint("Other corner of base", false, out Point3d b)) return Result.Cancel;
            if (!GetNumber("Height", out double h)) return Result.Cancel;
            var brep = CreateBox(new Point3d(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Min(a.Z, a.Z + h)), new Point3d(Math.Max(a.X, b.X), Math.Max(a.Y, b.Y), Math.Max(a.Z, a.Z + h)));
            if (brep == null) return Result.Failure;
            var id = doc.Objects.AddBrep(brep);
            HostIO.WriteLine("Added " + id); doc.Views.Redraw();
            return Result.Success;
        }

        /// <summary>A closed box of six planar faces whose normals point out.</summary>
        internal static Brep CreateBox(Point3d min, Point3d max)
        {
            if (!(max.X > min.X) || !(max.Y > min.Y) || !(max.Z > min.Z)) return null;
            double[] xs = { min.X, max.X }, ys = { min.Y, max.Y }, zs = { min.Z, max.Z };
            Point3d C(int i, int j, int k) => new Point3d(xs[i], ys[j], zs[k]);
            var b = new Brep();
            void Face(Point3d p00, Point3d p10, Point3d p01, Point3d p11)
            {
                var cv = new Point3d[2, 2]; cv[0, 0] = p00; cv[1, 0] = p10; cv[0, 1] = p01; cv[1, 1] = p11;
                b.AddFace(new NurbsSurface(1, 1, cv, null, new double[] { 0, 0, 1, 1 }, new double[] { 0, 0, 1, 1 }));
            }
            Face(C(0, 0, 0), C(0, 1, 0), C(1, 0, 0), C(1, 1, 0)); // bottom, normal -Z
            Face(C(0, 0, 1), C(1, 0, 1), C(0, 1, 1), C(1, 1, 1)); // top, +Z
            Face(C(0, 0, 0), C(1, 0, 0), C(0, 0, 1), C(1, 0, 1)); // front, -Y
            Face(C(1, 1, 0), C(0, 1, 0), C(1, 1, 1), C(0, 1, 1)); // back, +Y
            Face(C(0, 1, 0), C(0, 0, 0), C(0, 1, 1), C(0, 0, 1)); // left, -X
            Face(C(1, 0, 0), C(1, 1, 0), C(1, 0, 1), C(1, 1, 1)); // right, +X
            return b;
        }

        static Result Sphere(RhinoDoc doc)
        {
            if (!GetPoint("Center of sphere", false, out Point3d c)) return Result.Cancel;
            if (!GetNumber("Radius", out double r) || !(r > 0)) return Result.Cancel;
            var id = doc.Objects.AddBrep(CreateSphere(c, r));
            HostIO.WriteLine("Added " + id); doc.Views.Redraw();
            return Result.Success;
        }

        /// <summary>The exact rational sphere: a full circle (u) times a half circle (v, south to north pole).</summary>
        internal static Brep CreateSphere(Point3d center, double radius)
        {
            double s = Math.Sqrt(0.5);
            double[] cx = { 1, 1, 0, -1, -1, -1, 0, 1, 1 }, cy = { 0, 1, 1, 1, 0, -1, -1, -1, 0 }, cw = { 1, s, 1, s, 1, s, 1, s, 1 };
            double[] mx = { 0, 1, 1, 1, 0 }, mz = { -1, -1, 0, 1, 1 }, mw = { 1, s, 1, s, 1 };
            var cv = new Point3d[9, 5]; var w = new double[9, 5];
            for (int i = 0; i < 9; i++)
                for (int j = 0; j < 5; j++)
                {
                    cv[i, j] = new Point3d(center.X + radius * cx[i] * mx[j], center.Y + radius * cy[i] * mx[j], center.Z + radius * mz[j]);
                    w[i, j] = cw[i] * mw[j];
                }
            double P = Math.PI;
            var ku = new[] { 0, 0, 0, P / 2, P / 2, P, P, 1.5 * P, 1.5 * P, 2 * P, 2 * P, 2 * P };
            var kv = new[] { -P / 2, -P / 2, -P / 2, 0, 0, P / 2, P / 2, P / 2 };
            var b = new Brep(); b.AddFace(new NurbsSurface(2, 2, cv, w, ku, kv));
            return b;
        }

        static string AskPath(string prompt, string current)
        {
            var line = HostIO.Ask(current == null ? prompt : $"{prompt} <{current}>");
            if (line == null || HostIO.IsCancel(line)) return null;
            line = line.Trim().Trim('"');
            return line.Length == 0 ? current : line;
        }

        static Result Open(RhinoDoc doc)
        {
            var path = AskPath("File to open", null);
            if (path == null) return Result.Cancel;
            if (!File.Exists(path)) { HostIO.WriteLine("File not found: " + path); return Result.Failure; }
            var nd = RhinoDoc.CreateNew();
            RhinoDoc.RaiseBeginOpen(nd, path, false);
            try { Rhino.FileIO.File3dmAccess.Read(nd, path); }
            catch (Exception ex) { HostIO.WriteLine("Open failed: " + ex.Message); return Result.Failure; }
            nd.Path = Path.GetFullPath(path); nd.Modified = false;
            RhinoDoc.RaiseEndOpen(nd, path, false);
            HostIO.WriteLine($"Opened {path}: {nd.Objects.Count} objects.");
            return Result.Success;
        }

        static Result Save(RhinoDoc doc)
        {
            var path = AskPath("File to save", doc.Path);
            if (path == null) return Result.Cancel;
            RhinoDoc.RaiseBeginSave(doc, path);
            try { Rhino.FileIO.File3dmAccess.Write(doc, path); }
            catch (Exception ex) { HostIO.WriteLine("Save failed: " + ex.Message); return Result.Failure; }
            doc.Path = Path.GetFullPath(path); doc.Modified = false;
            RhinoDoc.RaiseEndSave(doc, path);
            HostIO.WriteLine($"Saved {path}: {doc.Objects.Count} objects.");
            return Result.Success;
        }

        static Result Delete(RhinoDoc doc)
        {
            var sel = doc.Objects.GetSelectedObjects(false, false).ToList();
            if (sel.Count == 0)
            {
                using (var go = new GetObject())
                {
                    go.SetCommandPrompt("Select objects to delete");
                    if (go.GetMultiple(1, 0) != GetResult.Object) return Result.Cancel;
                    sel = Enumerable.Range(0, go.ObjectCount).Select(i => go.Object(i).Object()).ToList();
                }
            }
            int n = sel.Count(o => doc.Objects.Delete(o, true));
            HostIO.WriteLine($"{n} object(s) deleted.");
            doc.Views.Redraw();
            return Result.Success;
        }

        static List<RhinoObject> GetObjects(string prompt, ObjectType filter)
        {
            using (var go = new GetObject())
            {
                go.SetCommandPrompt(prompt); go.GeometryFilter = filter;
                if (go.GetMultiple(1, 0) != GetResult.Object) return null;
                return Enumerable.Range(0, go.ObjectCount).Select(i => go.Object(i).Object()).ToList();
            }
        }

        /// <summary>Splits meshes with cutting meshes; the pieces replace each split mesh and stay selected.</summary>
        static Result MeshSplit(RhinoDoc doc)
        {
            var targets = GetObjects("Select meshes to split", ObjectType.Mesh);
            if (targets == null) return Result.Cancel;
            var cutters = GetObjects("Select cutting meshes", ObjectType.Mesh);
            if (cutters == null) return Result.Cancel;
            doc.Objects.UnselectAll();
            int made = 0;
            foreach (var t in targets)
            {
                var pieces = ((Mesh)t.Geometry).Split(cutters.Where(c => c != t).Select(c => (Mesh)c.Geometry));
                if (pieces == null || pieces.Length < 2) continue;
                foreach (var p in pieces) { var id = doc.Objects.AddMesh(p, t.Attributes); doc.Objects.Select(id, true); made++; }
                doc.Objects.Delete(t, true);
            }
            HostIO.WriteLine(made == 0 ? "The meshes were not split." : $"{made} pieces.");
            return made == 0 ? Result.Nothing : Result.Success;
        }

        static Result Toolbar()
        {
            while (true)
            {
                var line = HostIO.Ask("Toolbar option ( Toolbar Show Hide )");
                if (line == null || HostIO.IsCancel(line)) return Result.Cancel;
                var t = line.Trim().TrimStart('_');
                if (t.Length == 0) return Result.Nothing;
                if (t.Equals("Toolbar", StringComparison.OrdinalIgnoreCase))
                {
                    var name = HostIO.Ask("Toolbar collection name");
                    if (name == null) return Result.Cancel;
                    HostIO.WriteLine($"Toolbar collection \"{name.Trim()}\" is not open: the console host shows no toolbars.");
                }
                else if (t.Equals("Show", StringComparison.OrdinalIgnoreCase) || t.Equals("Hide", StringComparison.OrdinalIgnoreCase))
                {
                    var name = HostIO.Ask($"Toolbar to {t.ToLowerInvariant()}");
                    if (name == null) return Result.Cancel;
                    HostIO.WriteLine($"Toolbar \"{name.Trim()}\" not found.");
                }
            }
        }

        static Result List(RhinoDoc doc)
        {
            int n = 0;
            foreach (var o in doc.Objects)
            {
                n++;
                var g = o.Geometry; var bb = g.GetBoundingBox(true);
                string layer = doc.Layers[o.Attributes.LayerIndex]?.FullPath ?? "?";
                HostIO.WriteLine($"#{o.Id} {TypeName(o)} layer=\"{layer}\" name=\"{o.Name}\"{(o.IsHidden ? " hidden" : "")}{(o.IsSelected(false) > 0 ? " selected" : "")}");
                HostIO.WriteLine($"    box {F(bb.Min)} - {F(bb.Max)}; {Summary(g)}");
                var us = o.Attributes.GetUserStrings();
                if (us.Count > 0) HostIO.WriteLine("    user strings: " + string.Join("; ", us.AllKeys.Select(k => $"{k}={us[k]}")));
            }
            HostIO.WriteLine($"{n} object(s).");
            return Result.Success;
        }

        static string TypeName(RhinoObject o) => o.Geometry is PointGeometry ? "Point" : o.Geometry is CageGeometry ? "Cage" : o.Geometry.GetType().Name;

        internal static string Summary(GeometryBase g)
        {
            switch (g)
            {
                case PolylineCurve pc: return $"points {pc.PointCount}, length {F(pc.GetLength())}{(pc.IsClosed ? ", closed" : "")}";
                case NurbsCurve nc: return $"degree {nc.Degree}, control points {nc.PointCount}, length {F(nc.GetLength())}{(nc.IsClosed ? ", closed" : "")}";
                case Curve c: return $"length {F(c.GetLength())}";
                case Brep b:
                    {
                        var m = b.ToMesh(32); m.VolumeCentroid(out double v, out _);
                        bool solid = b.IsSolid;
                        return $"faces {b.Faces.Count}, area {F(m.Area())}{(solid ? $", solid, volume {F(Math.Abs(v))}" : ", open")}";
                    }
                case Surface s: return $"surface, area {F(Brep.CreateFromSurface(s).ToMesh(32).Area())}";
                case Mesh m: return $"vertices {m.m_v.Count}, faces {m.m_f.Count}, area {F(m.Area())}";
                case PointGeometry p: return $"location {F(p.Location)}";
                case PointCloud pc: return $"points {pc.Count}";
                case TextDot td: return $"text \"{td.Text}\" at {F(td.Point)}";
                case AnnotationBase a: return $"text \"{a.PlainText}\"";
                case CageGeometry cg: return $"cage points {cg.Count[0]}x{cg.Count[1]}x{cg.Count[2]}, degrees {cg.Degree[0]},{cg.Degree[1]},{cg.Degree[2]}";
                default: return g.GetType().Name;
            }
        }
    }
}

namespace Rhino.FileIO
{
    /// <summary>The host's door into the document file (File3dm keeps the reading and writing).</summary>
    internal static class File3dmAccess
    {
        public static void Read(RhinoDoc doc, string path) => File3dm.ReadInto(doc, path, false, Rhino.PlugIns.PlugIn.s_loaded);
        public static void Write(RhinoDoc doc, string path) => File3dm.Write(doc, path, Rhino.PlugIns.PlugIn.s_loaded);
    }
}

// Stand-in for RhinoCommon (the Rhino API), not Rhino: the stand-in's own JSON encoding of geometry, attributes,
// layers and archived values (used by ToJSON/FromJSON, ArchivableDictionary and the document file).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using Rhino;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Runtime;
using Dict = System.Collections.Generic.Dictionary<string, object>;

namespace RhinoStandIn
{
    internal static class ArchiveFormat
    {
        static List<object> P(Point3d p) => new List<object> { p.X, p.Y, p.Z };
        static Point3d P(object o) { var l = Json.L(o); return new Point3d(Json.D(l[0]), Json.D(l[1]), Json.D(l[2])); }
        static List<object> Pts(IEnumerable<Point3d> pts) => pts.Select(p => (object)P(p)).ToList();
        static List<Point3d> Pts(object o) => Json.L(o).Select(P).ToList();
        static List<object> Nums(IEnumerable<double> v) => v.Select(x => (object)x).ToList();
        static double[] Nums(object o) => o == null ? null : Json.L(o).Select(Json.D).ToArray();
        static string C(Color c) => c.ToArgb().ToString("X8");
        static Color C(object o) => o == null ? Color.Black : Color.FromArgb(int.Parse((string)o, NumberStyles.HexNumber));
        static List<object> Xf(Transform t) { var l = new List<object>(); for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) l.Add(t[r, c]); return l; }
        static Transform Xf(object o) { var l = Json.L(o); var t = new Transform(); for (int i = 0; i < 16; i++) t[i / 4, i % 4] = Json.D(l[i]); return t; }
        static List<object> Pl(Plane p) => new List<object> { P(p.Origin), P((Point3d)p.XAxis), P((Point3d)p.YAxis), P((Point3d)p.ZAxis) };
        static Plane Pl(object o) { var l = Json.L(o); return new Plane { Origin = P(l[0]), XAxis = (Vector3d)P(l[1]), YAxis = (Vector3d)P(l[2]), ZAxis = (Vector3d)P(l[3]) }; }

        // ---- common objects ----
        public static Dict Write(CommonObject obj)
        {
            var d = new Dict { ["type"] = obj.GetType().Name };
            switch (obj)
            {
                case NurbsCurve nc:
                    d["degree"] = nc.m_deg; d["points"] = Pts(nc.m_cv); d["knots"] = Nums(nc.m_knots);
                    if (nc.m_w != null) d["weights"] = Nums(nc.m_w);
                    break;
                case PolylineCurve pc: d["points"] = Pts(pc.m_pts); d["parameters"] = Nums(pc.m_t); break;
                case NurbsSurface ns: WriteSurface(d, ns); break;
                case Extrusion ex: WriteSurface(d, ex.m_srf); break;
                case Brep b:
                    d["faces"] = b.m_faces.Select(f =>
                    {
                        var fd = new Dict(); WriteSurface(fd, f.m_srf);
                        if (f.m_trim != null) fd["trim"] = Write(f.m_trim);
                        if (f.m_loops != null) fd["loops"] = f.m_loops.Select(c => (object)Write(c)).ToList();
                        return (object)fd;
                    }).ToList();
                    break;
                case Mesh m: d["vertices"] = Pts(m.m_v); d["faces"] = m.m_f.Select(f => (object)f.Select(i => (object)i).ToList()).ToList(); break;
                case SubD s: d["mesh"] = Write(s.m_mesh); break;
                case PointCloud pcl: d["points"] = Pts(pcl.m_points); break;
                case PointGeometry pg: d["location"] = P(pg.Location); break;
                case TextDot td: d["text"] = td.Text; d["secondaryText"] = td.SecondaryText; d["location"] = P(td.Point); d["fontHeight"] = td.FontHeight; break;
                case Leader ld: d["text"] = ld.PlainText; d["plane"] = Pl(ld.m_plane); d["height"] = ld.TextHeight; d["points"] = Pts(ld.m_points); break;
                case TextEntity te: d["text"] = te.PlainText; d["plane"] = Pl(te.m_plane); d["height"] = te.TextHeight; break;
                case InstanceReferenceGeometry ir: d["definition"] = ir.ParentIdefId.ToString(); d["xform"] = Xf(ir.Xform); break;
                case Layer l:
                    d["id"] = l.Id.ToString(); d["name"] = l.Name; d["parent"] = l.ParentLayerId.ToString(); d["color"] = C(l.Color);
                    d["visible"] = l.IsVisible; d["locked"] = l.IsLocked;
                    break;
                case ObjectAttributes a:
                    d["name"] = a.Name; d["layer"] = a.LayerIndex; d["color"] = C(a.ObjectColor); d["colorSource"] = a.ColorSource.ToString();
                    d["visible"] = a.Visible; d["groups"] = a.m_groups.Select(g => (object)g).ToList();
                    var us = new Dict(); foreach (string k in a.m_user) us[k] = a.m_user[k]; d["userStrings"] = us;
                    break;
                default: throw new NotSupportedException("No JSON form for " + obj.GetType().Name);
            }
            return d;
        }

        static void WriteSurface(Dict d, NurbsSurface s)
        {
            d["degreeU"] = s.m_du; d["degreeV"] = s.m_dv; d["countU"] = s.CvCountU; d["countV"] = s.CvCountV;
            d["points"] = Pts(s.m_cv.Cast<Point3d>()); d["knotsU"] = Nums(s.m_ku); d["knotsV"] = Nums(s.m_kv);
            if (s.m_w != null) d["weights"] = Nums(s.m_w.Cast<double>());
        }

        static NurbsSurface ReadSurface(Dict d)
        {
            int nu = Json.I(d["countU"]), nv = Json.I(d["countV"]);
            var pts = Pts(d["points"]); var cv = new Point3d[nu, nv];
            for (int i = 0; i < nu; i++) for (int j = 0; j < nv; j++) cv[i, j] = pts[i * nv + j];
            double[,] w = null; var wl = Nums(Json.Get(d, "weights"));
            if (wl != null) { w = new double[nu, nv]; for (int i = 0; i < nu; i++) for (int j = 0; j < nv; j++) w[i, j] = wl[i * nv + j]; }
            return new NurbsSurface(Json.I(d["degreeU"]), Json.I(d["degreeV"]), cv, w, Nums(d["knotsU"]), Nums(d["knotsV"]));
        }

        public static CommonObject Read(Dict d)
        {
            string type = (string)Json.Get(d, "type");
            switch (type)
            {
                case "NurbsCurve": return new NurbsCurve(Json.I(d["degree"]), Pts(d["points"]).ToArray(), Nums(Json.Get(d, "weights")), Nums(d["knots"]));
                case "PolylineCurve": return new PolylineCurve(Pts(d["points"]), Nums(d["parameters"]).ToList());
                case "NurbsSurface": return ReadSurface(d);
                case "Extrusion": return new Extrusion(ReadSurface(d));
                case "Brep":
                    {
                        var b = new Brep();
                        foreach (var fo in Json.L(d["faces"]))
                        {
                            var fd = Json.O(fo);
                            var trim = Json.Get(fd, "trim") is Dict td ? (Mesh)Read(td) : null;
                            var loops = Json.Get(fd, "loops") is List<object> ll ? ll.Select(x => (Curve)Read(Json.O(x))).ToList() : null;
                            b.AddFace(ReadSurface(fd), trim, loops);
                        }
                        return b;
                    }
                case "Mesh":
                    {
                        var m = new Mesh(); m.m_v.AddRange(Pts(d["vertices"]));
                        foreach (var f in Json.L(d["faces"])) m.m_f.Add(Json.L(f).Select(Json.I).ToArray());
                        return m;
                    }
                case "SubD": return new SubD((Mesh)Read(Json.O(d["mesh"])));
                case "PointCloud": return new PointCloud(Pts(d["points"]));
                case "PointGeometry": return new PointGeometry(P(d["location"]));
                case "TextDot": return new TextDot((string)d["text"], P(d["location"])) { SecondaryText = (string)Json.Get(d, "secondaryText"), FontHeight = Json.I(Json.Get(d, "fontHeight") ?? 14.0) };
                case "Leader": return new Leader { PlainText = (string)d["text"], m_plane = Pl(d["plane"]), TextHeight = Json.D(d["height"]), m_points = Pts(d["points"]) };
                case "TextEntity": return new TextEntity { PlainText = (string)d["text"], m_plane = Pl(d["plane"]), TextHeight = Json.D(d["height"]) };
                case "InstanceReferenceGeometry": return new InstanceReferenceGeometry(Guid.Parse((string)d["definition"]), Xf(d["xform"]));
                case "Layer":
                    return new Layer
                    {
                        Id = Guid.Parse((string)d["id"]), Name = (string)d["name"], ParentLayerId = Guid.Parse((string)d["parent"]),
                        Color = C(Json.Get(d, "color")), IsVisible = (bool)(Json.Get(d, "visible") ?? true), IsLocked = (bool)(Json.Get(d, "locked") ?? false),
                    };
                case "ObjectAttributes":
                    {
                        var a = new ObjectAttributes
                        {
                            Name = (string)Json.Get(d, "name") ?? "", LayerIndex = Json.I(Json.Get(d, "layer") ?? 0.0), ObjectColor = C(Json.Get(d, "color")),
                            Visible = (bool)(Json.Get(d, "visible") ?? true),
                        };
                        if (Json.Get(d, "colorSource") is string cs && Enum.TryParse(cs, out ObjectColorSource src)) a.ColorSource = src;
                        foreach (var g in Json.L(Json.Get(d, "groups"))) a.m_groups.Add(Json.I(g));
                        if (Json.Get(d, "userStrings") is Dict us) foreach (var kv in us) a.m_user[kv.Key] = (string)kv.Value;
                        return a;
                    }
                default: return null;
            }
        }

        // ---- archived values (ArchivableDictionary) ----
        public static bool CanWrite(object v) =>
            v is string || v is bool || v is int || v is double || v is float || v is Guid || v is Point3d || v is Vector3d || v is Plane
            || v is Transform || v is ArchivableDictionary || v is CommonObject || v is byte[]
            || (v is System.Collections.IEnumerable e && !(v is string) && e.Cast<object>().All(CanWrite));

        public static object WriteValue(object v)
        {
            switch (v)
            {
                case null: return null;
                case string s: return new Dict { ["t"] = "s", ["v"] = s };
                case bool b: return new Dict { ["t"] = "b", ["v"] = b };
                case int i: return new Dict { ["t"] = "i", ["v"] = (double)i };
                case float f: return new Dict { ["t"] = "f", ["v"] = (double)f };
                case double x: return new Dict { ["t"] = "d", ["v"] = x };
                case Guid g: return new Dict { ["t"] = "g", ["v"] = g.ToString() };
                case Point3d p: return new Dict { ["t"] = "p", ["v"] = P(p) };
                case Vector3d vv: return new Dict { ["t"] = "v", ["v"] = P((Point3d)vv) };
                case Plane pl: return new Dict { ["t"] = "pl", ["v"] = Pl(pl) };
                case Transform xf: return new Dict { ["t"] = "x", ["v"] = Xf(xf) };
                case byte[] bytes: return new Dict { ["t"] = "bytes", ["v"] = Convert.ToBase64String(bytes) };
                case ArchivableDictionary ad: return new Dict { ["t"] = "dict", ["v"] = WriteDictionary(ad) };
                case CommonObject co: return new Dict { ["t"] = "obj", ["v"] = Write(co) };
                case System.Collections.IEnumerable e: return new Dict { ["t"] = "list", ["v"] = e.Cast<object>().Select(WriteValue).ToList() };
            }
            throw new NotSupportedException("Cannot archive " + v.GetType().Name);
        }

        public static object ReadValue(object o)
        {
            var d = Json.O(o); if (d == null) return null;
            object v = Json.Get(d, "v");
            switch ((string)Json.Get(d, "t"))
            {
                case "s": return (string)v;
                case "b": return (bool)v;
                case "i": return Json.I(v);
                case "f": return (float)Json.D(v);
                case "d": return Json.D(v);
                case "g": return Guid.Parse((string)v);
                case "p": return P(v);
                case "v": return (Vector3d)P(v);
                case "pl": return Pl(v);
                case "x": return Xf(v);
                case "bytes": return Convert.FromBase64String((string)v);
                case "dict": return ReadDictionary(Json.O(v));
                case "obj": return Read(Json.O(v));
                case "list": return Json.L(v).Select(ReadValue).ToArray();
            }
            return null;
        }

        public static Dict WriteDictionary(ArchivableDictionary ad)
        {
            var items = new Dict();
            foreach (var kv in ad) items[kv.Key] = WriteValue(kv.Value);
            return new Dict { ["version"] = ad.Version, ["name"] = ad.Name, ["items"] = items };
        }

        public static ArchivableDictionary ReadDictionary(Dict d)
        {
            if (d == null) return null;
            var ad = new ArchivableDictionary(Json.I(Json.Get(d, "version") ?? 1.0), (string)Json.Get(d, "name") ?? "");
            if (Json.Get(d, "items") is Dict items) foreach (var kv in items) ad.Set(kv.Key, ReadValue(kv.Value));
            return ad;
        }
    }
}

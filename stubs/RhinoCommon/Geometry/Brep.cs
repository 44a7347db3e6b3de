// Stand-in for RhinoCommon (the Rhino API), not Rhino: boundary representations. A Brep is a list of faces; a face is
// a NURBS surface, and a trimmed face is also backed by the mesh of its kept part. Booleans, splits, trims, caps and
// patches work on those meshes (faces are kept or dropped whole triangle by triangle), which approximates the cut lines.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry.Collections;
using RhinoStandIn;

namespace Rhino.Geometry
{
    public enum BrepLoopType { Unknown = 0, Outer = 1, Inner = 2, Slit = 3, CurveOnSurface = 4, PointOnSurface = 5 }

    public partial class Brep : GeometryBase
    {
        internal readonly List<BrepFace> m_faces = new List<BrepFace>();

        public Brep() { }
        public override ObjectType ObjectType => ObjectType.Brep;
        public BrepFaceList Faces => new BrepFaceList(m_faces);
        public BrepEdgeList Edges => new BrepEdgeList(ComputeEdges().Select((c, i) => new BrepEdge(this, i, c.curve)).ToList());
        public override bool IsValid => m_faces.Count > 0;
        internal override IEnumerable<Point3d> BoxPoints() => m_faces.SelectMany(f => f.Tessellate(4).m_v);

        internal BrepFace AddFace(NurbsSurface srf, Mesh trim = null, List<Curve> loops = null)
        {
            var f = new BrepFace(this, srf, trim, loops); m_faces.Add(f); return f;
        }

        public static Brep CreateFromSurface(Surface surface)
        {
            if (surface == null) return null;
            if (surface is BrepFace bf) { var b0 = new Brep(); b0.AddFace(bf.m_srf.Copy(), bf.m_trim?.DuplicateMesh(), bf.m_loops?.Select(c => c.DuplicateCurve()).ToList()); return b0; }
            var b = new Brep(); b.AddFace(surface.Nurbs.Copy()); return b;
        }

        internal static Brep FromMeshFaces(IEnumerable<(NurbsSurface srf, Mesh mesh)> parts)
        {
            var b = new Brep();
            foreach (var (srf, mesh) in parts) if (mesh != null && mesh.m_f.Count > 0) b.AddFace(srf, mesh);
            return b.m_faces.Count > 0 ? b : null;
        }

        public Brep DuplicateBrep()
        {
            var b = new Brep();
            foreach (var f in m_faces) b.AddFace(f.m_srf.Copy(), f.m_trim?.DuplicateMesh(), f.m_loops?.Select(c => c.DuplicateCurve()).ToList());
            return b;
        }
        public override GeometryBase Duplicate() => DuplicateBrep();
        public override bool Transform(Transform xform)
        {
            foreach (var f in m_faces) { f.m_srf.Transform(xform); f.m_trim?.Transform(xform); if (f.m_loops != null) foreach (var c in f.m_loops) c.Transform(xform); }
            return true;
        }

        public void Flip() { foreach (var f in m_faces) f.FlipInPlace(); }

        internal Mesh ToMesh(int div)
        {
            var m = new Mesh(); foreach (var f in m_faces) m.Append(f.Tessellate(div)); return m;
        }

        // ---- edges and topology ----
        /// <summary>Every face boundary curve, merged where two faces share it; the count says how many faces use it.</summary>
        internal List<(Curve curve, int count)> ComputeEdges()
        {
            var res = new List<(Curve curve, int count)>();
            double tol = EdgeTolerance();
            foreach (var f in m_faces)
                foreach (var c in f.BoundaryCurves())
                {
                    int k = res.FindIndex(e => SameCurve(e.curve, c, tol));
                    if (k >= 0) res[k] = (res[k].curve, res[k].count + 1); else res.Add((c, 1));
                }
            return res;
        }

        internal double EdgeTolerance() => 1e-6 * Math.Max(1, GetBoundingBox(false).Diagonal.Length) + 1e-7;

        static bool SameCurve(Curve a, Curve b, double tol)
        {
            Point3d a0 = a.PointAtStart, a1 = a.PointAtEnd, b0 = b.PointAtStart, b1 = b.PointAtEnd;
            bool ends = (a0.DistanceTo(b0) <= tol && a1.DistanceTo(b1) <= tol) || (a0.DistanceTo(b1) <= tol && a1.DistanceTo(b0) <= tol);
            if (!ends) return false;
            foreach (var s in new[] { 0.25, 0.5, 0.75 })
            {
                var p = a.PointAtNormalizedLength(s);
                if (!b.ClosestPoint(p, out double t) || b.PointAt(t).DistanceTo(p) > tol * 10) return false;
            }
            return true;
        }

        public bool IsSolid
        {
            get
            {
                if (m_faces.Count == 0) return false;
                if (m_faces.Any(f => f.m_trim != null)) return ToMesh(8).IsClosedGeometrically(EdgeTolerance() * 10);
                return ComputeEdges().All(e => e.count == 2);
            }
        }
        public bool IsManifold => m_faces.Count > 0 && ComputeEdges().All(e => e.count <= 2);

        internal List<Curve> NakedEdgeCurves() => ComputeEdges().Where(e => e.count == 1).Select(e => e.curve).ToList();

        // ---- point queries ----
        public Point3d ClosestPoint(Point3d testPoint)
        {
            double best = double.MaxValue; Point3d bp = Point3d.Unset;
            foreach (var f in m_faces)
            {
                Point3d q;
                if (f.m_trim != null) q = f.m_trim.ClosestPoint(testPoint);
                else if (f.ClosestPoint(testPoint, out double u, out double v)) q = f.PointAt(u, v);
                else continue;
                double d = q.DistanceTo(testPoint);
                if (d < best) { best = d; bp = q; }
            }
            return bp;
        }

        public bool IsPointInside(Point3d point, double tolerance, bool strictlyIn)
        {
            if (!IsSolid || !point.IsValid) return false;
            var cp = ClosestPoint(point);
            if (cp.IsValid && cp.DistanceTo(point) <= tolerance) return !strictlyIn;
            return ToMesh(2).IsPointInside(point);
        }

        // ---- solids from meshes ----
        /// <summary>Triangles of every face of a, classified against the closed brep b: kept when inside == keepInside.
        /// b is read just inside a when a is the first solid (side -1) and just outside it when a is the second (side 1),
        /// so a face the two share is kept once (in a difference, by neither: the cutter goes right through).</summary>
        static IEnumerable<(NurbsSurface, Mesh)> Classify(Brep a, Brep b, bool keepInside, bool flip, int side)
        {
            // inside and outside are read from b's normals, and the kept faces keep a's: both made to point out first
            a = Outward(a); b = Outward(b);
            // b's mesh is the one its own kept triangles come from, so both cut lines run on the same polygon
            var bm = b.ToMesh(24); double offset = side * 1e-7 * a.GetBoundingBox(false).Diagonal.Length;
            foreach (var f in a.m_faces)
            {
                // the face's triangles are cut along b, then kept by their side of it (inside: against b's normals)
                var fm = f.Tessellate(24); var keep = new Mesh();
                var tris = fm.CutBy(new List<Mesh> { bm }, out var codes, out _, offset);
                for (int i = 0; i < tris.Count; i++)
                    if (((codes[i] & 1) == 0) == keepInside) keep.AddTriangle(tris[i][0], tris[i][1], tris[i][2]);
                keep.Weld(1e-12);
                var srf = f.m_srf.Copy();
                if (flip) { keep.Flip(); srf.ReverseDirection(0); }
                yield return (srf, keep);
            }
        }

        /// <summary>A copy of the closed brep whose faces all point out: a face is flipped when a point just off it along its normal lies inside.</summary>
        static Brep Outward(Brep b)
        {
            var r = b.DuplicateBrep(); var whole = r.ToMesh(8); double eps = 1e-4 * r.GetBoundingBox(false).Diagonal.Length;
            foreach (var f in r.m_faces)
                foreach (var (p, q, s, _) in f.Tessellate(8).Triangles().OrderByDescending(t => Vector3d.CrossProduct(t.b - t.a, t.c - t.a).Length).Take(1))
                {
                    var n = Vector3d.CrossProduct(q - p, s - p); n.Unitize();
                    if (whole.IsPointInside((p + q + s) / 3 + n * eps)) f.FlipInPlace();
                }
            return r;
        }

        public static Brep[] CreateBooleanUnion(IEnumerable<Brep> breps, double tolerance) => CreateBooleanUnion(breps, tolerance, true);
        public static Brep[] CreateBooleanUnion(IEnumerable<Brep> breps, double tolerance, bool manifoldOnly)
        {
            var list = breps?.Where(b => b != null).ToList();
            if (list == null || list.Count == 0) return null;
            if (list.Any(b => !b.IsSolid)) return null;
            Brep acc = list[0].DuplicateBrep();
            for (int i = 1; i < list.Count; i++)
            {
                var parts = Classify(acc, list[i], false, false, -1).Concat(Classify(list[i], acc, false, false, 1)).ToList();
                acc = FromMeshFaces(parts);
                if (acc == null) return null;
            }
            return new[] { acc };
        }

        public static Brep[] CreateBooleanIntersection(Brep firstBrep, Brep secondBrep, double tolerance) => CreateBooleanIntersection(firstBrep, secondBrep, tolerance, true);
        public static Brep[] CreateBooleanIntersection(Brep firstBrep, Brep secondBrep, double tolerance, bool manifoldOnly)
        {
            if (firstBrep == null || secondBrep == null || !firstBrep.IsSolid || !secondBrep.IsSolid) return null;
            var r = FromMeshFaces(Classify(firstBrep, secondBrep, true, false, -1).Concat(Classify(secondBrep, firstBrep, true, false, 1)));
            return r == null ? new Brep[0] : new[] { r };
        }

        public static Brep[] CreateBooleanDifference(Brep firstBrep, Brep secondBrep, double tolerance) => CreateBooleanDifference(firstBrep, secondBrep, tolerance, true);
        public static Brep[] CreateBooleanDifference(Brep firstBrep, Brep secondBrep, double tolerance, bool manifoldOnly)
        {
            if (firstBrep == null || secondBrep == null || !firstBrep.IsSolid || !secondBrep.IsSolid) return null;
            var r = FromMeshFaces(Classify(firstBrep, secondBrep, false, false, -1).Concat(Classify(secondBrep, firstBrep, true, true, 1)));
            return r == null ? new Brep[0] : new[] { r };
        }

        /// <summary>Splits the faces where they cross the cutters (side of each cutter, triangle by triangle).</summary>
        public Brep[] Split(IEnumerable<Brep> cutters, double intersectionTolerance)
        {
            var cs = cutters?.Where(c => c != null).ToList();
            if (cs == null || cs.Count == 0) return new Brep[0];
            var cutMeshes = cs.Select(c => c.ToMesh(12)).ToList();
            var pieces = new List<Brep>();
            bool any = false;
            foreach (var f in m_faces)
            {
                var fm = f.Tessellate(24);
                var parts = fm.SplitPieces(cutMeshes, out bool cut);
                if (!cut || parts.Count < 2) { pieces.Add(SingleFace(f.m_srf.Copy(), f.m_trim?.DuplicateMesh())); continue; }
                any = true;
                foreach (var p in parts) pieces.Add(SingleFace(f.m_srf.Copy(), p));
            }
            if (!any) return new Brep[0];
            // faces of one piece stay together when they touch and lie on the same side
            return pieces.Count == 1 ? pieces.ToArray() : MergeTouching(pieces, cutMeshes);
        }

        static Brep SingleFace(NurbsSurface s, Mesh m) { var b = new Brep(); b.AddFace(s, m); return b; }

        static Brep[] MergeTouching(List<Brep> pieces, List<Mesh> cutters)
        {
            int Side(Brep b)
            {
                var m = b.ToMesh(4); var c = m.m_v.Count > 0 ? m.m_v.Aggregate((x, y) => x + y) / m.m_v.Count : Point3d.Origin;
                int code = 0;
                for (int i = 0; i < cutters.Count; i++)
                {
                    var mp = cutters[i].ClosestMeshPoint(c, 0); if (mp == null) continue;
                    if ((c - mp.Point) * cutters[i].NormalAt(mp) > 0) code |= 1 << i;
                }
                return code;
            }
            var groups = pieces.GroupBy(Side).Select(g => { var b = new Brep(); foreach (var p in g) b.m_faces.AddRange(p.m_faces.Select(f => new BrepFace(b, f.m_srf, f.m_trim, f.m_loops))); return b; });
            return groups.ToArray();
        }

        /// <summary>Keeps the part behind the plane (opposite its normal); the faces are clipped triangle by triangle.</summary>
        public Brep[] Trim(Plane cutter, double intersectionTolerance)
        {
            if (!cutter.IsValid) return null;
            var b = new Brep(); bool cut = false;
            foreach (var f in m_faces)
            {
                var fm = f.m_trim ?? f.Tessellate(24);
                var keep = new Mesh();
                foreach (var (p, q, r, _) in fm.Triangles())
                {
                    var poly = ClipBehind(new[] { p, q, r }, cutter);
                    if (poly.Count < 3) { cut = true; continue; }
                    if (poly.Count != 3) cut = true;
                    for (int i = 1; i + 1 < poly.Count; i++) keep.AddTriangle(poly[0], poly[i], poly[i + 1]);
                }
                keep.Weld(1e-12);
                if (keep.m_f.Count > 0) b.AddFace(f.m_srf.Copy(), keep);
            }
            if (!cut) return new Brep[0];
            return b.m_faces.Count > 0 ? new[] { b } : new Brep[0];
        }

        static List<Point3d> ClipBehind(Point3d[] poly, Plane pl)
        {
            var res = new List<Point3d>();
            for (int i = 0; i < poly.Length; i++)
            {
                Point3d a = poly[i], b = poly[(i + 1) % poly.Length];
                double da = pl.DistanceTo(a), db = pl.DistanceTo(b);
                if (da <= 0) res.Add(a);
                if ((da < 0 && db > 0) || (da > 0 && db < 0)) res.Add(Point3d.Interpolate(a, b, da / (da - db)));
            }
            return res;
        }

        /// <summary>Closes planar holes: each closed planar loop of naked edges gets a planar face.</summary>
        public Brep CapPlanarHoles(double tolerance)
        {
            var naked = NakedEdgeCurves();
            if (m_faces.Any(f => f.m_trim != null))
            {
                naked = ToMesh(8).BoundaryLoops().Select(p => (Curve)new PolylineCurve(p)).ToList();
            }
            if (naked.Count == 0) return null;
            var loops = Curve.JoinCurves(naked, Math.Max(tolerance, EdgeTolerance()));
            var b = DuplicateBrep(); int caps = 0;
            foreach (var loop in loops)
            {
                if (!loop.IsClosed || !loop.TryGetPlane(out Plane pl, Math.Max(tolerance, 1e-6))) continue;
                var cap = BrepFace.PlanarFace(b, loop, pl);
                if (cap == null) continue;
                b.m_faces.Add(cap); caps++;
            }
            if (caps == 0) return null;
            // caps face outwards: each cap takes the side that makes the enclosed volume larger
            foreach (var f in b.m_faces.Skip(b.m_faces.Count - caps).ToList())
            {
                b.ToMesh(8).VolumeCentroid(out double with, out _);
                f.Tessellate(8).VolumeCentroid(out double own, out _);
                if (with - 2 * own > with) f.FlipInPlace();
            }
            return b;
        }

        // ---- construction ----
        /// <summary>A surface fitted to the points and curves: a height field over their best-fit plane, trimmed by the outer closed curve.</summary>
        public static Brep CreatePatch(IEnumerable<GeometryBase> geometry, Surface startingSurface, double tolerance) => CreatePatch(geometry, 10, 10, tolerance);

        public static Brep CreatePatch(IEnumerable<GeometryBase> geometry, int uSpans, int vSpans, double tolerance)
        {
            if (geometry == null) return null;
            var pts = new List<Point3d>(); Curve outer = null; double outerArea = 0;
            foreach (var g in geometry)
            {
                switch (g)
                {
                    case Curve c:
                        var sp = Curve.Densify(c.SampleParameters(), 2).Select(c.PointAt).ToList(); pts.AddRange(sp);
                        if (c.IsClosed && GeomUtil.FitPlane(sp, out Plane cp)) { double a = Math.Abs(GeomUtil.SignedArea(sp, cp)); if (a > outerArea) { outerArea = a; outer = c; } }
                        break;
                    case PointCloud pc: pts.AddRange(pc.m_points); break;
                    case PointGeometry pg: pts.Add(pg.Location); break;
                    case Mesh m: pts.AddRange(m.m_v); break;
                    case null: break;
                    default: pts.AddRange(g.BoxPoints()); break;
                }
            }
            if (pts.Count < 3 || !GeomUtil.FitPlane(pts, out Plane pl)) return null;
            var xf = Geometry.Transform.ChangeBasisInverse(pl); var back = Geometry.Transform.ChangeBasis(pl);
            var loc = pts.Select(p => xf * p).ToList();
            var bb = new BoundingBox(loc); double pad = 0.02 * bb.Diagonal.Length;
            int cu = Math.Max(2, uSpans) + 3, cv = Math.Max(2, vSpans) + 3, mu = cu * 3, mv = cv * 3;
            var grid = new Point3d[mu, mv];
            for (int i = 0; i < mu; i++)
                for (int j = 0; j < mv; j++)
                {
                    double x = bb.Min.X - pad + (bb.Max.X - bb.Min.X + 2 * pad) * i / (mu - 1), y = bb.Min.Y - pad + (bb.Max.Y - bb.Min.Y + 2 * pad) * j / (mv - 1);
                    grid[i, j] = back * new Point3d(x, y, Height(loc, x, y));
                }
            var srf = NurbsSurface.FitGrid(grid, 3, 3, cu, cv);
            if (srf == null) return null;
            var b = new Brep();
            if (outer == null) { b.AddFace(srf); return b; }
            // trim to the region inside the outer curve (seen along the plane normal)
            var poly = GeomUtil.To2d(outer.SamplePoints(), pl);
            var full = new BrepFace(b, srf, null, null).Tessellate(Math.Max(24, 2 * Math.Max(uSpans, vSpans)));
            var keep = new Mesh();
            foreach (var (p, q, r, _) in full.Triangles())
            {
                var c = xf * ((p + q + r) / 3);
                if (GeomUtil.PointInPolygon(new Point3d(c.X, c.Y, 0), poly)) keep.AddTriangle(p, q, r);
            }
            keep.Weld(1e-12);
            if (keep.m_f.Count == 0) return null;
            b.AddFace(srf, keep, new List<Curve> { outer.DuplicateCurve() });
            return b;
        }

        static double Height(List<Point3d> loc, double x, double y)
        {
            double sw = 0, sh = 0;
            foreach (var p in loc)
            {
                double d2 = (p.X - x) * (p.X - x) + (p.Y - y) * (p.Y - y);
                if (d2 < 1e-20) return p.Z;
                double w = 1 / (d2 * d2); sw += w; sh += w * p.Z;
            }
            return sh / sw;
        }

        /// <summary>Two-rail sweep: the shapes are carried along the rails, scaled and turned to span them, and blended between.</summary>
        public static Brep[] CreateFromSweep(Curve rail1, Curve rail2, IEnumerable<Curve> shapes, bool closed, double tolerance)
        {
            var sh = shapes?.Where(s => s != null).ToList();
            if (rail1 == null || rail2 == null || sh == null || sh.Count == 0) return null;
            double L1 = rail1.GetLength(), L2 = rail2.GetLength();
            if (!(L1 > 0) || !(L2 > 0)) return null;
            // position of each shape along the rails (normalized length on rail1 of its closest point to the shape start)
            var pos = new List<(double s, Curve c)>();
            foreach (var c in sh)
            {
                rail1.ClosestPoint(c.PointAtStart, out double t1); rail1.ClosestPoint(c.PointAtEnd, out double t1b);
                double s = rail1.LengthBetween(rail1.Domain.T0, t1) / L1;
                if (rail1.PointAt(t1b).DistanceTo(c.PointAtEnd) < rail1.PointAt(t1).DistanceTo(c.PointAtStart)) s = rail1.LengthBetween(rail1.Domain.T0, t1b) / L1;
                pos.Add((s, c));
            }
            pos = pos.OrderBy(p => p.s).ToList();
            int nv = Math.Max(12, 6 * pos.Count), nu = 24;
            // u runs along the rails and v along the shapes (an isocurve at constant u spans rail to rail)
            var grid = new Point3d[nv, nu];
            for (int j = 0; j < nv; j++)
            {
                double s = (double)j / (nv - 1);
                rail1.NormalizedLengthParameter(s, out double ta); rail2.NormalizedLengthParameter(s, out double tb);
                Point3d A = rail1.PointAt(ta), B = rail2.PointAt(tb);
                int k = pos.FindIndex(p => p.s >= s);
                int k0 = k < 0 ? pos.Count - 1 : Math.Max(0, k - 1), k1 = k < 0 ? pos.Count - 1 : k;
                double w = k0 == k1 || pos[k1].s == pos[k0].s ? 0 : (s - pos[k0].s) / (pos[k1].s - pos[k0].s);
                for (int i = 0; i < nu; i++)
                {
                    double u = (double)i / (nu - 1);
                    Point3d p0 = Carry(pos[k0].c, u, rail1, rail2, A, B), p1 = Carry(pos[k1].c, u, rail1, rail2, A, B);
                    grid[j, i] = Point3d.Interpolate(p0, p1, RhinoMath.Clamp(w, 0, 1));
                }
            }
            var srf = NurbsSurface.InterpolateGrid(grid, 3, 3);
            if (srf == null) return null;
            var b = new Brep(); b.AddFace(srf);
            return new[] { b };
        }

        /// <summary>A point of a shape curve (at normalized length u) moved so that its ends lie on A and B.</summary>
        static Point3d Carry(Curve shape, double u, Curve rail1, Curve rail2, Point3d A, Point3d B)
        {
            Point3d s0 = shape.PointAtStart, s1 = shape.PointAtEnd, p = shape.PointAtNormalizedLength(u);
            Vector3d from = s1 - s0, to = B - A;
            double scale = from.Length > 0 ? to.Length / from.Length : 1;
            var rot = Geometry.Transform.Rotation(from, to, s0);
            var q = rot * p;
            return A + (q - s0) * scale;
        }
    }

    public class BrepFace : Surface
    {
        internal Brep m_brep;
        internal NurbsSurface m_srf;
        internal Mesh m_trim;          // kept part of a trimmed face, null for an untrimmed face
        internal List<Curve> m_loops;  // boundary curves of a trimmed face, outer first
        internal bool m_reversed;      // Flip reverses the face, not the surface it is based on

        internal BrepFace(Brep brep, NurbsSurface srf, Mesh trim, List<Curve> loops) { m_brep = brep; m_srf = srf; m_trim = trim; m_loops = loops; }
        internal override NurbsSurface Nurbs => m_srf;
        public Brep Brep => m_brep;
        public int FaceIndex => m_brep.m_faces.IndexOf(this);
        public bool IsTrimmed => m_trim != null;
        public Surface DuplicateSurface() { var s = m_srf.Copy(); if (m_reversed) s.ReverseDirection(0); return s; }
        public Brep DuplicateFace(bool duplicateMeshes) => Brep.CreateFromSurface(this);
        public BrepLoopList Loops
        {
            get
            {
                var curves = BoundaryCurves();
                if (m_trim == null) return new BrepLoopList(new List<BrepLoop> { new BrepLoop(this, BrepLoopType.Outer, curves) });
                return new BrepLoopList(curves.Select((c, i) => new BrepLoop(this, i == 0 ? BrepLoopType.Outer : BrepLoopType.Inner, new List<Curve> { c })).ToList());
            }
        }
        public override GeometryBase Duplicate() => Brep.CreateFromSurface(this);
        public override bool Transform(Transform xform) => false;
        internal override IEnumerable<Point3d> BoxPoints() => Tessellate(4).m_v;

        internal void FlipInPlace() { m_srf.ReverseDirection(0); m_trim?.Flip(); m_reversed = !m_reversed; }

        /// <summary>Untrimmed: the four sides of the parameter rectangle (degenerate sides left out). Trimmed: the loops, or the mesh boundary.</summary>
        internal List<Curve> BoundaryCurves()
        {
            if (m_trim != null)
            {
                if (m_loops != null && m_loops.Count > 0) return m_loops.Select(c => c.DuplicateCurve()).ToList();
                var loops = m_trim.BoundaryLoops().Select(p => (Curve)new PolylineCurve(p)).ToList();
                // outer loop first: the longest
                return loops.OrderByDescending(c => c.GetLength()).ToList();
            }
            Interval du = m_srf.DomainOf(0), dv = m_srf.DomainOf(1);
            var res = new List<Curve>();
            var sides = new[] { (0, dv.T0, false), (1, du.T1, false), (0, dv.T1, true), (1, du.T0, true) };
            foreach (var (dir, c, rev) in sides)
            {
                var iso = m_srf.Iso(dir, c);
                if (iso == null || iso.GetLength() <= 1e-9) continue;
                if (rev) iso.Reverse();
                res.Add(iso);
            }
            return res;
        }

        internal Mesh Tessellate(int minDiv)
        {
            if (m_trim != null) return m_trim.DuplicateMesh();
            double[] us = Spread(NurbsSurface.SampleParams(m_srf.m_ku, m_srf.m_du, m_srf.CvCountU), minDiv);
            double[] vs = Spread(NurbsSurface.SampleParams(m_srf.m_kv, m_srf.m_dv, m_srf.CvCountV), minDiv);
            var m = new Mesh();
            foreach (var u in us) foreach (var v in vs) m.m_v.Add(m_srf.Evaluate(u, v));
            int nv = vs.Length;
            for (int i = 0; i + 1 < us.Length; i++)
                for (int j = 0; j + 1 < nv; j++)
                {
                    int a = i * nv + j, b = (i + 1) * nv + j, c = (i + 1) * nv + j + 1, d = i * nv + j + 1;
                    if (m.m_v[a] == m.m_v[b]) m.AddFace(a, c, d, d);
                    else if (m.m_v[c] == m.m_v[d]) m.AddFace(a, b, c, c);
                    else if (m.m_v[a] == m.m_v[d]) m.AddFace(a, b, c, c);
                    else if (m.m_v[b] == m.m_v[c]) m.AddFace(a, b, d, d);
                    else m.AddFace(a, b, c, d);
                }
            return m;
        }

        static double[] Spread(double[] ps, int minDiv)
        {
            if (ps.Length - 1 >= minDiv) return ps;
            int k = (int)Math.Ceiling((double)minDiv / Math.Max(1, ps.Length - 1));
            var res = new List<double>();
            for (int i = 0; i < ps.Length; i++)
            {
                if (i > 0) for (int j = 1; j < k; j++) res.Add(ps[i - 1] + (ps[i] - ps[i - 1]) * j / k);
                res.Add(ps[i]);
            }
            return res.ToArray();
        }

        /// <summary>A planar face bounded by a closed curve: the plane rectangle around it, trimmed to the curve.</summary>
        internal static BrepFace PlanarFace(Brep owner, Curve loop, Plane pl)
        {
            var pts = loop.SamplePoints(); if (pts.Count > 1 && pts[0].DistanceTo(pts[pts.Count - 1]) < 1e-9) pts.RemoveAt(pts.Count - 1);
            if (pts.Count < 3) return null;
            var loc = GeomUtil.To2d(pts, pl); var bb = new BoundingBox(loc); var back = Geometry.Transform.ChangeBasis(pl);
            var cv = new Point3d[2, 2];
            cv[0, 0] = back * new Point3d(bb.Min.X, bb.Min.Y, 0); cv[1, 0] = back * new Point3d(bb.Max.X, bb.Min.Y, 0);
            cv[0, 1] = back * new Point3d(bb.Min.X, bb.Max.Y, 0); cv[1, 1] = back * new Point3d(bb.Max.X, bb.Max.Y, 0);
            var srf = new NurbsSurface(1, 1, cv, null, new double[] { 0, 0, 1, 1 }, new double[] { 0, 0, 1, 1 });
            var tri = Triangulate(loc);
            if (tri.Count == 0) return null;
            var m = new Mesh(); foreach (var p in pts) m.m_v.Add(p);
            foreach (var (a, b, c) in tri) m.AddFace(a, b, c, c);
            return new BrepFace(owner, srf, m, new List<Curve> { loop.DuplicateCurve() });
        }

        /// <summary>Inside or on the triangle, except at its corners.</summary>
        static bool InTriangle(Point3d p, Point3d a, Point3d b, Point3d c)
        {
            if (p.DistanceTo(a) < 1e-12 || p.DistanceTo(b) < 1e-12 || p.DistanceTo(c) < 1e-12) return false;
            double d1 = (b.X - a.X) * (p.Y - a.Y) - (b.Y - a.Y) * (p.X - a.X);
            double d2 = (c.X - b.X) * (p.Y - b.Y) - (c.Y - b.Y) * (p.X - b.X);
            double d3 = (a.X - c.X) * (p.Y - c.Y) - (a.Y - c.Y) * (p.X - c.X);
            return d1 >= -1e-12 && d2 >= -1e-12 && d3 >= -1e-12;
        }

        /// <summary>Ear clipping of a simple polygon (counter-clockwise output).</summary>
        internal static List<(int, int, int)> Triangulate(List<Point3d> poly)
        {
            var idx = Enumerable.Range(0, poly.Count).ToList();
            double area = 0; for (int i = 0; i < poly.Count; i++) { var p = poly[i]; var q = poly[(i + 1) % poly.Count]; area += p.X * q.Y - q.X * p.Y; }
            if (area < 0) idx.Reverse();
            var res = new List<(int, int, int)>(); int guard = 0;
            while (idx.Count > 3 && guard++ < 100000)
            {
                bool clipped = false;
                for (int i = 0; i < idx.Count; i++)
                {
                    int a = idx[(i + idx.Count - 1) % idx.Count], b = idx[i], c = idx[(i + 1) % idx.Count];
                    Point3d A = poly[a], B = poly[b], C = poly[c];
                    double cross = (B.X - A.X) * (C.Y - A.Y) - (B.Y - A.Y) * (C.X - A.X);
                    if (cross <= 1e-18) continue;
                    bool inside = false;
                    foreach (var k in idx)
                    {
                        if (k == a || k == b || k == c) continue;
                        if (InTriangle(poly[k], A, B, C)) { inside = true; break; }
                    }
                    if (inside) continue;
                    res.Add((a, b, c)); idx.RemoveAt(i); clipped = true; break;
                }
                if (!clipped) break;
            }
            if (idx.Count == 3) res.Add((idx[0], idx[1], idx[2]));
            return res;
        }
    }

    public class BrepLoop : GeometryBase
    {
        readonly List<Curve> m_curves;
        internal BrepLoop(BrepFace face, BrepLoopType type, List<Curve> curves) { Face = face; LoopType = type; m_curves = curves; }
        public BrepFace Face { get; }
        public BrepLoopType LoopType { get; }
        public Curve To3dCurve() { var j = Curve.JoinCurves(m_curves, 1e-6); return j != null && j.Length > 0 ? j[0] : null; }
        public override GeometryBase Duplicate() => new BrepLoop(Face, LoopType, m_curves.Select(c => c.DuplicateCurve()).ToList());
        public override bool Transform(Transform xform) { foreach (var c in m_curves) c.Transform(xform); return true; }
        internal override IEnumerable<Point3d> BoxPoints() => m_curves.SelectMany(c => c.SamplePoints());
    }

    public class VolumeMassProperties : IDisposable
    {
        VolumeMassProperties(double volume, Point3d centroid) { Volume = volume; Centroid = centroid; }
        public double Volume { get; }
        public Point3d Centroid { get; }
        public static VolumeMassProperties Compute(Brep brep)
        {
            if (brep == null || brep.m_faces.Count == 0) return null;
            brep.ToMesh(64).VolumeCentroid(out double v, out Point3d c);
            if (v == 0) return null;
            return new VolumeMassProperties(Math.Abs(v), c);
        }
        public static VolumeMassProperties Compute(Mesh mesh)
        {
            if (mesh == null || mesh.m_f.Count == 0) return null;
            mesh.VolumeCentroid(out double v, out Point3d c);
            return v == 0 ? null : new VolumeMassProperties(Math.Abs(v), c);
        }
        public void Dispose() { }
    }

    public class SubDToBrepOptions
    {
        public SubDToBrepOptions() { }
        public static SubDToBrepOptions Default => new SubDToBrepOptions();
    }

    /// <summary>A SubD kept as its limit mesh.</summary>
    public class SubD : GeometryBase
    {
        internal Mesh m_mesh;
        internal SubD(Mesh mesh) { m_mesh = mesh; }
        public static SubD CreateFromMesh(Mesh mesh) => mesh == null ? null : new SubD(mesh.DuplicateMesh());
        public override ObjectType ObjectType => ObjectType.SubD;
        public Brep ToBrep(SubDToBrepOptions options)
        {
            if (m_mesh == null || m_mesh.m_f.Count == 0) return null;
            var pts = m_mesh.m_v; GeomUtil.FitPlane(pts, out Plane pl);
            var bb = new BoundingBox(GeomUtil.To2d(pts, pl)); var back = Geometry.Transform.ChangeBasis(pl);
            var cv = new Point3d[2, 2];
            cv[0, 0] = back * new Point3d(bb.Min.X, bb.Min.Y, 0); cv[1, 0] = back * new Point3d(bb.Max.X, bb.Min.Y, 0);
            cv[0, 1] = back * new Point3d(bb.Min.X, bb.Max.Y, 0); cv[1, 1] = back * new Point3d(bb.Max.X, bb.Max.Y, 0);
            var b = new Brep(); b.AddFace(new NurbsSurface(1, 1, cv, null, new double[] { 0, 0, 1, 1 }, new double[] { 0, 0, 1, 1 }), m_mesh.DuplicateMesh());
            return b;
        }
        public override GeometryBase Duplicate() => new SubD(m_mesh.DuplicateMesh());
        public override bool Transform(Transform xform) => m_mesh.Transform(xform);
        internal override IEnumerable<Point3d> BoxPoints() => m_mesh.m_v;
    }
}

namespace Rhino.Geometry.Collections
{
    public class BrepFaceList : IEnumerable<BrepFace>
    {
        readonly List<BrepFace> m_items;
        internal BrepFaceList(List<BrepFace> items) { m_items = items; }
        public int Count => m_items.Count;
        public BrepFace this[int index] => m_items[index];
        public IEnumerator<BrepFace> GetEnumerator() => m_items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => m_items.GetEnumerator();
    }

    public class BrepEdgeList : IEnumerable<BrepEdge>
    {
        readonly List<BrepEdge> m_items;
        internal BrepEdgeList(List<BrepEdge> items) { m_items = items; }
        public int Count => m_items.Count;
        public BrepEdge this[int index] => m_items[index];
        public IEnumerator<BrepEdge> GetEnumerator() => m_items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => m_items.GetEnumerator();
    }

    public class BrepLoopList : IEnumerable<BrepLoop>
    {
        readonly List<BrepLoop> m_items;
        internal BrepLoopList(List<BrepLoop> items) { m_items = items; }
        public int Count => m_items.Count;
        public BrepLoop this[int index] => m_items[index];
        public IEnumerator<BrepLoop> GetEnumerator() => m_items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => m_items.GetEnumerator();
    }
}

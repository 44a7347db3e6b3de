// Stand-in for RhinoCommon (the Rhino API), not Rhino: intersections and projections (on the curves' sampling and the
// surfaces' meshes, refined on the exact curves), and the surface-to-surface space morph.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;
using RhinoStandIn;

namespace Rhino.Geometry.Intersect
{
    public class IntersectionEvent
    {
        internal IntersectionEvent(bool overlap, Point3d a, Point3d b, double ta, double tb) { IsOverlap = overlap; PointA = a; PointB = b; ParameterA = ta; ParameterB = tb; }
        public bool IsPoint => !IsOverlap;
        public bool IsOverlap { get; }
        public Point3d PointA { get; }
        public Point3d PointB { get; }
        public double ParameterA { get; }
        public double ParameterB { get; }
    }

    public class CurveIntersections : IList<IntersectionEvent>, IDisposable
    {
        readonly List<IntersectionEvent> m_items;
        internal CurveIntersections(List<IntersectionEvent> items) { m_items = items; }
        public int Count => m_items.Count;
        public IntersectionEvent this[int index] { get => m_items[index]; set => throw new NotSupportedException(); }
        public bool IsReadOnly => true;
        public void Add(IntersectionEvent item) => throw new NotSupportedException();
        public void Clear() => throw new NotSupportedException();
        public bool Contains(IntersectionEvent item) => m_items.Contains(item);
        public void CopyTo(IntersectionEvent[] array, int arrayIndex) => m_items.CopyTo(array, arrayIndex);
        public int IndexOf(IntersectionEvent item) => m_items.IndexOf(item);
        public void Insert(int index, IntersectionEvent item) => throw new NotSupportedException();
        public bool Remove(IntersectionEvent item) => throw new NotSupportedException();
        public void RemoveAt(int index) => throw new NotSupportedException();
        public IEnumerator<IntersectionEvent> GetEnumerator() => m_items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => m_items.GetEnumerator();
        public void Dispose() { }
    }

    public static class Intersection
    {
        public static CurveIntersections CurveCurve(Curve curveA, Curve curveB, double tolerance, double overlapTolerance)
        {
            if (curveA == null || curveB == null) return null;
            double tol = Math.Max(tolerance, 1e-10);
            var ta = Curve.Densify(curveA.SampleParameters(), curveA.Degree > 1 ? 2 : 1); var tb = Curve.Densify(curveB.SampleParameters(), curveB.Degree > 1 ? 2 : 1);
            var pa = ta.Select(curveA.PointAt).ToList(); var pb = tb.Select(curveB.PointAt).ToList();
            var hits = new List<IntersectionEvent>();
            for (int i = 1; i < pa.Count; i++)
            {
                var boxA = new BoundingBox(new[] { pa[i - 1], pa[i] }); boxA.Inflate(tol);
                for (int j = 1; j < pb.Count; j++)
                {
                    if (!Overlap(boxA, pb[j - 1], pb[j])) continue;
                    GeomUtil.SegmentSegment(pa[i - 1], pa[i], pb[j - 1], pb[j], out double s, out double u);
                    Point3d qa = Point3d.Interpolate(pa[i - 1], pa[i], s), qb = Point3d.Interpolate(pb[j - 1], pb[j], u);
                    if (qa.DistanceTo(qb) > tol * 4) continue;
                    double pA = ta[i - 1] + (ta[i] - ta[i - 1]) * s, pB = tb[j - 1] + (tb[j] - tb[j - 1]) * u;
                    for (int k = 0; k < 4; k++)
                    {
                        pA = curveA.RefineClosest(curveB.PointAt(pB), pA, ta);
                        pB = curveB.RefineClosest(curveA.PointAt(pA), pB, tb);
                    }
                    Point3d A = curveA.PointAt(pA), B = curveB.PointAt(pB);
                    if (A.DistanceTo(B) > tol) continue;
                    if (hits.Any(h => h.PointA.DistanceTo(A) <= tol)) continue;
                    hits.Add(new IntersectionEvent(false, A, B, pA, pB));
                }
            }
            return new CurveIntersections(hits.OrderBy(h => h.ParameterA).ToList());
        }

        static bool Overlap(BoundingBox box, Point3d a, Point3d b) =>
            Math.Max(a.X, b.X) >= box.Min.X && Math.Min(a.X, b.X) <= box.Max.X && Math.Max(a.Y, b.Y) >= box.Min.Y && Math.Min(a.Y, b.Y) <= box.Max.Y && Math.Max(a.Z, b.Z) >= box.Min.Z && Math.Min(a.Z, b.Z) <= box.Max.Z;

        public static CurveIntersections CurvePlane(Curve curve, Plane plane, double tolerance)
        {
            if (curve == null || !plane.IsValid) return null;
            var ts = Curve.Densify(curve.SampleParameters(), curve.Degree > 1 ? 2 : 1);
            var hits = new List<IntersectionEvent>();
            double prevD = plane.DistanceTo(curve.PointAt(ts[0]));
            if (Math.Abs(prevD) <= tolerance) Add(hits, curve, ts[0], tolerance);
            for (int i = 1; i < ts.Count; i++)
            {
                double d = plane.DistanceTo(curve.PointAt(ts[i]));
                if (Math.Abs(d) <= tolerance && Math.Abs(prevD) > tolerance) Add(hits, curve, ts[i], tolerance);
                else if ((prevD < -tolerance && d > tolerance) || (prevD > tolerance && d < -tolerance))
                {
                    double lo = ts[i - 1], hi = ts[i], dlo = prevD;
                    for (int k = 0; k < 80; k++)
                    {
                        double mid = 0.5 * (lo + hi), dm = plane.DistanceTo(curve.PointAt(mid));
                        if (Math.Sign(dm) == Math.Sign(dlo)) { lo = mid; dlo = dm; } else hi = mid;
                    }
                    Add(hits, curve, 0.5 * (lo + hi), tolerance);
                }
                prevD = d;
            }
            return new CurveIntersections(hits);
        }

        static void Add(List<IntersectionEvent> hits, Curve c, double t, double tol)
        {
            var p = c.PointAt(t);
            if (hits.Any(h => h.PointA.DistanceTo(p) <= Math.Max(tol, 1e-9))) return;
            hits.Add(new IntersectionEvent(false, p, p, t, 0));
        }

        public static CurveIntersections CurveSurface(Curve curve, Surface surface, double tolerance, double overlapTolerance)
        {
            if (curve == null || surface == null) return null;
            var hits = new List<IntersectionEvent>();
            foreach (var t in CurveMesh(curve, Brep.CreateFromSurface(surface).m_faces[0].Tessellate(24), tolerance))
            {
                var p = curve.PointAt(t);
                surface.ClosestPoint(p, out double u, out double v);
                var q = surface.PointAt(u, v);
                if (hits.Any(h => h.PointA.DistanceTo(p) <= Math.Max(tolerance, 1e-9))) continue;
                hits.Add(new IntersectionEvent(false, p, q, t, u));
            }
            return new CurveIntersections(hits.OrderBy(h => h.ParameterA).ToList());
        }

        internal static List<double> CurveBrepFace(Curve curve, BrepFace face, double tolerance) => CurveMesh(curve, face.Tessellate(24), tolerance);

        /// <summary>Curve parameters where the curve's sampling crosses the mesh triangles, refined by bisection on the side of the nearest triangle.</summary>
        internal static List<double> CurveMesh(Curve curve, Mesh mesh, double tolerance)
        {
            var ts = Curve.Densify(curve.SampleParameters(), curve.Degree > 1 ? 2 : 1);
            var res = new List<double>();
            var tris = mesh.Triangles().ToList();
            for (int i = 1; i < ts.Count; i++)
            {
                Point3d a = curve.PointAt(ts[i - 1]), b = curve.PointAt(ts[i]); Vector3d d = b - a;
                foreach (var (p, q, r, _) in tris)
                {
                    if (!GeomUtil.RayTriangle(a, d, p, q, r, out double s) || s < -1e-9 || s > 1 + 1e-9) continue;
                    double t = ts[i - 1] + (ts[i] - ts[i - 1]) * RhinoMath.Clamp(s, 0, 1);
                    if (res.Any(x => curve.PointAt(x).DistanceTo(curve.PointAt(t)) <= Math.Max(tolerance, 1e-9))) continue;
                    res.Add(t);
                }
            }
            res.Sort();
            return res;
        }

        /// <summary>Intersection curves of two surfaces from the crossing of their meshes, chained into polylines.</summary>
        public static bool SurfaceSurface(Surface surfaceA, Surface surfaceB, double tolerance, out Curve[] intersectionCurves, out Point3d[] intersectionPoints)
        {
            intersectionCurves = new Curve[0]; intersectionPoints = new Point3d[0];
            if (surfaceA == null || surfaceB == null) return false;
            var ma = Brep.CreateFromSurface(surfaceA).m_faces[0].Tessellate(32); var mb = Brep.CreateFromSurface(surfaceB).m_faces[0].Tessellate(32);
            intersectionCurves = MeshMesh(ma, mb, tolerance).ToArray();
            return true;
        }

        public static bool BrepSurface(Brep brep, Surface surface, double tolerance, out Curve[] intersectionCurves, out Point3d[] intersectionPoints)
        {
            intersectionCurves = new Curve[0]; intersectionPoints = new Point3d[0];
            if (brep == null || surface == null) return false;
            var mb = Brep.CreateFromSurface(surface).m_faces[0].Tessellate(32);
            var curves = new List<Curve>();
            foreach (var f in brep.m_faces) curves.AddRange(MeshMesh(f.Tessellate(32), mb, tolerance));
            intersectionCurves = Curve.JoinCurves(curves, Math.Max(tolerance, 1e-6));
            return true;
        }

        internal static List<Curve> MeshMesh(Mesh a, Mesh b, double tolerance)
        {
            var segs = new List<(Point3d, Point3d)>();
            var tb = b.Triangles().Select(t => (t.a, t.b, t.c, box: new BoundingBox(new[] { t.a, t.b, t.c }))).ToList();
            foreach (var (p, q, r, _) in a.Triangles())
            {
                var boxA = new BoundingBox(new[] { p, q, r }); boxA.Inflate(1e-9);
                foreach (var t in tb)
                {
                    if (t.box.Max.X < boxA.Min.X || t.box.Min.X > boxA.Max.X || t.box.Max.Y < boxA.Min.Y || t.box.Min.Y > boxA.Max.Y || t.box.Max.Z < boxA.Min.Z || t.box.Min.Z > boxA.Max.Z) continue;
                    if (TriTri(p, q, r, t.a, t.b, t.c, out Point3d s0, out Point3d s1)) segs.Add((s0, s1));
                }
            }
            var lines = segs.Where(s => s.Item1.DistanceTo(s.Item2) > 1e-12).Select(s => (Curve)new PolylineCurve(new[] { s.Item1, s.Item2 })).ToList();
            if (lines.Count == 0) return new List<Curve>();
            return Curve.JoinCurves(lines, Math.Max(tolerance, 1e-7)).ToList();
        }

        /// <summary>Segment where two triangles cross (each triangle's edges against the other's plane, overlapped).</summary>
        static bool TriTri(Point3d a0, Point3d a1, Point3d a2, Point3d b0, Point3d b1, Point3d b2, out Point3d s0, out Point3d s1)
        {
            s0 = s1 = Point3d.Unset;
            var pts = new List<Point3d>();
            void EdgesAgainst(Point3d[] tri, Point3d[] other)
            {
                for (int i = 0; i < 3; i++)
                {
                    Point3d p = tri[i], q = tri[(i + 1) % 3];
                    if (GeomUtil.RayTriangle(p, q - p, other[0], other[1], other[2], out double t) && t >= 0 && t <= 1) pts.Add(p + (q - p) * t);
                }
            }
            EdgesAgainst(new[] { a0, a1, a2 }, new[] { b0, b1, b2 });
            EdgesAgainst(new[] { b0, b1, b2 }, new[] { a0, a1, a2 });
            if (pts.Count < 2) return false;
            double best = -1;
            for (int i = 0; i < pts.Count; i++) for (int j = i + 1; j < pts.Count; j++) { double d = pts[i].DistanceTo(pts[j]); if (d > best) { best = d; s0 = pts[i]; s1 = pts[j]; } }
            return best > 0;
        }

        /// <summary>Parameter along the ray (in units of its direction) of the first hit on the mesh; negative when it misses.</summary>
        public static double MeshRay(Mesh mesh, Ray3d ray)
        {
            if (mesh == null) return -1;
            double best = double.MaxValue;
            foreach (var (a, b, c, _) in mesh.Triangles())
                if (GeomUtil.RayTriangle(ray.Position, ray.Direction, a, b, c, out double t) && t >= 0 && t < best) best = t;
            return best == double.MaxValue ? -1 : best;
        }

        public static Point3d[] ProjectPointsToMeshes(IEnumerable<Mesh> meshes, IEnumerable<Point3d> points, Vector3d direction, double tolerance)
        {
            if (meshes == null || points == null || !direction.IsValid || direction.IsZero) return null;
            var ms = meshes.Where(m => m != null).ToList();
            var res = new List<Point3d>();
            foreach (var p in points)
                foreach (var m in ms)
                    foreach (var (a, b, c, _) in m.Triangles())
                        if (GeomUtil.RayTriangle(p, direction, a, b, c, out double t))
                        {
                            var q = p + direction * t;
                            if (!res.Any(r => r.DistanceTo(q) <= Math.Max(tolerance, 1e-9))) res.Add(q);
                        }
            return res.ToArray();
        }

        public static Point3d[] ProjectPointsToBreps(IEnumerable<Brep> breps, IEnumerable<Point3d> points, Vector3d direction, double tolerance)
        {
            if (breps == null) return null;
            return ProjectPointsToMeshes(breps.Where(b => b != null).Select(b => b.ToMesh(24)), points, direction, tolerance);
        }
    }
}

namespace Rhino.Geometry.Morphs
{
    public abstract class SpaceMorph
    {
        public bool PreserveStructure { get; set; }
        public double Tolerance { get; set; } = 0.001;
        public bool QuickPreview { get; set; }
        public abstract Point3d MorphPoint(Point3d point);

        public bool Morph(GeometryBase geometry)
        {
            switch (geometry)
            {
                case NurbsCurve nc when PreserveStructure:
                    for (int i = 0; i < nc.m_cv.Length; i++) nc.m_cv[i] = MorphPoint(nc.m_cv[i]);
                    return true;
                case Curve c:
                    {
                        var ts = Curve.Densify(c.SampleParameters(), c.Degree > 1 ? 2 : 4);
                        var pts = ts.Select(t => MorphPoint(c.PointAt(t))).ToList();
                        Curve m = c.Degree > 1 ? Curve.CreateInterpolatedCurve(pts, 3, CurveKnotStyle.Chord) : new PolylineCurve(pts);
                        return m != null && c.SetFrom(m);
                    }
                case Surface s:
                    {
                        var n = s.Nurbs;
                        for (int i = 0; i < n.CvCountU; i++) for (int j = 0; j < n.CvCountV; j++) n.m_cv[i, j] = MorphPoint(n.m_cv[i, j]);
                        return true;
                    }
                case Brep b:
                    foreach (var f in b.m_faces)
                    {
                        for (int i = 0; i < f.m_srf.CvCountU; i++) for (int j = 0; j < f.m_srf.CvCountV; j++) f.m_srf.m_cv[i, j] = MorphPoint(f.m_srf.m_cv[i, j]);
                        if (f.m_trim != null) for (int i = 0; i < f.m_trim.m_v.Count; i++) f.m_trim.m_v[i] = MorphPoint(f.m_trim.m_v[i]);
                        if (f.m_loops != null) foreach (var c in f.m_loops) Morph(c);
                    }
                    return true;
                case Mesh m:
                    for (int i = 0; i < m.m_v.Count; i++) m.m_v[i] = MorphPoint(m.m_v[i]);
                    return true;
                case PointCloud pc:
                    for (int i = 0; i < pc.m_points.Count; i++) pc.m_points[i] = MorphPoint(pc.m_points[i]);
                    return true;
                case SubD sd:
                    return Morph(sd.m_mesh);
                case TextDot td:
                    td.Point = MorphPoint(td.Point); return true;
                default:
                    return false;
            }
        }
    }

    /// <summary>Maps space around surface0 onto surface1: same normalized (u,v), same height along the normal.</summary>
    public class SporphSpaceMorph : SpaceMorph, IDisposable
    {
        readonly Surface m_s0, m_s1;
        public SporphSpaceMorph(Surface surface0, Surface surface1)
        {
            m_s0 = surface0?.ToNurbsSurface(); m_s1 = surface1?.ToNurbsSurface();
        }
        public override Point3d MorphPoint(Point3d point)
        {
            if (m_s0 == null || m_s1 == null || !m_s0.ClosestPoint(point, out double u, out double v)) return point;
            Point3d p0 = m_s0.PointAt(u, v); Vector3d n0 = m_s0.NormalAt(u, v);
            double h = (point - p0) * n0;
            double su = m_s0.Domain(0).NormalizedParameterAt(u), sv = m_s0.Domain(1).NormalizedParameterAt(v);
            double u1 = m_s1.Domain(0).ParameterAt(su), v1 = m_s1.Domain(1).ParameterAt(sv);
            return m_s1.PointAt(u1, v1) + m_s1.NormalAt(u1, v1) * h;
        }
        public void Dispose() { }
    }
}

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

        /// <summary>Intersection curves of two surfaces: the crossing of their meshes, chained, moved onto both
        /// surfaces (alternating closest points) and interpolated.</summary>
        public static bool SurfaceSurface(Surface surfaceA, Surface surfaceB, double tolerance, out Curve[] intersectionCurves, out Point3d[] intersectionPoints)
        {
            intersectionCurves = new Curve[0]; intersectionPoints = new Point3d[0];
            if (surfaceA == null || surfaceB == null) return false;
            var ma = Brep.CreateFromSurface(surfaceA).m_faces[0].Tessellate(32); var mb = Brep.CreateFromSurface(surfaceB).m_faces[0].Tessellate(32);
            var res = new List<Curve>();
            foreach (var chain in MeshMeshChains(ma, mb))
            {
                var c = Refine(chain, new[] { surfaceA, surfaceB }, tolerance);
                if (c != null) res.Add(c);
            }
            intersectionCurves = res.ToArray();
            return true;
        }

        public static bool BrepSurface(Brep brep, Surface surface, double tolerance, out Curve[] intersectionCurves, out Point3d[] intersectionPoints)
        {
            intersectionCurves = new Curve[0]; intersectionPoints = new Point3d[0];
            if (brep == null || surface == null) return false;
            var mb = Brep.CreateFromSurface(surface).m_faces[0].Tessellate(32);
            var curves = new List<Curve>();
            foreach (var f in brep.m_faces)
                foreach (var chain in MeshMeshChains(f.Tessellate(32), mb))
                {
                    var c = Refine(chain, f.m_trim == null ? new Surface[] { f, surface } : new Surface[] { surface }, tolerance);
                    if (c != null) curves.Add(c);
                }
            intersectionCurves = curves.Count > 1 ? Curve.JoinCurves(curves, Math.Max(tolerance, 1e-6)) : curves.ToArray();
            return true;
        }

        /// <summary>Points of a chain moved onto every surface in turn (a few rounds), then a curve through them:
        /// cubic when there are enough points, closed when the chain is.</summary>
        static Curve Refine(List<Point3d> chain, Surface[] surfaces, double tolerance)
        {
            bool closed = chain.Count > 3 && chain[0].DistanceTo(chain[chain.Count - 1]) <= 1e-9;
            var pts = new List<Point3d>();
            int step = Math.Max(1, chain.Count / 200);
            for (int i = 0; i < chain.Count; i += step) pts.Add(chain[i]);
            if (!closed && pts[pts.Count - 1] != chain[chain.Count - 1]) pts.Add(chain[chain.Count - 1]);
            if (closed && pts[pts.Count - 1].DistanceTo(pts[0]) <= 1e-9) pts.RemoveAt(pts.Count - 1);
            for (int i = 0; i < pts.Count; i++)
            {
                var p = pts[i];
                for (int round = 0; round < 6; round++)
                {
                    var q = p;
                    foreach (var s in surfaces) if (s.ClosestPoint(q, out double u, out double v)) q = s.PointAt(u, v);
                    bool done = q.DistanceTo(p) < 1e-10;
                    p = q;
                    if (done) break;
                }
                pts[i] = p;
            }
            var clean = new List<Point3d>();
            foreach (var p in pts) if (clean.Count == 0 || clean[clean.Count - 1].DistanceTo(p) > 1e-9) clean.Add(p);
            if (clean.Count < 2) return null;
            if (closed)
            {
                if (clean.Count >= 4) return Curve.CreateInterpolatedCurve(clean, 3, CurveKnotStyle.ChordPeriodic);
                clean.Add(clean[0]); return new PolylineCurve(clean);
            }
            return clean.Count >= 4 ? Curve.CreateInterpolatedCurve(clean, 3, CurveKnotStyle.Chord) : new PolylineCurve(clean);
        }

        internal static List<Curve> MeshMesh(Mesh a, Mesh b, double tolerance)
        {
            return MeshMeshChains(a, b).Select(c => (Curve)new PolylineCurve(c)).ToList();
        }

        /// <summary>The segments where the triangles of two meshes cross, chained end to end into polylines.</summary>
        internal static List<List<Point3d>> MeshMeshChains(Mesh a, Mesh b)
        {
            var tb = b.Triangles().Select(t => (t.a, t.b, t.c, box: new BoundingBox(new[] { t.a, t.b, t.c }))).ToList();
            var segs = new List<(Point3d, Point3d)>();
            if (tb.Count == 0) return new List<List<Point3d>>();
            // a uniform grid over b's triangles, so each triangle of a meets only its neighbours
            var all = new BoundingBox(b.m_v); all.Inflate(1e-9);
            double cell = Math.Max(1e-9, tb.Average(t => t.box.Diagonal.Length) * 1.5);
            var grid = new Dictionary<(int, int, int), List<int>>();
            (int, int, int) Cell(Point3d p) => ((int)Math.Floor((p.X - all.Min.X) / cell), (int)Math.Floor((p.Y - all.Min.Y) / cell), (int)Math.Floor((p.Z - all.Min.Z) / cell));
            for (int k = 0; k < tb.Count; k++)
            {
                var c0 = Cell(tb[k].box.Min); var c1 = Cell(tb[k].box.Max);
                for (int x = c0.Item1; x <= c1.Item1; x++) for (int y = c0.Item2; y <= c1.Item2; y++) for (int z = c0.Item3; z <= c1.Item3; z++)
                        { if (!grid.TryGetValue((x, y, z), out var l)) grid[(x, y, z)] = l = new List<int>(); l.Add(k); }
            }
            var seen = new HashSet<int>();
            foreach (var (p, q, r, _) in a.Triangles())
            {
                var boxA = new BoundingBox(new[] { p, q, r }); boxA.Inflate(1e-9);
                if (boxA.Max.X < all.Min.X || boxA.Min.X > all.Max.X || boxA.Max.Y < all.Min.Y || boxA.Min.Y > all.Max.Y || boxA.Max.Z < all.Min.Z || boxA.Min.Z > all.Max.Z) continue;
                var c0 = Cell(boxA.Min); var c1 = Cell(boxA.Max);
                seen.Clear();
                for (int x = c0.Item1; x <= c1.Item1; x++) for (int y = c0.Item2; y <= c1.Item2; y++) for (int z = c0.Item3; z <= c1.Item3; z++)
                        {
                            if (!grid.TryGetValue((x, y, z), out var l)) continue;
                            foreach (int k in l)
                            {
                                if (!seen.Add(k)) continue;
                                var t = tb[k];
                                if (t.box.Max.X < boxA.Min.X || t.box.Min.X > boxA.Max.X || t.box.Max.Y < boxA.Min.Y || t.box.Min.Y > boxA.Max.Y || t.box.Max.Z < boxA.Min.Z || t.box.Min.Z > boxA.Max.Z) continue;
                                if (TriTri(p, q, r, t.a, t.b, t.c, out Point3d s0, out Point3d s1) && s0.DistanceTo(s1) > 1e-12) segs.Add((s0, s1));
                            }
                        }
            }
            return Chain(segs, 1e-7 * Math.Max(1, all.Diagonal.Length));
        }

        /// <summary>Joins segments that share end points (within tol) into polylines; closed ones repeat their first point.</summary>
        static List<List<Point3d>> Chain(List<(Point3d, Point3d)> segs, double tol)
        {
            var ends = new Dictionary<(long, long, long), List<int>>();
            (long, long, long) Key(Point3d p) => ((long)Math.Round(p.X / tol), (long)Math.Round(p.Y / tol), (long)Math.Round(p.Z / tol));
            IEnumerable<int> Near(Point3d p)
            {
                var k = Key(p);
                for (long dx = -1; dx <= 1; dx++) for (long dy = -1; dy <= 1; dy++) for (long dz = -1; dz <= 1; dz++)
                            if (ends.TryGetValue((k.Item1 + dx, k.Item2 + dy, k.Item3 + dz), out var l)) foreach (var i in l) yield return i;
            }
            for (int i = 0; i < segs.Count; i++)
                foreach (var p in new[] { segs[i].Item1, segs[i].Item2 })
                { var k = Key(p); if (!ends.TryGetValue(k, out var l)) ends[k] = l = new List<int>(); l.Add(i); }
            var used = new bool[segs.Count];
            var res = new List<List<Point3d>>();
            for (int i = 0; i < segs.Count; i++)
            {
                if (used[i]) continue;
                used[i] = true;
                var chain = new LinkedList<Point3d>(); chain.AddLast(segs[i].Item1); chain.AddLast(segs[i].Item2);
                foreach (bool forward in new[] { true, false })
                {
                    while (true)
                    {
                        var tip = forward ? chain.Last.Value : chain.First.Value;
                        int next = -1; Point3d other = default;
                        foreach (var j in Near(tip))
                        {
                            if (used[j]) continue;
                            if (segs[j].Item1.DistanceTo(tip) <= tol) { next = j; other = segs[j].Item2; break; }
                            if (segs[j].Item2.DistanceTo(tip) <= tol) { next = j; other = segs[j].Item1; break; }
                        }
                        if (next < 0) break;
                        used[next] = true;
                        if (other.DistanceTo(tip) <= tol) continue;
                        if (forward) chain.AddLast(other); else chain.AddFirst(other);
                    }
                }
                var list = chain.ToList();
                if (list.Count > 3 && list[0].DistanceTo(list[list.Count - 1]) <= tol * 10) list[list.Count - 1] = list[0];
                res.Add(list);
            }
            // drop tiny fragments next to longer chains (where a crossing runs along a mesh edge)
            double longest = res.Count == 0 ? 0 : res.Max(Length);
            return res.Where(c => Length(c) > longest * 1e-3 || res.Count == 1).ToList();
        }

        static double Length(List<Point3d> c) { double l = 0; for (int i = 1; i < c.Count; i++) l += c[i - 1].DistanceTo(c[i]); return l; }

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
                        // the curve is resampled (four points for each control point, within bounds), morphed and refitted
                        Curve m;
                        if (c.Degree > 1)
                        {
                            int cvs = (c as NurbsCurve)?.PointCount ?? c.SampleParameters().Count / 8;
                            int n = Math.Max(24, Math.Min(200, 4 * cvs));
                            bool closed = c.IsClosed;
                            var pts = new List<Point3d>();
                            for (int i = 0; i <= n; i++)
                            {
                                if (closed && i == n) break;
                                if (c.NormalizedLengthParameter((double)i / n, out double t)) pts.Add(MorphPoint(c.PointAt(t)));
                            }
                            m = Curve.CreateInterpolatedCurve(pts, 3, closed ? CurveKnotStyle.ChordPeriodic : CurveKnotStyle.Chord);
                        }
                        else
                        {
                            var ts = Curve.Densify(c.SampleParameters(), 4);
                            m = new PolylineCurve(ts.Select(t => MorphPoint(c.PointAt(t))).ToList());
                        }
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

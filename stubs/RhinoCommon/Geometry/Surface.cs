// Stand-in for RhinoCommon (the Rhino API), not Rhino: surfaces. Every surface is a NURBS surface (exact evaluation,
// iso curves, reverse, transform); closest points, rebuilds and extensions work on a fine sampling.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;
using RhinoStandIn;

namespace Rhino.Geometry
{
    public enum IsoStatus { None = 0, X = 1, Y = 2, West = 3, South = 4, East = 5, North = 6 }

    public abstract class Surface : GeometryBase
    {
        public override ObjectType ObjectType => ObjectType.Surface;
        /// <summary>The NURBS form this surface stands on (not a copy).</summary>
        internal abstract NurbsSurface Nurbs { get; }

        public Interval Domain(int direction) => Nurbs.DomainOf(direction);
        public Point3d PointAt(double u, double v) => Nurbs.Evaluate(u, v);
        public override bool IsValid => Nurbs.CvCountU >= 2 && Nurbs.CvCountV >= 2;
        internal override IEnumerable<Point3d> BoxPoints() => Nurbs.SampleGrid(out _, out _).Cast<Point3d>();

        public Vector3d NormalAt(double u, double v)
        {
            var s = Nurbs;
            Interval du = s.DomainOf(0), dv = s.DomainOf(1);
            double hu = Math.Max(1e-9, du.Length * 1e-6), hv = Math.Max(1e-9, dv.Length * 1e-6);
            double u0 = Math.Max(du.Min, u - hu), u1 = Math.Min(du.Max, u + hu), v0 = Math.Max(dv.Min, v - hv), v1 = Math.Min(dv.Max, v + hv);
            Vector3d su = s.Evaluate(u1, v) - s.Evaluate(u0, v), sv = s.Evaluate(u, v1) - s.Evaluate(u, v0);
            if (su.Length < 1e-14)
            {
                // degenerate side (a pole): use the neighbouring iso row
                double vv = v <= dv.Mid ? v + dv.Length * 1e-3 : v - dv.Length * 1e-3;
                su = s.Evaluate(u1, vv) - s.Evaluate(u0, vv);
            }
            if (sv.Length < 1e-14)
            {
                double uu = u <= du.Mid ? u + du.Length * 1e-3 : u - du.Length * 1e-3;
                sv = s.Evaluate(uu, v1) - s.Evaluate(uu, v0);
            }
            var n = Vector3d.CrossProduct(su, sv); n.Unitize();
            return n;
        }

        public bool ClosestPoint(Point3d testPoint, out double u, out double v)
        {
            u = v = RhinoMath.UnsetValue;
            if (!testPoint.IsValid) return false;
            var s = Nurbs;
            var grid = s.SampleGrid(out double[] us, out double[] vs);
            double best = double.MaxValue; int bi = 0, bj = 0;
            for (int i = 0; i < us.Length; i++)
                for (int j = 0; j < vs.Length; j++)
                {
                    double d = grid[i, j].DistanceToSquared(testPoint);
                    if (d < best) { best = d; bi = i; bj = j; }
                }
            double ua = us[Math.Max(0, bi - 1)], ub = us[Math.Min(us.Length - 1, bi + 1)];
            double va = vs[Math.Max(0, bj - 1)], vb = vs[Math.Min(vs.Length - 1, bj + 1)];
            double cu = us[bi], cv = vs[bj];
            // alternate one-dimensional searches in the neighbouring cells
            for (int round = 0; round < 30; round++)
            {
                double lo = ua, hi = ub;
                for (int k = 0; k < 40; k++)
                {
                    double m1 = lo + (hi - lo) / 3, m2 = hi - (hi - lo) / 3;
                    if (s.Evaluate(m1, cv).DistanceToSquared(testPoint) <= s.Evaluate(m2, cv).DistanceToSquared(testPoint)) hi = m2; else lo = m1;
                }
                double nu = 0.5 * (lo + hi);
                lo = va; hi = vb;
                for (int k = 0; k < 40; k++)
                {
                    double m1 = lo + (hi - lo) / 3, m2 = hi - (hi - lo) / 3;
                    if (s.Evaluate(nu, m1).DistanceToSquared(testPoint) <= s.Evaluate(nu, m2).DistanceToSquared(testPoint)) hi = m2; else lo = m1;
                }
                double nv = 0.5 * (lo + hi);
                bool done = Math.Abs(nu - cu) < 1e-13 && Math.Abs(nv - cv) < 1e-13;
                cu = nu; cv = nv;
                if (done) break;
            }
            u = cu; v = cv;
            return true;
        }

        public Curve IsoCurve(int direction, double constantParameter) => Nurbs.Iso(direction, constantParameter);

        public Surface Reverse(int direction)
        {
            if (direction != 0 && direction != 1) return null;
            var s = Nurbs.Copy(); s.ReverseDirection(direction); return s;
        }

        public Surface Transpose()
        {
            var s = Nurbs.Copy(); s.TransposeInPlace(); return s;
        }

        public NurbsSurface ToNurbsSurface() => Nurbs.Copy();
        public Brep ToBrep() => Brep.CreateFromSurface(this);

        public NurbsSurface Rebuild(int uDegree, int vDegree, int uPointCount, int vPointCount)
        {
            if (uDegree < 1 || vDegree < 1 || uPointCount < 2 || vPointCount < 2) return null;
            var s = Nurbs;
            Interval du = s.DomainOf(0), dv = s.DomainOf(1);
            int mu = Math.Max(uPointCount * 4, 24), mv = Math.Max(vPointCount * 4, 24);
            var grid = new Point3d[mu, mv];
            for (int i = 0; i < mu; i++) for (int j = 0; j < mv; j++) grid[i, j] = s.Evaluate(du.ParameterAt((double)i / (mu - 1)), dv.ParameterAt((double)j / (mv - 1)));
            var r = NurbsSurface.FitGrid(grid, uDegree, vDegree, uPointCount, vPointCount);
            r?.SetDomains(du, dv);
            return r;
        }

        /// <summary>Extends the surface across one side by the given length (straight extension along the side tangents).</summary>
        public Surface Extend(IsoStatus edge, double extensionLength, bool smooth)
        {
            if (!(extensionLength > 0)) return null;
            if (edge != IsoStatus.West && edge != IsoStatus.East && edge != IsoStatus.South && edge != IsoStatus.North) return null;
            var s = Nurbs;
            int dir = edge == IsoStatus.West || edge == IsoStatus.East ? 0 : 1;
            bool atEnd = edge == IsoStatus.East || edge == IsoStatus.North;
            Interval d0 = s.DomainOf(0), d1 = s.DomainOf(1);
            Interval dAlong = dir == 0 ? d0 : d1, dAcross = dir == 0 ? d1 : d0;
            int nAlong = Math.Max((dir == 0 ? s.CvCountU : s.CvCountV) * 4, 24), nAcross = Math.Max((dir == 0 ? s.CvCountV : s.CvCountU) * 4, 24);
            int nExt = Math.Max(4, nAlong / 4);
            // average speed across the side, to turn the length into a parameter step
            double edgeParam = atEnd ? dAlong.T1 : dAlong.T0;
            double h = dAlong.Length * 1e-4, speed = 0;
            for (int j = 0; j < nAcross; j++)
            {
                double c = dAcross.ParameterAt((double)j / (nAcross - 1));
                Point3d a = Eval(s, dir, edgeParam, c), b = Eval(s, dir, atEnd ? edgeParam - h : edgeParam + h, c);
                speed += a.DistanceTo(b) / h;
            }
            speed /= nAcross;
            if (!(speed > 0)) return null;
            double dParam = extensionLength / speed;
            int total = nAlong + nExt;
            var grid = new Point3d[dir == 0 ? total : nAcross, dir == 0 ? nAcross : total];
            for (int j = 0; j < nAcross; j++)
            {
                double c = dAcross.ParameterAt((double)j / (nAcross - 1));
                Point3d e = Eval(s, dir, edgeParam, c);
                Vector3d tan = e - Eval(s, dir, atEnd ? edgeParam - h : edgeParam + h, c); tan.Unitize();
                for (int i = 0; i < total; i++)
                {
                    // parameter position along the extended direction, from the start side
                    double a = (double)i / (total - 1);
                    double full = dAlong.Length + dParam;
                    double tpos = atEnd ? dAlong.T0 + a * full : dAlong.T0 - dParam + a * full;
                    Point3d p;
                    if (tpos > dAlong.T1) p = e + tan * ((tpos - dAlong.T1) * speed);
                    else if (tpos < dAlong.T0) p = e + tan * ((dAlong.T0 - tpos) * speed);
                    else p = Eval(s, dir, tpos, c);
                    if (dir == 0) grid[i, j] = p; else grid[j, i] = p;
                }
            }
            int cu = s.CvCountU + (dir == 0 ? 2 : 0), cv = s.CvCountV + (dir == 1 ? 2 : 0);
            var r = NurbsSurface.FitGrid(grid, s.DegreeU, s.DegreeV, Math.Max(cu, s.DegreeU + 1), Math.Max(cv, s.DegreeV + 1));
            if (r == null) return null;
            Interval nd = atEnd ? new Interval(dAlong.T0, dAlong.T1 + dParam) : new Interval(dAlong.T0 - dParam, dAlong.T1);
            r.SetDomains(dir == 0 ? nd : d0, dir == 0 ? d1 : nd);
            return r;
        }

        static Point3d Eval(NurbsSurface s, int dir, double along, double across) => dir == 0 ? s.Evaluate(along, across) : s.Evaluate(across, along);

        public static Surface CreateExtrusion(Curve profile, Vector3d direction)
        {
            if (profile == null || !direction.IsValid || direction.IsZero) return null;
            var c = profile.ToNurbsCurve();
            if (c == null) return null;
            // as in Rhino: u runs along the direction (0 to its length), v along the profile
            int n = c.m_cv.Length;
            var cv = new Point3d[2, n]; double[,] w = c.m_w == null ? null : new double[2, n];
            for (int j = 0; j < n; j++)
            {
                cv[0, j] = c.m_cv[j]; cv[1, j] = c.m_cv[j] + direction;
                if (w != null) { w[0, j] = w[1, j] = c.m_w[j]; }
            }
            double L = direction.Length;
            return new NurbsSurface(1, c.m_deg, cv, w, new[] { 0, 0, L, L }, (double[])c.m_knots.Clone());
        }
    }

    public class NurbsSurface : Surface
    {
        internal int m_du, m_dv;
        internal Point3d[,] m_cv;
        internal double[,] m_w;
        internal double[] m_ku, m_kv;

        internal NurbsSurface(int degreeU, int degreeV, Point3d[,] cv, double[,] weights, double[] knotsU, double[] knotsV)
        {
            m_du = degreeU; m_dv = degreeV; m_cv = cv; m_w = weights; m_ku = knotsU; m_kv = knotsV;
        }

        internal override NurbsSurface Nurbs => this;
        public int DegreeU => m_du;
        public int DegreeV => m_dv;
        public bool IsRational => m_w != null;
        internal int CvCountU => m_cv.GetLength(0);
        internal int CvCountV => m_cv.GetLength(1);

        internal Interval DomainOf(int dir) => dir == 0 ? new Interval(m_ku[m_du], m_ku[CvCountU]) : new Interval(m_kv[m_dv], m_kv[CvCountV]);

        internal Point3d Evaluate(double u, double v)
        {
            int nu = CvCountU, nv = CvCountV;
            u = RhinoMath.Clamp(u, m_ku[m_du], m_ku[nu]); v = RhinoMath.Clamp(v, m_kv[m_dv], m_kv[nv]);
            int su = RhinoStandIn.Nurbs.FindSpan(nu, m_du, u, m_ku), sv = RhinoStandIn.Nurbs.FindSpan(nv, m_dv, v, m_kv);
            var Nu = RhinoStandIn.Nurbs.BasisFuns(su, u, m_du, m_ku); var Nv = RhinoStandIn.Nurbs.BasisFuns(sv, v, m_dv, m_kv);
            double x = 0, y = 0, z = 0, w = 0;
            for (int a = 0; a <= m_du; a++)
                for (int b = 0; b <= m_dv; b++)
                {
                    int i = su - m_du + a, j = sv - m_dv + b;
                    double wt = m_w == null ? 1 : m_w[i, j], f = Nu[a] * Nv[b] * wt;
                    x += f * m_cv[i, j].X; y += f * m_cv[i, j].Y; z += f * m_cv[i, j].Z; w += f;
                }
            return w == 0 ? Point3d.Unset : new Point3d(x / w, y / w, z / w);
        }

        internal static double[] SampleParams(double[] U, int p, int n)
        {
            var res = new List<double> { U[p] };
            int spans = Math.Max(1, n - p);
            int per = p == 1 ? 1 : Math.Max(2, Math.Min(Math.Max(6, 3 * p), 160 / spans));
            for (int i = p; i < n; i++)
            {
                if (U[i + 1] <= U[i]) continue;
                for (int k = 1; k <= per; k++) res.Add(U[i] + (U[i + 1] - U[i]) * k / per);
            }
            return res.ToArray();
        }

        long m_gridKey = long.MinValue; Point3d[,] m_grid; double[] m_gridUs, m_gridVs;

        internal long ContentKey()
        {
            long h = 1469598103934665603L ^ (m_du * 31 + m_dv);
            foreach (var p in m_cv) { h = Curve.Hash(h, p.X); h = Curve.Hash(h, p.Y); h = Curve.Hash(h, p.Z); }
            if (m_w != null) foreach (var w in m_w) h = Curve.Hash(h, w);
            foreach (var k in m_ku) h = Curve.Hash(h, k);
            foreach (var k in m_kv) h = Curve.Hash(h, k);
            return h;
        }

        /// <summary>Points of the surface on its sampling parameters (cached while the surface is unchanged; not to be changed).</summary>
        internal Point3d[,] SampleGrid(out double[] us, out double[] vs)
        {
            long key = ContentKey();
            if (key != m_gridKey || m_grid == null)
            {
                var su = SampleParams(m_ku, m_du, CvCountU); var sv = SampleParams(m_kv, m_dv, CvCountV);
                var g = new Point3d[su.Length, sv.Length];
                for (int i = 0; i < su.Length; i++) for (int j = 0; j < sv.Length; j++) g[i, j] = Evaluate(su[i], sv[j]);
                m_grid = g; m_gridUs = su; m_gridVs = sv; m_gridKey = key;
            }
            us = m_gridUs; vs = m_gridVs;
            return m_grid;
        }

        internal NurbsSurface Copy() => new NurbsSurface(m_du, m_dv, (Point3d[,])m_cv.Clone(), (double[,])m_w?.Clone(), (double[])m_ku.Clone(), (double[])m_kv.Clone());

        internal NurbsCurve Iso(int direction, double c)
        {
            if (direction != 0 && direction != 1) return null;
            int nu = CvCountU, nv = CvCountV;
            if (direction == 0)
            {
                // u varies, v = c
                c = RhinoMath.Clamp(c, m_kv[m_dv], m_kv[nv]);
                int sv = RhinoStandIn.Nurbs.FindSpan(nv, m_dv, c, m_kv); var N = RhinoStandIn.Nurbs.BasisFuns(sv, c, m_dv, m_kv);
                var cv = new Point3d[nu]; var w = m_w == null ? null : new double[nu];
                for (int i = 0; i < nu; i++)
                {
                    double x = 0, y = 0, z = 0, ww = 0;
                    for (int b = 0; b <= m_dv; b++) { int j = sv - m_dv + b; double wt = m_w == null ? 1 : m_w[i, j], f = N[b] * wt; x += f * m_cv[i, j].X; y += f * m_cv[i, j].Y; z += f * m_cv[i, j].Z; ww += f; }
                    cv[i] = new Point3d(x / ww, y / ww, z / ww); if (w != null) w[i] = ww;
                }
                return new NurbsCurve(m_du, cv, w, (double[])m_ku.Clone());
            }
            else
            {
                c = RhinoMath.Clamp(c, m_ku[m_du], m_ku[nu]);
                int su = RhinoStandIn.Nurbs.FindSpan(nu, m_du, c, m_ku); var N = RhinoStandIn.Nurbs.BasisFuns(su, c, m_du, m_ku);
                var cv = new Point3d[nv]; var w = m_w == null ? null : new double[nv];
                for (int j = 0; j < nv; j++)
                {
                    double x = 0, y = 0, z = 0, ww = 0;
                    for (int a = 0; a <= m_du; a++) { int i = su - m_du + a; double wt = m_w == null ? 1 : m_w[i, j], f = N[a] * wt; x += f * m_cv[i, j].X; y += f * m_cv[i, j].Y; z += f * m_cv[i, j].Z; ww += f; }
                    cv[j] = new Point3d(x / ww, y / ww, z / ww); if (w != null) w[j] = ww;
                }
                return new NurbsCurve(m_dv, cv, w, (double[])m_kv.Clone());
            }
        }

        internal void ReverseDirection(int dir)
        {
            int nu = CvCountU, nv = CvCountV;
            var cv = new Point3d[nu, nv]; var w = m_w == null ? null : new double[nu, nv];
            for (int i = 0; i < nu; i++)
                for (int j = 0; j < nv; j++)
                {
                    int si = dir == 0 ? nu - 1 - i : i, sj = dir == 1 ? nv - 1 - j : j;
                    cv[i, j] = m_cv[si, sj]; if (w != null) w[i, j] = m_w[si, sj];
                }
            m_cv = cv; m_w = w;
            double[] K = dir == 0 ? m_ku : m_kv;
            double a = K[0], b = K[K.Length - 1];
            var R = new double[K.Length];
            for (int i = 0; i < K.Length; i++) R[i] = a + b - K[K.Length - 1 - i];
            if (dir == 0) m_ku = R; else m_kv = R;
        }

        internal void TransposeInPlace()
        {
            int nu = CvCountU, nv = CvCountV;
            var cv = new Point3d[nv, nu]; var w = m_w == null ? null : new double[nv, nu];
            for (int i = 0; i < nu; i++) for (int j = 0; j < nv; j++) { cv[j, i] = m_cv[i, j]; if (w != null) w[j, i] = m_w[i, j]; }
            m_cv = cv; m_w = w;
            (m_du, m_dv) = (m_dv, m_du); (m_ku, m_kv) = (m_kv, m_ku);
        }

        internal void SetDomains(Interval du, Interval dv)
        {
            Remap(m_ku, DomainOf(0), du); Remap(m_kv, DomainOf(1), dv);
        }
        static void Remap(double[] K, Interval from, Interval to)
        {
            if (!(from.Length != 0) || !(to.Length != 0)) return;
            for (int i = 0; i < K.Length; i++) K[i] = to.T0 + (K[i] - from.T0) * to.Length / from.Length;
        }

        /// <summary>Least-squares surface through a grid of points (rows fitted along u, then the results along v).</summary>
        internal static NurbsSurface FitGrid(Point3d[,] grid, int du, int dv, int cu, int cv)
        {
            int mu = grid.GetLength(0), mv = grid.GetLength(1);
            cu = Math.Min(cu, mu); cv = Math.Min(cv, mv);
            var parU = Enumerable.Range(0, mu).Select(i => (double)i / (mu - 1)).ToArray();
            var parV = Enumerable.Range(0, mv).Select(i => (double)i / (mv - 1)).ToArray();
            // fit along u for every v sample
            var rows = new NurbsCurve[mv];
            for (int j = 0; j < mv; j++)
            {
                var pts = new Point3d[mu]; for (int i = 0; i < mu; i++) pts[i] = grid[i, j];
                rows[j] = RhinoStandIn.Nurbs.Approximate(pts, parU, du, cu);
                if (rows[j] == null) return null;
            }
            int ncu = rows[0].m_cv.Length;
            var net = new Point3d[ncu, 0];
            NurbsCurve[] cols = new NurbsCurve[ncu];
            for (int i = 0; i < ncu; i++)
            {
                var pts = new Point3d[mv]; for (int j = 0; j < mv; j++) pts[j] = rows[j].m_cv[i];
                cols[i] = RhinoStandIn.Nurbs.Approximate(pts, parV, dv, cv);
                if (cols[i] == null) return null;
            }
            int ncv = cols[0].m_cv.Length;
            var cvs = new Point3d[ncu, ncv];
            for (int i = 0; i < ncu; i++) for (int j = 0; j < ncv; j++) cvs[i, j] = cols[i].m_cv[j];
            return new NurbsSurface(rows[0].m_deg, cols[0].m_deg, cvs, null, (double[])rows[0].m_knots.Clone(), (double[])cols[0].m_knots.Clone());
        }

        /// <summary>Surface interpolating a grid of points (rows along u).</summary>
        internal static NurbsSurface InterpolateGrid(Point3d[,] grid, int du, int dv)
        {
            int mu = grid.GetLength(0), mv = grid.GetLength(1);
            return FitGrid(grid, Math.Min(du, mu - 1), Math.Min(dv, mv - 1), mu, mv);
        }

        public override GeometryBase Duplicate() => Copy();
        public override bool Transform(Transform xform)
        {
            for (int i = 0; i < CvCountU; i++) for (int j = 0; j < CvCountV; j++) m_cv[i, j] = xform * m_cv[i, j];
            return true;
        }
    }

    /// <summary>An extruded profile; the stand-in keeps it as its NURBS surface.</summary>
    public class Extrusion : Surface
    {
        internal NurbsSurface m_srf;
        internal Extrusion(NurbsSurface srf) { m_srf = srf; }
        public static Extrusion Create(Curve planarCurve, double height, bool cap)
        {
            if (planarCurve == null || !planarCurve.TryGetPlane(out Plane pl)) return null;
            var s = CreateExtrusion(planarCurve, pl.ZAxis * height) as NurbsSurface;
            return s == null ? null : new Extrusion(s);
        }
        public override ObjectType ObjectType => ObjectType.Extrusion;
        internal override NurbsSurface Nurbs => m_srf;
        public override GeometryBase Duplicate() => new Extrusion(m_srf.Copy());
        public override bool Transform(Transform xform) => m_srf.Transform(xform);
    }
}

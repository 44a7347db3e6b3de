// Stand-in for RhinoCommon (the Rhino API), not Rhino: lofts. The surface runs through the curves in order, each
// curve sampled by normalized length, so curves of different parametrisation line up by arc length.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
    public enum LoftType { Normal = 0, Loose = 1, Tight = 2, Straight = 3, Developable = 4, Uniform = 5 }

    public partial class Brep
    {
        /// <summary>One surface through the curves (two at least, counting valid start and end points); null for fewer.
        /// Each section runs the same way as the one before it; closed adds the first section again at the end.</summary>
        public static Brep[] CreateFromLoft(IEnumerable<Curve> curves, Point3d start, Point3d end, LoftType loftType, bool closed)
        {
            var cs = curves?.Where(c => c != null).Select(c => c.DuplicateCurve()).ToList();
            if (cs == null || cs.Count == 0 || cs.Count + (start.IsValid ? 1 : 0) + (end.IsValid ? 1 : 0) < 2) return null;
            for (int j = 1; j < cs.Count; j++)
            {
                Curve a = cs[j - 1], c = cs[j];
                if (c.IsClosed && a.IsClosed)
                {
                    if (a.TryGetPlane(out Plane pa, 1e-3) && c.ClosedCurveOrientation(pa.ZAxis) != a.ClosedCurveOrientation(pa.ZAxis)) c.Reverse();
                }
                else if (c.PointAtStart.DistanceTo(a.PointAtStart) + c.PointAtEnd.DistanceTo(a.PointAtEnd) > c.PointAtStart.DistanceTo(a.PointAtEnd) + c.PointAtEnd.DistanceTo(a.PointAtStart))
                    c.Reverse();
            }
            int nu = 32;
            var rows = new List<Point3d[]>();
            if (start.IsValid) rows.Add(Enumerable.Repeat(start, nu).ToArray());
            foreach (var c in cs) rows.Add(Enumerable.Range(0, nu).Select(i => c.PointAtNormalizedLength((double)i / (nu - 1))).ToArray());
            if (end.IsValid) rows.Add(Enumerable.Repeat(end, nu).ToArray());
            if (closed && rows.Count > 2) rows.Add(rows[0]);
            int nv = rows.Count;
            var grid = new Point3d[nu, nv];
            for (int j = 0; j < nv; j++)
                for (int i = 0; i < nu; i++)
                    grid[i, j] = rows[j][i];
            int degV = loftType == LoftType.Straight ? 1 : Math.Min(3, nv - 1);
            var srf = NurbsSurface.InterpolateGrid(grid, 3, degV);
            if (srf == null) return null;
            var b = new Brep(); b.AddFace(srf);
            return new[] { b };
        }
    }
}

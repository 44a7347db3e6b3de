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
        /// <summary>One surface through the curves (two at least); null for fewer curves. The seam points are ignored.</summary>
        public static Brep[] CreateFromLoft(IEnumerable<Curve> curves, Point3d start, Point3d end, LoftType loftType, bool closed)
        {
            var cs = curves?.Where(c => c != null).ToList();
            if (cs == null || cs.Count < 2) return null;
            int nu = 32, nv = cs.Count;
            var grid = new Point3d[nu, nv];
            for (int j = 0; j < nv; j++)
                for (int i = 0; i < nu; i++)
                    grid[i, j] = cs[j].PointAtNormalizedLength((double)i / (nu - 1));
            int degV = loftType == LoftType.Straight ? 1 : Math.Min(3, nv - 1);
            var srf = NurbsSurface.InterpolateGrid(grid, 3, degV);
            if (srf == null) return null;
            var b = new Brep(); b.AddFace(srf);
            return new[] { b };
        }
    }
}

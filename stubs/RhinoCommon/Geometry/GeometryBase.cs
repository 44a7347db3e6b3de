// Stand-in for RhinoCommon (the Rhino API), not Rhino: the geometry base classes and the small geometry kinds
// (point cloud, text dot, annotations, instance references), plus the helper maths they share.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Runtime;
using RhinoStandIn;

namespace Rhino.Geometry
{
    public abstract class GeometryBase : CommonObject
    {
        public virtual ObjectType ObjectType => ObjectType.None;
        public abstract GeometryBase Duplicate();
        public abstract bool Transform(Transform xform);
        /// <summary>Points whose bounding box is the geometry's bounding box (control points or a fine sampling).</summary>
        internal abstract IEnumerable<Point3d> BoxPoints();

        public BoundingBox GetBoundingBox(bool accurate) => new BoundingBox(BoxPoints());
        /// <summary>The box aligned with the plane, in plane coordinates.</summary>
        public BoundingBox GetBoundingBox(Plane plane)
        {
            if (!plane.IsValid) return BoundingBox.Empty;
            var xf = Geometry.Transform.ChangeBasisInverse(plane);
            return new BoundingBox(BoxPoints().Select(p => xf * p));
        }
        public BoundingBox GetBoundingBox(Transform xform) => new BoundingBox(BoxPoints().Select(p => xform * p));
        public bool Translate(Vector3d translationVector) => Transform(Geometry.Transform.Translation(translationVector));
        public bool Translate(double x, double y, double z) => Transform(Geometry.Transform.Translation(x, y, z));
        public bool Rotate(double angleRadians, Vector3d rotationAxis, Point3d rotationCenter) => Transform(Geometry.Transform.Rotation(angleRadians, rotationAxis, rotationCenter));
        public bool Scale(double scaleFactor) => Transform(Geometry.Transform.Scale(Point3d.Origin, scaleFactor));
        public override bool IsValid => BoxPoints().Any();
    }

    /// <summary>The geometry of a point object (RhinoCommon names it Point; that name would hide System.Drawing.Point in the plug-in).</summary>
    internal sealed class PointGeometry : GeometryBase
    {
        public Point3d Location;
        public PointGeometry(Point3d location) { Location = location; }
        public override ObjectType ObjectType => ObjectType.Point;
        public override GeometryBase Duplicate() => new PointGeometry(Location);
        public override bool Transform(Transform xform) { Location = xform * Location; return true; }
        internal override IEnumerable<Point3d> BoxPoints() { yield return Location; }
    }

    public class PointCloud : GeometryBase
    {
        internal readonly List<Point3d> m_points = new List<Point3d>();
        public PointCloud() { }
        public PointCloud(IEnumerable<Point3d> points) { m_points.AddRange(points); }
        public override ObjectType ObjectType => ObjectType.PointSet;
        public int Count => m_points.Count;
        public void Add(Point3d point) => m_points.Add(point);
        public Point3d[] GetPoints() => m_points.ToArray();
        public override GeometryBase Duplicate() => new PointCloud(m_points);
        public override bool Transform(Transform xform) { for (int i = 0; i < m_points.Count; i++) m_points[i] = xform * m_points[i]; return true; }
        internal override IEnumerable<Point3d> BoxPoints() => m_points;
    }

    public class TextDot : GeometryBase
    {
        public TextDot(string text, Point3d location) { Text = text; Point = location; }
        public override ObjectType ObjectType => ObjectType.TextDot;
        public string Text { get; set; }
        public string SecondaryText { get; set; }
        public Point3d Point { get; set; }
        public int FontHeight { get; set; } = 14;
        public override GeometryBase Duplicate() => new TextDot(Text, Point) { SecondaryText = SecondaryText, FontHeight = FontHeight };
        public override bool Transform(Transform xform) { Point = xform * Point; return true; }
        internal override IEnumerable<Point3d> BoxPoints() { yield return Point; }
    }

    public enum AnnotationType { Unset = 0, Aligned = 1, Angular = 2, Diameter = 3, Radius = 4, Rotated = 5, Ordinate = 6, ArcLen = 7, CenterMark = 8, Text = 9, Leader = 10, Angular3pt = 11 }

    public abstract class AnnotationBase : GeometryBase
    {
        internal Plane m_plane = Plane.WorldXY;
        public override ObjectType ObjectType => ObjectType.Annotation;
        public abstract AnnotationType AnnotationType { get; }
        public string PlainText { get; set; } = "";
        /// <summary>The text with its formatting; the stand-in keeps plain text, so both read the same string.</summary>
        public string RichText { get => PlainText; set => PlainText = value ?? ""; }
        public double TextHeight { get; set; } = 1.0;
        public Plane Plane { get => m_plane; set => m_plane = value; }
        public override bool Transform(Transform xform) => m_plane.Transform(xform) | true;
    }

    public class TextEntity : AnnotationBase
    {
        public TextEntity() { }
        public override AnnotationType AnnotationType => AnnotationType.Text;
        public static TextEntity Create(string text, Plane plane) => new TextEntity { PlainText = text, m_plane = plane };
        public override GeometryBase Duplicate() => new TextEntity { PlainText = PlainText, TextHeight = TextHeight, m_plane = m_plane };
        internal override IEnumerable<Point3d> BoxPoints()
        {
            double w = Math.Max(1, (PlainText ?? "").Length) * TextHeight * 0.6;
            yield return m_plane.Origin; yield return m_plane.PointAt(w, TextHeight);
        }
    }

    public class Leader : AnnotationBase
    {
        internal List<Point3d> m_points = new List<Point3d>();
        public Leader() { }
        public override AnnotationType AnnotationType => AnnotationType.Leader;
        public static Leader Create(string text, Plane plane, Point3d[] points) => new Leader { PlainText = text, m_plane = plane, m_points = points.ToList() };
        public Point3d[] Points3D => m_points.ToArray();
        public override GeometryBase Duplicate() => new Leader { PlainText = PlainText, TextHeight = TextHeight, m_plane = m_plane, m_points = new List<Point3d>(m_points) };
        public override bool Transform(Transform xform)
        {
            for (int i = 0; i < m_points.Count; i++) m_points[i] = xform * m_points[i];
            return base.Transform(xform);
        }
        internal override IEnumerable<Point3d> BoxPoints() => m_points.Count > 0 ? m_points : new List<Point3d> { m_plane.Origin };
    }

    public class InstanceReferenceGeometry : GeometryBase
    {
        public InstanceReferenceGeometry(Guid instanceDefinitionId, Transform transform) { ParentIdefId = instanceDefinitionId; Xform = transform; }
        public override ObjectType ObjectType => ObjectType.InstanceReference;
        public Guid ParentIdefId { get; }
        public Transform Xform { get; private set; }
        public override GeometryBase Duplicate() => new InstanceReferenceGeometry(ParentIdefId, Xform);
        public override bool Transform(Transform xform) { Xform = xform * Xform; return true; }
        internal override IEnumerable<Point3d> BoxPoints()
        {
            var idef = RhinoDoc.ActiveDoc?.InstanceDefinitions.FindId(ParentIdefId);
            if (idef == null) { yield return Xform * Point3d.Origin; yield break; }
            foreach (var o in idef.GetObjects()) foreach (var p in o.Geometry.BoxPoints()) yield return Xform * p;
        }
    }
}

namespace RhinoStandIn
{
    using Rhino;
    using Rhino.Geometry;

    internal static class GeomUtil
    {
        /// <summary>Parameters (0..1) of the closest points of two segments.</summary>
        public static void SegmentSegment(Point3d a0, Point3d a1, Point3d b0, Point3d b1, out double s, out double t)
        {
            Vector3d d1 = a1 - a0, d2 = b1 - b0, r = a0 - b0;
            double a = d1 * d1, e = d2 * d2, f = d2 * r;
            if (a <= 1e-30 && e <= 1e-30) { s = t = 0; return; }
            if (a <= 1e-30) { s = 0; t = RhinoMath.Clamp(f / e, 0, 1); return; }
            double c = d1 * r;
            if (e <= 1e-30) { t = 0; s = RhinoMath.Clamp(-c / a, 0, 1); return; }
            double b = d1 * d2, denom = a * e - b * b;
            s = denom > 1e-30 ? RhinoMath.Clamp((b * f - c * e) / denom, 0, 1) : 0;
            t = (b * s + f) / e;
            if (t < 0) { t = 0; s = RhinoMath.Clamp(-c / a, 0, 1); }
            else if (t > 1) { t = 1; s = RhinoMath.Clamp((b - c) / a, 0, 1); }
        }

        /// <summary>Least-squares plane through points (smallest eigenvector of the covariance, by Jacobi rotations).</summary>
        public static bool FitPlane(IList<Point3d> pts, out Plane plane)
        {
            plane = Plane.Unset;
            if (pts.Count < 2) return false;
            double cx = pts.Average(p => p.X), cy = pts.Average(p => p.Y), cz = pts.Average(p => p.Z);
            var c = new Point3d(cx, cy, cz);
            var m = new double[3, 3];
            foreach (var p in pts)
            {
                double[] d = { p.X - cx, p.Y - cy, p.Z - cz };
                for (int i = 0; i < 3; i++) for (int j = 0; j < 3; j++) m[i, j] += d[i] * d[j];
            }
            Jacobi(m, out double[] eval, out double[,] evec);
            int[] order = { 0, 1, 2 };
            Array.Sort(order, (a, b) => eval[a].CompareTo(eval[b]));
            Vector3d n = new Vector3d(evec[0, order[0]], evec[1, order[0]], evec[2, order[0]]);
            Vector3d x = new Vector3d(evec[0, order[2]], evec[1, order[2]], evec[2, order[2]]);
            if (eval[order[1]] <= 1e-24 * Math.Max(1, eval[order[2]]))
            {
                // collinear points: any plane through the line
                if (!x.Unitize()) return false;
                plane = new Plane(c, x, Vector3d.Perpendicular(x));
                return true;
            }
            if (!n.Unitize()) return false;
            // a deterministic normal direction: prefer +Z, then +Y, then +X
            if (n.Z < -1e-12 || (Math.Abs(n.Z) <= 1e-12 && (n.Y < -1e-12 || (Math.Abs(n.Y) <= 1e-12 && n.X < 0)))) n = -n;
            plane = new Plane(c, n);
            return true;
        }

        static void Jacobi(double[,] a, out double[] d, out double[,] v)
        {
            v = new double[3, 3]; d = new double[3];
            for (int i = 0; i < 3; i++) { v[i, i] = 1; }
            for (int sweep = 0; sweep < 50; sweep++)
            {
                double off = Math.Abs(a[0, 1]) + Math.Abs(a[0, 2]) + Math.Abs(a[1, 2]);
                if (off < 1e-300) break;
                for (int p = 0; p < 2; p++)
                    for (int q = p + 1; q < 3; q++)
                    {
                        if (Math.Abs(a[p, q]) < 1e-300) continue;
                        double theta = (a[q, q] - a[p, p]) / (2 * a[p, q]);
                        double t = Math.Sign(theta) / (Math.Abs(theta) + Math.Sqrt(theta * theta + 1));
                        if (theta == 0) t = 1;
                        double c = 1 / Math.Sqrt(t * t + 1), s = t * c;
                        for (int k = 0; k < 3; k++)
                        {
                            double akp = a[k, p], akq = a[k, q];
                            a[k, p] = c * akp - s * akq; a[k, q] = s * akp + c * akq;
                        }
                        for (int k = 0; k < 3; k++)
                        {
                            double apk = a[p, k], aqk = a[q, k];
                            a[p, k] = c * apk - s * aqk; a[q, k] = s * apk + c * aqk;
                        }
                        for (int k = 0; k < 3; k++)
                        {
                            double vkp = v[k, p], vkq = v[k, q];
                            v[k, p] = c * vkp - s * vkq; v[k, q] = s * vkp + c * vkq;
                        }
                    }
            }
            for (int i = 0; i < 3; i++) d[i] = a[i, i];
        }

        public static List<Point3d> To2d(IEnumerable<Point3d> pts, Plane plane)
        {
            var xf = Transform.ChangeBasisInverse(plane);
            return pts.Select(p => { var q = xf * p; return new Point3d(q.X, q.Y, 0); }).ToList();
        }

        /// <summary>Signed area (shoelace) of the points seen in the plane: positive when counter-clockwise.</summary>
        public static double SignedArea(IList<Point3d> pts, Plane plane)
        {
            var q = To2d(pts, plane); double a = 0;
            for (int i = 0; i < q.Count; i++) { var p0 = q[i]; var p1 = q[(i + 1) % q.Count]; a += p0.X * p1.Y - p1.X * p0.Y; }
            return 0.5 * a;
        }

        public static bool PointInPolygon(Point3d p, IList<Point3d> poly)
        {
            bool inside = false;
            for (int i = 0, j = poly.Count - 1; i < poly.Count; j = i++)
            {
                if ((poly[i].Y > p.Y) != (poly[j].Y > p.Y) &&
                    p.X < (poly[j].X - poly[i].X) * (p.Y - poly[i].Y) / (poly[j].Y - poly[i].Y) + poly[i].X)
                    inside = !inside;
            }
            return inside;
        }

        /// <summary>Intersection of two infinite lines in the XY plane (z taken from the first line's end).</summary>
        public static bool LineLine2d(Point3d a0, Point3d a1, Point3d b0, Point3d b1, out Point3d x)
        {
            x = Point3d.Unset;
            double dx1 = a1.X - a0.X, dy1 = a1.Y - a0.Y, dx2 = b1.X - b0.X, dy2 = b1.Y - b0.Y;
            double den = dx1 * dy2 - dy1 * dx2;
            if (Math.Abs(den) < 1e-12 * Math.Max(1e-30, Math.Sqrt((dx1 * dx1 + dy1 * dy1) * (dx2 * dx2 + dy2 * dy2)))) return false;
            double s = ((b0.X - a0.X) * dy2 - (b0.Y - a0.Y) * dx2) / den;
            x = new Point3d(a0.X + dx1 * s, a0.Y + dy1 * s, a1.Z);
            return true;
        }

        /// <summary>Ray/triangle intersection (Moller-Trumbore); t is in units of the direction.</summary>
        public static bool RayTriangle(Point3d o, Vector3d d, Point3d a, Point3d b, Point3d c, out double t)
        {
            t = 0;
            Vector3d e1 = b - a, e2 = c - a, p = Vector3d.CrossProduct(d, e2);
            double det = e1 * p;
            if (Math.Abs(det) < 1e-20) return false;
            double inv = 1 / det; Vector3d s = o - a;
            double u = (s * p) * inv; if (u < -1e-12 || u > 1 + 1e-12) return false;
            Vector3d q = Vector3d.CrossProduct(s, e1);
            double v = (d * q) * inv; if (v < -1e-12 || u + v > 1 + 1e-12) return false;
            t = (e2 * q) * inv;
            return true;
        }

        public static Point3d ClosestOnTriangle(Point3d p, Point3d a, Point3d b, Point3d c)
        {
            Vector3d ab = b - a, ac = c - a, ap = p - a;
            double d1 = ab * ap, d2 = ac * ap;
            if (d1 <= 0 && d2 <= 0) return a;
            Vector3d bp = p - b; double d3 = ab * bp, d4 = ac * bp;
            if (d3 >= 0 && d4 <= d3) return b;
            double vc = d1 * d4 - d3 * d2;
            if (vc <= 0 && d1 >= 0 && d3 <= 0) return a + ab * (d1 / (d1 - d3));
            Vector3d cp = p - c; double d5 = ab * cp, d6 = ac * cp;
            if (d6 >= 0 && d5 <= d6) return c;
            double vb = d5 * d2 - d1 * d6;
            if (vb <= 0 && d2 >= 0 && d6 <= 0) return a + ac * (d2 / (d2 - d6));
            double va = d3 * d6 - d5 * d4;
            if (va <= 0 && (d4 - d3) >= 0 && (d5 - d6) >= 0) return b + (c - b) * ((d4 - d3) / ((d4 - d3) + (d5 - d6)));
            double den = 1 / (va + vb + vc);
            return a + ab * (vb * den) + ac * (vc * den);
        }
    }
}

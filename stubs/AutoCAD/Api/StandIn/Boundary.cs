// Stand-in for the AutoCAD program's boundary tracing (Editor.TraceBoundary), not AutoCAD: the smallest closed region
// around a point, found in the plan graph of the current space's curves and those in its block references (arcs as
// short chords), returned as a new closed polyline that is not in the drawing.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace AcStandIn
{
    internal static class Boundary
    {
        internal static DBObjectCollection Trace(Database db, Point3d seed, bool detectIslands)
        {
            var result = new DBObjectCollection();
            var segments = new List<(Point2d A, Point2d B)>();
            Collect(db.CurrentSpaceId, Matrix3d.Identity, segments, 0);
            if (segments.Count < 3) return result;
            double scale = segments.Max(s => Math.Max(Math.Max(Math.Abs(s.A.X), Math.Abs(s.A.Y)), Math.Max(Math.Abs(s.B.X), Math.Abs(s.B.Y))));
            double tol = Math.Max(1e-9, scale * 1e-9);

            // split every segment where others cross or touch it
            var vertices = new List<Point2d>();
            var index = new Dictionary<(long, long), int>();
            int Vertex(Point2d p)
            {
                double grid = tol * 1000;
                var key = ((long)Math.Round(p.X / grid), (long)Math.Round(p.Y / grid));
                if (index.TryGetValue(key, out int v)) return v;
                vertices.Add(p);
                return index[key] = vertices.Count - 1;
            }
            var edges = new HashSet<(int, int)>();
            for (int i = 0; i < segments.Count; i++)
            {
                var (a, b) = segments[i];
                var ts = new List<double> { 0, 1 };
                for (int j = 0; j < segments.Count; j++)
                {
                    if (i == j) continue;
                    foreach (double t in Crossings(a, b, segments[j].A, segments[j].B, tol)) ts.Add(t);
                }
                ts.Sort();
                int previous = Vertex(a);
                foreach (double t in ts.Skip(1))
                {
                    int v = Vertex(new Point2d(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t));
                    if (v != previous)
                    {
                        edges.Add((previous, v));
                        edges.Add((v, previous));
                    }
                    previous = v;
                }
            }

            // drop dangling edges, then walk the faces (each half-edge once, the face on its left)
            var neighbours = new Dictionary<int, List<int>>();
            foreach (var (u, v) in edges)
            {
                if (!neighbours.TryGetValue(u, out var list)) neighbours[u] = list = new List<int>();
                list.Add(v);
            }
            bool pruned = true;
            while (pruned)
            {
                pruned = false;
                foreach (var u in neighbours.Keys.ToList())
                {
                    if (neighbours[u].Count > 1) continue;
                    foreach (var v in neighbours[u]) neighbours[v].Remove(u);
                    neighbours.Remove(u);
                    pruned = true;
                }
            }
            foreach (var u in neighbours.Keys.ToList())
                neighbours[u] = neighbours[u].OrderBy(v => Math.Atan2(vertices[v].Y - vertices[u].Y, vertices[v].X - vertices[u].X)).ToList();

            var seen = new HashSet<(int, int)>();
            var p = new Point2d(seed.X, seed.Y);
            List<int> best = null;
            double bestArea = double.MaxValue;
            foreach (var u in neighbours.Keys)
            {
                foreach (var first in neighbours[u])
                {
                    if (seen.Contains((u, first))) continue;
                    var loop = new List<int>();
                    int from = u, to = first;
                    for (int guard = 0; guard <= edges.Count && seen.Add((from, to)); guard++)
                    {
                        loop.Add(from);
                        var around = neighbours[to];
                        int back = around.IndexOf(from);
                        int next = around[(back - 1 + around.Count) % around.Count];
                        from = to;
                        to = next;
                    }
                    double area = Area(loop, vertices);
                    if (area > tol && area < bestArea && Inside(p, loop, vertices))
                    {
                        best = loop;
                        bestArea = area;
                    }
                }
            }
            if (best == null) return result;

            var corners = best.Where((v, i) => !Collinear(vertices[best[(i - 1 + best.Count) % best.Count]], vertices[v], vertices[best[(i + 1) % best.Count]], tol)).ToList();
            var pl = new Polyline(corners.Count);
            for (int i = 0; i < corners.Count; i++) pl.AddVertexAt(i, vertices[corners[i]], 0, 0, 0);
            pl.Closed = true;
            pl.Elevation = seed.Z;
            result.Add(pl);
            return result;
        }

        /// <summary>The plan segments of the block's curves, and of the curves inside its block references.</summary>
        private static void Collect(ObjectId blockId, Matrix3d transform, List<(Point2d A, Point2d B)> segments, int depth)
        {
            foreach (var id in Picking.EntitiesOf(blockId))
            {
                var e = Picking.Get(id);
                if (e is BlockReference reference)
                {
                    if (depth < 8) Collect(reference.BlockTableRecord, transform * reference.BlockTransform, segments, depth + 1);
                    continue;
                }
                var pts = Picking.Tessellate(e);
                if (pts == null) continue;
                for (int i = 0; i + 1 < pts.Count; i++)
                {
                    Point3d p = pts[i].TransformBy(transform), q = pts[i + 1].TransformBy(transform);
                    var a = new Point2d(p.X, p.Y);
                    var b = new Point2d(q.X, q.Y);
                    if (a.GetDistanceTo(b) > 1e-9) segments.Add((a, b));
                }
            }
        }

        /// <summary>Parameters along a→b where c→d meets it (crossing, touching or overlapping).</summary>
        private static IEnumerable<double> Crossings(Point2d a, Point2d b, Point2d c, Point2d d, double tol)
        {
            double rx = b.X - a.X, ry = b.Y - a.Y, sx = d.X - c.X, sy = d.Y - c.Y;
            double denom = rx * sy - ry * sx;
            double len2 = rx * rx + ry * ry;
            if (Math.Abs(denom) < 1e-12 * Math.Sqrt(len2 * (sx * sx + sy * sy)))
            {
                // parallel: the ends of c→d that lie on a→b
                foreach (var q in new[] { c, d })
                {
                    double t = ((q.X - a.X) * rx + (q.Y - a.Y) * ry) / len2;
                    double off = Math.Abs((q.X - a.X) * ry - (q.Y - a.Y) * rx) / Math.Sqrt(len2);
                    if (off <= tol && t > 0 && t < 1) yield return t;
                }
                yield break;
            }
            double tt = ((c.X - a.X) * sy - (c.Y - a.Y) * sx) / denom;
            double u = ((c.X - a.X) * ry - (c.Y - a.Y) * rx) / denom;
            double eps = tol / Math.Sqrt(len2);
            if (tt > -eps && tt < 1 + eps && u > -1e-9 && u < 1 + 1e-9) yield return Math.Max(0, Math.Min(1, tt));
        }

        private static double Area(List<int> loop, List<Point2d> v)
        {
            double sum = 0;
            for (int i = 0; i < loop.Count; i++)
            {
                var a = v[loop[i]];
                var b = v[loop[(i + 1) % loop.Count]];
                sum += a.X * b.Y - b.X * a.Y;
            }
            return sum / 2;
        }

        private static bool Inside(Point2d p, List<int> loop, List<Point2d> v)
        {
            bool inside = false;
            for (int i = 0, j = loop.Count - 1; i < loop.Count; j = i++)
            {
                var a = v[loop[i]];
                var b = v[loop[j]];
                if ((a.Y > p.Y) != (b.Y > p.Y) && p.X < (b.X - a.X) * (p.Y - a.Y) / (b.Y - a.Y) + a.X) inside = !inside;
            }
            return inside;
        }

        private static bool Collinear(Point2d a, Point2d b, Point2d c, double tol)
            => Math.Abs((b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)) <= tol * Math.Max(1, a.GetDistanceTo(c));
    }
}

// Stand-in for the AutoCAD program's object picking and selection, not AutoCAD: entities by handle, by a point
// on them (the nearest within a pick distance), by window (fully inside) or crossing (touching), and the
// selection-filter vocabulary the suite uses (entity type, layer, <OR <AND <NOT).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;

namespace AcStandIn
{
    internal static class Picking
    {
        // ---------------------------------------------------------------- entities

        internal static Entity Get(ObjectId id) => id.IsNull || id.IsErased ? null : id.Resolve() as Entity;

        internal static bool WithEntity(ObjectId id, Func<Entity, bool> test)
        {
            var e = Get(id);
            return e != null && test(e);
        }

        /// <summary>The live entities of a block (model space by default), in drawing order.</summary>
        internal static List<ObjectId> EntitiesOf(ObjectId blockId)
        {
            var result = new List<ObjectId>();
            if (!(blockId.Resolve() is BlockTableRecord btr)) return result;
            foreach (ObjectId id in btr)
            {
                if (Get(id) != null) result.Add(id);
            }
            return result;
        }

        internal static List<ObjectId> Live(IEnumerable<ObjectId> ids) => ids.Where(id => Get(id) != null).ToList();

        /// <summary>The entity with this handle in any block of the drawing.</summary>
        internal static ObjectId ByHandle(Database db, long handle)
        {
            if (!(db.BlockTableId.Resolve() is BlockTable table)) return ObjectId.Null;
            foreach (ObjectId btrId in table)
            {
                foreach (var id in EntitiesOf(btrId))
                {
                    if (id.Handle.Value == handle) return id;
                }
            }
            return ObjectId.Null;
        }

        internal static bool TryHandle(string text, out long handle)
        {
            handle = 0;
            text = text?.Trim();
            return text != null && text.StartsWith("#") && long.TryParse(text.Substring(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out handle);
        }

        // ---------------------------------------------------------------- geometry

        internal static Extents3d? ExtentsOf(Entity e)
        {
            try { return e.GeometricExtents; }
            catch { return null; }
        }

        /// <summary>The curve as a chain of points (arcs and bulges sampled); null for an entity that is not a curve.</summary>
        internal static List<Point3d> Tessellate(Entity e)
        {
            switch (e)
            {
                case Line l:
                    return new List<Point3d> { l.StartPoint, l.EndPoint };
                case Polyline pl:
                {
                    var pts = new List<Point3d>();
                    int n = pl.NumberOfVertices;
                    int segments = pl.Closed ? n : n - 1;
                    for (int i = 0; i < segments; i++)
                    {
                        Point3d a = pl.GetPoint3dAt(i), b = pl.GetPoint3dAt((i + 1) % n);
                        double bulge = pl.GetBulgeAt(i);
                        if (pts.Count == 0) pts.Add(a);
                        if (Math.Abs(bulge) < 1e-12) { pts.Add(b); continue; }
                        pts.AddRange(BulgePoints(a, b, bulge).Skip(1));
                    }
                    if (n == 1) pts.Add(pl.GetPoint3dAt(0));
                    return pts;
                }
                case Circle c:
                    return Sample(c.Center, c.Radius, 0, 2 * Math.PI);
                case Arc a:
                {
                    double end = a.EndAngle < a.StartAngle ? a.EndAngle + 2 * Math.PI : a.EndAngle;
                    return Sample(a.Center, a.Radius, a.StartAngle, end);
                }
                case Curve curve:
                {
                    try
                    {
                        var pts = new List<Point3d>();
                        double s = curve.StartParam, t = curve.EndParam;
                        for (int i = 0; i <= 64; i++) pts.Add(curve.GetPointAtParameter(s + (t - s) * i / 64));
                        return pts;
                    }
                    catch { return null; }
                }
            }
            return null;
        }

        internal static List<Point3d> BulgePoints(Point3d a, Point3d b, double bulge)
        {
            double chord = a.DistanceTo(b);
            double angle = 4 * Math.Atan(bulge);
            double radius = Math.Abs(chord / (2 * Math.Sin(angle / 2)));
            double mx = (a.X + b.X) / 2, my = (a.Y + b.Y) / 2;
            double h = chord / 2 / Math.Tan(angle / 2);
            double dx = (b.X - a.X) / chord, dy = (b.Y - a.Y) / chord;
            // the centre lies to the left of the chord for a counter-clockwise (positive) bulge
            double cx = mx - dy * h, cy = my + dx * h;
            double start = Math.Atan2(a.Y - cy, a.X - cx);
            var pts = Sample(new Point3d(cx, cy, a.Z), radius, start, start + angle);
            pts[pts.Count - 1] = b;
            return pts;
        }

        private static List<Point3d> Sample(Point3d c, double r, double from, double to)
        {
            var pts = new List<Point3d>();
            const int n = 48;
            for (int i = 0; i <= n; i++)
            {
                double t = from + (to - from) * i / n;
                pts.Add(new Point3d(c.X + r * Math.Cos(t), c.Y + r * Math.Sin(t), c.Z));
            }
            return pts;
        }

        /// <summary>Distance from the point to the entity in plan: to the curve, else to its bounding box.</summary>
        internal static double DistanceTo(Entity e, Point3d p)
        {
            if (e is Curve curve)
            {
                try { return Flat(curve.GetClosestPointTo(p, false)).DistanceTo(Flat(p)); }
                catch
                {
                    var pts = Tessellate(e);
                    if (pts != null && pts.Count > 0)
                    {
                        double best = double.MaxValue;
                        for (int i = 0; i + 1 < pts.Count; i++) best = Math.Min(best, SegmentDistance(p, pts[i], pts[i + 1]));
                        return pts.Count == 1 ? Flat(pts[0]).DistanceTo(Flat(p)) : best;
                    }
                }
            }
            var ext = ExtentsOf(e);
            if (ext == null) return double.MaxValue;
            double dx = Math.Max(0, Math.Max(ext.Value.MinPoint.X - p.X, p.X - ext.Value.MaxPoint.X));
            double dy = Math.Max(0, Math.Max(ext.Value.MinPoint.Y - p.Y, p.Y - ext.Value.MaxPoint.Y));
            return Math.Sqrt(dx * dx + dy * dy);
        }

        private static Point3d Flat(Point3d p) => new Point3d(p.X, p.Y, 0);

        private static double SegmentDistance(Point3d p, Point3d a, Point3d b)
        {
            double vx = b.X - a.X, vy = b.Y - a.Y, len = vx * vx + vy * vy;
            double t = len == 0 ? 0 : Math.Max(0, Math.Min(1, ((p.X - a.X) * vx + (p.Y - a.Y) * vy) / len));
            double x = a.X + t * vx - p.X, y = a.Y + t * vy - p.Y;
            return Math.Sqrt(x * x + y * y);
        }

        /// <summary>The pick distance: 1% of the size of the current space's contents (at least 1e-3).</summary>
        private static double PickDistance(IEnumerable<Entity> entities)
        {
            double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
            foreach (var e in entities)
            {
                var ext = ExtentsOf(e);
                if (ext == null) continue;
                minX = Math.Min(minX, ext.Value.MinPoint.X); minY = Math.Min(minY, ext.Value.MinPoint.Y);
                maxX = Math.Max(maxX, ext.Value.MaxPoint.X); maxY = Math.Max(maxY, ext.Value.MaxPoint.Y);
            }
            if (minX > maxX) return 1e-3;
            return Math.Max(1e-3, 0.01 * Math.Sqrt((maxX - minX) * (maxX - minX) + (maxY - minY) * (maxY - minY)));
        }

        /// <summary>The entity of the block nearest the point, within the pick distance unless any will do (the later one
        /// on a tie). An entity measured by its box (text, block, hatch) yields to a curve that passes nearly as close.</summary>
        internal static ObjectId Nearest(ObjectId blockId, Point3d p, bool anyDistance = false)
        {
            var ids = EntitiesOf(blockId);
            double limit = PickDistance(ids.Select(Get));
            ObjectId best = ObjectId.Null;
            double bestDistance = double.MaxValue;
            foreach (var id in ids)
            {
                var e = Get(id);
                double d = DistanceTo(e, p);
                if (d == double.MaxValue) continue;
                if (!(e is Curve)) d += 0.25 * limit;
                if ((anyDistance || d <= limit) && d <= bestDistance)
                {
                    best = id;
                    bestDistance = d;
                }
            }
            return best;
        }

        // ---------------------------------------------------------------- single picks

        internal static bool TryPick(Database db, object answer, out ObjectId id, out Point3d picked)
        {
            id = ObjectId.Null;
            picked = Point3d.Origin;
            if (answer is ObjectId given) id = given;
            else if (answer is string s && TryHandle(s, out long handle)) id = ByHandle(db, handle);
            else if (TryAnswerPoint(answer, out picked))
            {
                id = Nearest(db.CurrentSpaceId, picked);
                return !id.IsNull;
            }
            var e = Get(id);
            if (e == null) return false;
            picked = PointOn(e);
            return true;
        }

        /// <summary>A point on the entity: a curve's start point, else the centre of its extents.</summary>
        internal static Point3d PointOn(Entity e)
        {
            if (e is Curve c)
            {
                try { return c.StartPoint; } catch { }
            }
            var ext = ExtentsOf(e);
            return ext == null ? Point3d.Origin
                : new Point3d((ext.Value.MinPoint.X + ext.Value.MaxPoint.X) / 2, (ext.Value.MinPoint.Y + ext.Value.MaxPoint.Y) / 2, 0);
        }

        /// <summary>A pick that goes down into block references to the innermost entity under the point.</summary>
        internal static bool TryPickNested(Database db, object answer, out ObjectId id, out Point3d picked, out Matrix3d transform, out ObjectId[] containers)
        {
            transform = Matrix3d.Identity;
            containers = new ObjectId[0];
            if (!TryPick(db, answer, out id, out picked)) return false;
            if (!TryAnswerPoint(answer, out Point3d point)) return true;
            var chain = new List<ObjectId>();
            while (Get(id) is BlockReference reference && chain.Count < 32)
            {
                Matrix3d blockTransform = reference.BlockTransform;
                Point3d local = point.TransformBy(blockTransform.Inverse());
                var inner = Nearest(reference.BlockTableRecord, local, true);
                if (inner.IsNull) break;
                chain.Insert(0, id);
                transform = transform * blockTransform;
                point = local;
                id = inner;
            }
            containers = chain.ToArray();
            return true;
        }

        private static bool TryAnswerPoint(object answer, out Point3d point)
        {
            point = Point3d.Origin;
            if (answer is Point3d p) { point = p; return true; }
            return answer is string s && AcadHost.TryParsePoint(s.Trim(), out point);
        }

        // ---------------------------------------------------------------- selections

        /// <summary>The entities one answer of a selection names: a selection set, "all", "w x1,y1 x2,y2" (window),
        /// "c x1,y1 x2,y2" (crossing), "#h1 #h2 …" (handles) or a point. Null when the answer is none of these.</summary>
        internal static List<ObjectId> Select(Database db, object answer, SelectionFilter filter)
        {
            List<ObjectId> found;
            if (answer is SelectionSet ss) found = Live(ss.GetObjectIds());
            else if (answer is ObjectId[] ids) found = Live(ids);
            else if (answer is ObjectId one) found = Live(new[] { one });
            else if (answer is Point3d p) found = Live(new[] { Nearest(db.CurrentSpaceId, p) });
            else if (!(answer is string text)) return null;
            else
            {
                text = text.Trim();
                var words = text.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                string head = words[0].ToLowerInvariant();
                if (head == "all" && words.Length == 1) found = EntitiesOf(db.CurrentSpaceId);
                else if ((head == "w" || head == "c") && words.Length == 3
                         && AcadHost.TryParsePoint(words[1], out Point3d a) && AcadHost.TryParsePoint(words[2], out Point3d b))
                    found = InBox(db, a, b, head == "c", null);
                else if (words.All(w => TryHandle(w, out _)))
                    found = words.Select(w => { TryHandle(w, out long h); return ByHandle(db, h); }).Where(id => !id.IsNull).ToList();
                else if (words.Length == 1 && AcadHost.TryParsePoint(text, out Point3d q))
                {
                    var id = Nearest(db.CurrentSpaceId, q);
                    found = id.IsNull ? new List<ObjectId>() : new List<ObjectId> { id };
                }
                else return null;
            }
            return found.Where(id => Matches(Get(id), filter)).ToList();
        }

        /// <summary>Window: the extents lie fully inside the box. Crossing: the entity touches the box.</summary>
        internal static List<ObjectId> InBox(Database db, Point3d a, Point3d b, bool crossing, SelectionFilter filter)
        {
            double x0 = Math.Min(a.X, b.X), x1 = Math.Max(a.X, b.X), y0 = Math.Min(a.Y, b.Y), y1 = Math.Max(a.Y, b.Y);
            double eps = 1e-9 * Math.Max(1, Math.Max(x1 - x0, y1 - y0));
            x0 -= eps; y0 -= eps; x1 += eps; y1 += eps;
            var result = new List<ObjectId>();
            foreach (var id in EntitiesOf(db.CurrentSpaceId))
            {
                var e = Get(id);
                var ext = ExtentsOf(e);
                if (ext == null) continue;
                Point3d min = ext.Value.MinPoint, max = ext.Value.MaxPoint;
                bool hit;
                if (!crossing) hit = min.X >= x0 && max.X <= x1 && min.Y >= y0 && max.Y <= y1;
                else if (max.X < x0 || min.X > x1 || max.Y < y0 || min.Y > y1) hit = false;
                else
                {
                    var pts = Tessellate(e);
                    hit = pts == null || pts.Count < 2 || (min.X >= x0 && max.X <= x1 && min.Y >= y0 && max.Y <= y1);
                    for (int i = 0; !hit && i + 1 < pts.Count; i++) hit = SegmentTouchesBox(pts[i], pts[i + 1], x0, y0, x1, y1);
                }
                if (hit && Matches(e, filter)) result.Add(id);
            }
            return result;
        }

        /// <summary>Liang–Barsky clipping: true when some part of the segment lies in the box.</summary>
        private static bool SegmentTouchesBox(Point3d a, Point3d b, double x0, double y0, double x1, double y1)
        {
            double t0 = 0, t1 = 1, dx = b.X - a.X, dy = b.Y - a.Y;
            double[] p = { -dx, dx, -dy, dy };
            double[] q = { a.X - x0, x1 - a.X, a.Y - y0, y1 - a.Y };
            for (int i = 0; i < 4; i++)
            {
                if (p[i] == 0)
                {
                    if (q[i] < 0) return false;
                    continue;
                }
                double t = q[i] / p[i];
                if (p[i] < 0) t0 = Math.Max(t0, t);
                else t1 = Math.Min(t1, t);
                if (t0 > t1) return false;
            }
            return true;
        }

        // ---------------------------------------------------------------- filters

        internal static bool Matches(Entity e, SelectionFilter filter)
        {
            if (e == null) return false;
            if (filter == null) return true;
            var values = filter.GetFilter();
            int index = 0;
            return EvaluateAll(e, values, ref index, "AND", null);
        }

        /// <summary>Evaluates the terms up to the closing operator (or the end): all must hold for AND, one for OR, none for NOT.</summary>
        private static bool EvaluateAll(Entity e, TypedValue[] values, ref int index, string mode, string closing)
        {
            var results = new List<bool>();
            while (index < values.Length)
            {
                var tv = values[index++];
                if (tv.TypeCode == -4)
                {
                    string op = Convert.ToString(tv.Value, CultureInfo.InvariantCulture).Trim().ToUpperInvariant();
                    if (op == closing) break;
                    if (op.StartsWith("<"))
                    {
                        string inner = op.Substring(1);
                        results.Add(EvaluateAll(e, values, ref index, inner, inner + ">"));
                    }
                    continue;
                }
                results.Add(Term(e, tv));
            }
            switch (mode)
            {
                case "OR": return results.Any(r => r);
                case "NOT": return !results.All(r => r);
                case "XOR": return results.Count(r => r) == 1;
                default: return results.All(r => r);
            }
        }

        private static bool Term(Entity e, TypedValue tv)
        {
            string pattern = Convert.ToString(tv.Value, CultureInfo.InvariantCulture) ?? "";
            switch (tv.TypeCode)
            {
                case 0: return WildMatch(AcStandIn.Internals.DxfNames.Of(e.GetType()), pattern);
                case 8: return WildMatch(e.Layer ?? "", pattern);
                case 2: return e is BlockReference br && WildMatch(BlockName(br), pattern);
                case 62: return e.ColorIndex == Convert.ToInt32(tv.Value, CultureInfo.InvariantCulture);
                default: return true;
            }
        }

        private static string BlockName(BlockReference br) => (br.BlockTableRecord.Resolve() as BlockTableRecord)?.Name ?? "";

        /// <summary>AutoCAD wild-cards: comma-separated alternatives, "*", "?", "#" (digit), "@" (letter), "~" (not), case-insensitive.</summary>
        internal static bool WildMatch(string value, string pattern)
        {
            foreach (var alternative in pattern.Split(','))
            {
                string alt = alternative.Trim();
                bool negate = alt.StartsWith("~");
                if (negate) alt = alt.Substring(1);
                string regex = "^" + string.Concat(alt.Select(c =>
                    c == '*' ? ".*" : c == '?' ? "." : c == '#' ? "[0-9]" : c == '@' ? "[A-Za-z]" : Regex.Escape(c.ToString()))) + "$";
                bool match = Regex.IsMatch(value, regex, RegexOptions.IgnoreCase);
                if (match != negate) return true;
            }
            return false;
        }
    }
}

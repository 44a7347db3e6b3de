// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices.Entity and Curve): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using AcStandIn.Internals;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum Intersect { OnBothOperands = 0, ExtendThis = 1, ExtendArgument = 2, ExtendBoth = 3 }

    [Serializable]
    public abstract class Entity : DBObject
    {
        internal string layer = "0";
        internal string linetype = "ByLayer";
        internal Color color = Color.FromColorIndex(ColorMethod.ByLayer, 256);
        internal double linetypeScale = 1.0;
        internal bool visible = true;

        public string Layer
        {
            get => layer;
            set
            {
                AssertWriteEnabled();
                if (store != null && !WriteChecks.Suspended)
                {
                    var lt = store.Get<LayerTable>(store.LayerTable);
                    if (lt != null && !lt.Has(value)) throw new Runtime.Exception(ErrorStatus.KeyNotFound, "eKeyNotFound");
                    value = lt?.Find(value)?.Name ?? value;
                }
                layer = value;
            }
        }

        public ObjectId LayerId
        {
            get
            {
                var lt = EffectiveStore()?.Get<LayerTable>(EffectiveStore().LayerTable);
                var rec = lt?.Find(layer);
                return rec == null ? ObjectId.Null : rec.ObjectId;
            }
            set
            {
                AssertWriteEnabled();
                var rec = value.Resolve() as LayerTableRecord ?? throw new Runtime.Exception(ErrorStatus.InvalidInput);
                layer = rec.Name;
            }
        }

        public Color Color { get => color; set => Set(ref color, value ?? throw new ArgumentNullException(nameof(value))); }

        public int ColorIndex
        {
            get => color.ColorIndex;
            set => Set(ref color, Color.FromColorIndex(value == 256 ? ColorMethod.ByLayer : value == 0 ? ColorMethod.ByBlock : ColorMethod.ByAci, (short)value));
        }

        public string Linetype
        {
            get => linetype;
            set
            {
                AssertWriteEnabled();
                if (store != null && !WriteChecks.Suspended)
                {
                    var lt = store.Get<LinetypeTable>(store.LinetypeTable);
                    if (lt != null && !lt.Has(value)) throw new Runtime.Exception(ErrorStatus.KeyNotFound, "eKeyNotFound");
                }
                linetype = value;
            }
        }

        public ObjectId LinetypeId
        {
            get
            {
                var s = EffectiveStore();
                var rec = s?.Get<LinetypeTable>(s.LinetypeTable)?.Find(linetype);
                return rec == null ? ObjectId.Null : rec.ObjectId;
            }
            set
            {
                AssertWriteEnabled();
                var rec = value.Resolve() as LinetypeTableRecord ?? throw new Runtime.Exception(ErrorStatus.InvalidInput);
                linetype = rec.Name;
            }
        }

        public double LinetypeScale { get => linetypeScale; set => Set(ref linetypeScale, value); }
        public bool Visible { get => visible; set => Set(ref visible, value); }
        public ObjectId BlockId => OwnerId;
        public string BlockName => (OwnerId.Resolve() as BlockTableRecord)?.Name ?? "";

        private DbStore EffectiveStore() => store ?? HostApplicationServices.WorkingDatabase?.Store;

        internal bool IsOnLockedLayer()
        {
            if (store == null) return false;
            var rec = store.Get<LayerTable>(store.LayerTable)?.Find(layer);
            return rec != null && rec.isLocked;
        }

        public void SetDatabaseDefaults() => SetDatabaseDefaults(Database ?? HostApplicationServices.WorkingDatabase);

        public void SetDatabaseDefaults(Database db)
        {
            AssertWriteEnabled();
            if (db == null) return;
            var lay = db.Store.Get<LayerTableRecord>(db.Store.Clayer);
            layer = lay?.Name ?? "0";
            var lt = db.Store.Get<LinetypeTableRecord>(db.Store.Celtype);
            linetype = lt?.Name ?? "ByLayer";
            color = Color.FromColorIndex(ColorMethod.ByLayer, 256);
            linetypeScale = 1.0;
            OnSetDatabaseDefaults(db);
        }

        internal virtual void OnSetDatabaseDefaults(Database db) { }

        // Copies the common properties without the open-for-write check (new objects made by the stand-in).
        internal void CopyProps(Entity e)
        {
            layer = e.layer; linetype = e.linetype; color = e.color; linetypeScale = e.linetypeScale; visible = e.visible;
        }

        public void SetPropertiesFrom(Entity entity)
        {
            AssertWriteEnabled();
            layer = entity.layer;
            linetype = entity.linetype;
            color = entity.color;
            linetypeScale = entity.linetypeScale;
            visible = entity.visible;
        }

        // ---- geometry ----

        // The entity's outline as lines and arcs in world coordinates (intersections, hit tests, plotting).
        internal virtual List<Seg> OutlineSegs() => new List<Seg>();

        // The lines a plot draws: the outline, except for text (plots carry no fonts).
        internal virtual List<Seg> PlotSegs() => OutlineSegs();

        public virtual Extents3d GeometricExtents
        {
            get
            {
                var e = Geo.Extents(OutlineSegs());
                if (e == null) throw new Runtime.Exception(ErrorStatus.InvalidExtents);
                return e.Value;
            }
        }

        public virtual Extents3d? Bounds
        {
            get { try { return GeometricExtents; } catch (Runtime.Exception) { return null; } }
        }

        public virtual void TransformBy(Matrix3d transform)
        {
            AssertWriteEnabled();
            TransformCore(transform);
        }

        internal abstract void TransformCore(Matrix3d m);

        public virtual Entity GetTransformedCopy(Matrix3d transform)
        {
            var c = (Entity)Clone();
            using (WriteChecks.Suspend()) c.TransformCore(transform);
            return c;
        }

        public void Explode(DBObjectCollection entitySet)
        {
            if (entitySet == null) throw new ArgumentNullException(nameof(entitySet));
            foreach (var e in ExplodeCore()) entitySet.Add(e);
        }

        internal virtual IEnumerable<Entity> ExplodeCore() => throw new Runtime.Exception(ErrorStatus.NotApplicable);

        public void IntersectWith(Entity entityPointer, Intersect intersectType, Point3dCollection points, IntPtr thisGraphicSystemMarker, IntPtr otherGraphicSystemMarker) =>
            IntersectCore(entityPointer, intersectType, points);

        public void IntersectWith(Entity entityPointer, Intersect intersectType, Point3dCollection points, long thisGraphicSystemMarker, long otherGraphicSystemMarker) =>
            IntersectCore(entityPointer, intersectType, points);

        public void IntersectWith(Entity entityPointer, Intersect intersectType, Plane projectionPlane, Point3dCollection points, IntPtr thisGraphicSystemMarker, IntPtr otherGraphicSystemMarker) =>
            IntersectCore(entityPointer, intersectType, points);

        private void IntersectCore(Entity other, Intersect type, Point3dCollection points)
        {
            if (other == null) throw new ArgumentNullException(nameof(other));
            bool extA = type == Intersect.ExtendThis || type == Intersect.ExtendBoth;
            bool extB = type == Intersect.ExtendArgument || type == Intersect.ExtendBoth;
            var a = OutlineSegs();
            var b = other.OutlineSegs();
            var found = new List<Point3d>();
            foreach (var sa in a)
                foreach (var sb in b)
                    foreach (var p in Geo.Intersect(sa, sb, extA && IsExtendable, extB && other.IsExtendable))
                        Geo.AddUnique(found, p);
            foreach (var p in found) points.Add(p);
        }

        internal virtual bool IsExtendable => false;

        // ---- stretch points ----

        internal virtual List<Point3d> StretchPointList() => new List<Point3d>();
        internal virtual void MoveStretchPoint(int index, Vector3d offset) { }

        public void GetStretchPoints(Point3dCollection stretchPoints)
        {
            foreach (var p in StretchPointList()) stretchPoints.Add(p);
        }

        public void MoveStretchPointsAt(IntegerCollection indices, Vector3d offset)
        {
            AssertWriteEnabled();
            foreach (int i in indices) MoveStretchPoint(i, offset);
        }

        public void GetGripPoints(Point3dCollection gripPoints, IntegerCollection snapModes, IntegerCollection geometryIds) => GetStretchPoints(gripPoints);


    }

    // Curves share one model: the outline as segments walked from start to end, and a parameter per class.
    [Serializable]
    public abstract class Curve : Entity
    {
        internal abstract List<Seg> Segs();

        internal override List<Seg> OutlineSegs() => Segs();

        // parameter <-> (segment, fraction); default: polyline style, one unit per segment
        internal virtual double ParamOf(int seg, double fraction) => seg + fraction;

        internal virtual void SegOf(double param, out int seg, out double fraction)
        {
            int n = Segs().Count;
            if (n == 0) { seg = 0; fraction = 0; return; }
            seg = (int)Math.Floor(param);
            if (seg >= n) seg = n - 1;
            if (seg < 0) seg = 0;
            fraction = param - seg;
        }

        public virtual Point3d StartPoint
        {
            get { var s = Segs(); if (s.Count == 0) throw new Runtime.Exception(ErrorStatus.InvalidInput); return s[0].P0; }
            set => throw new Runtime.Exception(ErrorStatus.NotApplicable);
        }

        public virtual Point3d EndPoint
        {
            get { var s = Segs(); if (s.Count == 0) throw new Runtime.Exception(ErrorStatus.InvalidInput); return s[s.Count - 1].P1; }
            set => throw new Runtime.Exception(ErrorStatus.NotApplicable);
        }

        public virtual double StartParam => 0;
        public virtual double EndParam => ParamOf(Math.Max(0, Segs().Count - 1), Segs().Count == 0 ? 0 : 1);
        public bool Closed => IsClosedCurve;
        internal virtual bool IsClosedCurve => Segs().Count > 0 && StartPoint.DistanceTo(EndPoint) < 1e-10;
        public virtual bool IsPeriodic => false;
        public virtual bool IsPlanar => true;

        public virtual double Area
        {
            get
            {
                var s = new List<Seg>(Segs());
                if (s.Count == 0) return 0;
                if (s[0].P0.DistanceTo(s[s.Count - 1].P1) > 1e-12) s.Add(Seg.Line(s[s.Count - 1].P1, s[0].P0));
                return Math.Abs(Geo.SignedArea(s));
            }
        }

        internal double CurveLength
        {
            get { double l = 0; foreach (var s in Segs()) l += s.Length; return l; }
        }

        public virtual Point3d GetPointAtParameter(double value)
        {
            CheckParam(value);
            SegOf(value, out int i, out double f);
            var s = Segs();
            return s[i].At(f);
        }

        private void CheckParam(double value)
        {
            if (Segs().Count == 0 || value < StartParam - 1e-9 || value > EndParam + 1e-9) throw new Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput");
        }

        public virtual double GetParameterAtPoint(Point3d point)
        {
            var s = Segs();
            int best = -1; double bd = double.MaxValue;
            for (int i = 0; i < s.Count; i++)
            {
                double d = Geo.Closest(s[i], point).DistanceTo(point);
                if (d < bd - 1e-12) { bd = d; best = i; }
            }
            if (best < 0 || bd > 1e-6 * Math.Max(1, CurveLength)) throw new Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput");
            return ParamOf(best, FractionOnSeg(s[best], point));
        }

        internal static double FractionOnSeg(Seg s, Point3d p)
        {
            if (!s.IsArc)
            {
                var d = s.P1 - s.P0;
                double l2 = d.LengthSqrd;
                return l2 == 0 ? 0 : Math.Max(0, Math.Min(1, (p - s.P0).DotProduct(d) / l2));
            }
            double a = Geo.Norm(Math.Atan2(p.Y - s.C.Y, p.X - s.C.X));
            while (a < s.A0 - 1e-12) a += 2 * Math.PI;
            if (a > s.A1 + 1e-9) a -= 2 * Math.PI;
            double f = (a - s.A0) / (s.A1 - s.A0);
            f = Math.Max(0, Math.Min(1, f));
            return s.Reversed ? 1 - f : f;
        }

        public virtual double GetDistanceAtParameter(double value)
        {
            CheckParam(value);
            SegOf(value, out int i, out double f);
            var s = Segs();
            double d = 0;
            for (int k = 0; k < i; k++) d += s[k].Length;
            return d + s[i].Length * f;
        }

        public virtual double GetParameterAtDistance(double dist)
        {
            var s = Segs();
            if (s.Count == 0 || dist < -1e-9 || dist > CurveLength + 1e-9) throw new Runtime.Exception(ErrorStatus.InvalidInput);
            for (int k = 0; k < s.Count; k++)
            {
                double l = s[k].Length;
                if (dist <= l + 1e-12 || k == s.Count - 1) return ParamOf(k, l == 0 ? 0 : Math.Min(1, dist / l));
                dist -= l;
            }
            return EndParam;
        }

        public virtual double GetDistAtPoint(Point3d point) => GetDistanceAtParameter(GetParameterAtPoint(point));
        public virtual Point3d GetPointAtDist(double value) => GetPointAtParameter(GetParameterAtDistance(value));

        public virtual Vector3d GetFirstDerivative(double value)
        {
            SegOf(value, out int i, out double f);
            var s = Segs()[i];
            if (!s.IsArc) return s.P1 - s.P0;
            var p = s.At(f);
            var radial = (p - s.C);
            var tangent = new Vector3d(-radial.Y, radial.X, 0);
            return s.Reversed ? tangent.Negate() : tangent;
        }

        public virtual Vector3d GetFirstDerivative(Point3d point) => GetFirstDerivative(GetParameterAtPoint(point));

        public virtual Point3d GetClosestPointTo(Point3d givenPoint, bool extend)
        {
            var s = Segs();
            if (s.Count == 0) throw new Runtime.Exception(ErrorStatus.InvalidInput);
            Point3d best = s[0].P0; double bd = double.MaxValue;
            for (int i = 0; i < s.Count; i++)
            {
                var seg = s[i];
                Point3d p = extend && IsExtendable && (s.Count == 1 || (!seg.IsArc && (i == 0 || i == s.Count - 1)))
                    ? Geo.ClosestExtended(seg, givenPoint) : Geo.Closest(seg, givenPoint);
                double d = p.DistanceTo(givenPoint);
                if (d < bd) { bd = d; best = p; }
            }
            return best;
        }

        public virtual Point3d GetClosestPointTo(Point3d givenPoint, Vector3d direction, bool extend) => GetClosestPointTo(givenPoint, extend);

        public virtual DBObjectCollection GetSplitCurves(DoubleCollection value)
        {
            var ps = value.ToArray().Where(p => p > StartParam + 1e-9 && p < EndParam - 1e-9).Distinct().OrderBy(p => p).ToList();
            var result = new DBObjectCollection();
            var cuts = new List<double> { StartParam };
            cuts.AddRange(ps);
            cuts.Add(EndParam);
            if (IsClosedCurve && ps.Count > 0 && SplitClosedWraps)
            {
                // a closed curve split at n points gives n pieces: the first piece runs across the start
                var pieces = new List<Curve>();
                for (int i = 1; i < cuts.Count - 2; i++) pieces.Add(Piece(cuts[i], cuts[i + 1]));
                var tail = Piece(cuts[cuts.Count - 2], cuts[cuts.Count - 1]);
                var head = Piece(cuts[0], cuts[1]);
                var joined = Join(tail, head);
                result.Add(joined);
                foreach (var p in pieces) result.Add(p);
                return result;
            }
            for (int i = 0; i < cuts.Count - 1; i++) result.Add(Piece(cuts[i], cuts[i + 1]));
            return result;
        }

        internal virtual bool SplitClosedWraps => true;

        public virtual DBObjectCollection GetSplitCurves(Point3dCollection points)
        {
            var d = new DoubleCollection();
            foreach (Point3d p in points) d.Add(GetParameterAtPoint(p));
            return GetSplitCurves(d);
        }

        // Segments between two parameters.
        internal List<Seg> SegsBetween(double p0, double p1)
        {
            var s = Segs();
            SegOf(p0, out int i0, out double f0);
            SegOf(p1, out int i1, out double f1);
            var r = new List<Seg>();
            for (int i = i0; i <= i1; i++)
            {
                double a = i == i0 ? f0 : 0, b = i == i1 ? f1 : 1;
                if (b - a < 1e-12 && !(i0 == i1)) continue;
                r.Add(SubSeg(s[i], a, b));
            }
            return r;
        }

        internal static Seg SubSeg(Seg s, double a, double b)
        {
            if (!s.IsArc) return Seg.Line(s.At(a), s.At(b));
            double sweep = s.A1 - s.A0;
            Seg r;
            if (!s.Reversed) r = Seg.Arc(s.C, s.R, s.A0 + sweep * a, s.A0 + sweep * b);
            else r = Seg.Arc(s.C, s.R, s.A1 - sweep * b, s.A1 - sweep * a);
            r.A1 = r.A0 + sweep * (b - a);
            r.P0 = s.At(a); r.P1 = s.At(b); r.Reversed = s.Reversed;
            return r;
        }

        // The piece of this curve between two parameters, as a curve of the same kind where possible.
        internal virtual Curve Piece(double p0, double p1) => PolylineFromSegs(SegsBetween(p0, p1), this);

        internal virtual Curve Join(Curve first, Curve second)
        {
            var segs = new List<Seg>(first.Segs());
            segs.AddRange(second.Segs());
            return PolylineFromSegs(segs, this);
        }

        internal static Polyline PolylineFromSegs(List<Seg> segs, Entity props)
        {
            var pl = new Polyline();
            if (props != null) pl.CopyProps(props);
            int i = 0;
            foreach (var s in segs)
            {
                double bulge = 0;
                if (s.IsArc)
                {
                    bulge = Math.Tan((s.A1 - s.A0) / 4);
                    if (s.Reversed) bulge = -bulge;
                }
                pl.AddVertexAt(i++, new Point2d(s.P0.X, s.P0.Y), bulge, 0, 0);
            }
            if (segs.Count > 0)
            {
                // pieces of a split stay open, even when their ends meet
                var last = segs[segs.Count - 1];
                pl.AddVertexAt(i, new Point2d(last.P1.X, last.P1.Y), 0, 0, 0);
                pl.Elevation = segs[0].P0.Z;
            }
            return pl;
        }


        public virtual void ReverseCurve() => throw new Runtime.Exception(ErrorStatus.NotApplicable);

        internal override List<Point3d> StretchPointList()
        {
            var s = Segs();
            var r = new List<Point3d>();
            foreach (var seg in s) r.Add(seg.P0);
            if (s.Count > 0 && !IsClosedCurve) r.Add(s[s.Count - 1].P1);
            return r;
        }
    }
}

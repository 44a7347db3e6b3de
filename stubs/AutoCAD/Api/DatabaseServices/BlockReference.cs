// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices BlockReference and dynamic block properties): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using AcStandIn.Internals;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum DynamicBlockReferencePropertyUnitsType { NoUnits = 0, Angular = 1, Distance = 2, Area = 3 }

    // A parameter of a dynamic block definition. A distance parameter may carry a stretch action: the parts of
    // the block inside the stretch window move along Direction by (value - base value).
    [Serializable]
    internal sealed class DynamicParameter
    {
        internal string Name;
        internal DynamicBlockReferencePropertyUnitsType Units;
        internal bool ReadOnly;
        internal object DefaultValue;
        internal object[] AllowedValues;
        internal bool HasStretch;
        internal Point2d WindowMin, WindowMax;
        internal Vector2d Direction;
    }

    [Serializable]
    internal sealed class DynamicValue
    {
        internal string Name;
        internal object Value;
    }

    [Serializable]
    public class BlockReference : Entity
    {
        internal Point3d position;
        internal ObjectId btrId;
        internal double rotation;
        internal Scale3d scale = new Scale3d(1);
        internal Vector3d normal = Vector3d.ZAxis;
        internal List<DynamicValue> dynamicValues;

        public BlockReference(Point3d position, ObjectId blockTableRecord) { this.position = position; btrId = blockTableRecord; }

        public Point3d Position { get => position; set => Set(ref position, value); }
        public double Rotation { get => rotation; set => Set(ref rotation, value); }
        public Scale3d ScaleFactors { get => scale; set => Set(ref scale, value); }
        public Vector3d Normal { get => normal; set => Set(ref normal, value); }
        public ObjectId BlockTableRecord { get => btrId; set => Set(ref btrId, value); }

        internal BlockTableRecord Definition => btrId.Resolve() as BlockTableRecord;

        public string Name => Definition?.Name ?? "";

        public ObjectId DynamicBlockTableRecord
        {
            get
            {
                var def = Definition;
                if (def != null && def.dynamicSource != 0) return def.store.Id(def.dynamicSource);
                return btrId;
            }
        }

        internal BlockTableRecord DynamicDefinition => DynamicBlockTableRecord.Resolve() as BlockTableRecord;

        public bool IsDynamicBlock => DynamicDefinition?.IsDynamicBlock ?? false;

        public Matrix3d BlockTransform
        {
            get
            {
                var origin = Definition?.origin ?? Point3d.Origin;
                var s = new Matrix3d(new double[] { scale.X, 0, 0, 0, 0, scale.Y, 0, 0, 0, 0, scale.Z, 0, 0, 0, 0, 1 });
                return Matrix3d.Displacement(position.GetAsVector()) * Matrix3d.Rotation(rotation, Vector3d.ZAxis, Point3d.Origin) * s
                    * Matrix3d.Displacement(origin.GetAsVector().Negate());
            }
            set
            {
                AssertWriteEnabled();
                var origin = Definition?.origin ?? Point3d.Origin;
                position = origin.TransformBy(value);
                var x = value.Apply(Vector3d.XAxis); var y = value.Apply(Vector3d.YAxis); var z = value.Apply(Vector3d.ZAxis);
                rotation = Geo.Norm(Math.Atan2(x.Y, x.X));
                double sy = x.X * y.Y - x.Y * y.X < 0 ? -y.Length : y.Length;
                scale = new Scale3d(x.Length, sy, z.Length);
            }
        }

        public DynamicBlockReferencePropertyCollection DynamicBlockReferencePropertyCollection
        {
            get
            {
                var c = new DynamicBlockReferencePropertyCollection();
                var def = DynamicDefinition;
                if (def?.dynamicParameters != null)
                    foreach (var p in def.dynamicParameters) c.Items.Add(new DynamicBlockReferenceProperty(this, p));
                return c;
            }
        }

        internal object DynamicValueOf(DynamicParameter p)
        {
            if (dynamicValues != null)
                foreach (var v in dynamicValues) if (v.Name == p.Name) return v.Value;
            return p.DefaultValue;
        }

        internal void SetDynamicValue(DynamicParameter p, object value)
        {
            AssertWriteEnabled();
            if (p.ReadOnly) throw new Runtime.Exception(ErrorStatus.NotApplicable, "eNotApplicable: read-only property");
            if (p.Units != DynamicBlockReferencePropertyUnitsType.NoUnits || p.DefaultValue is double)
                value = Convert.ToDouble(value, CultureInfo.InvariantCulture);
            if (p.AllowedValues != null && p.AllowedValues.Length > 0 && Array.IndexOf(p.AllowedValues, value) < 0)
                throw new Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput");
            if (dynamicValues == null) dynamicValues = new List<DynamicValue>();
            var existing = dynamicValues.Find(v => v.Name == p.Name);
            if (existing != null) existing.Value = value; else dynamicValues.Add(new DynamicValue { Name = p.Name, Value = value });
            AcStandIn.DynamicBlocks.Rebuild(this);
        }

        public void ResetBlock()
        {
            AssertWriteEnabled();
            dynamicValues = null;
            AcStandIn.DynamicBlocks.Rebuild(this);
        }

        public void ConvertToStaticBlock() => throw new Runtime.Exception(ErrorStatus.NotApplicable);

        public ObjectIdCollection AttributeCollection => new ObjectIdCollection();

        internal IEnumerable<Entity> VisibleContents()
        {
            var def = Definition;
            if (def == null) yield break;
            foreach (var e in def.LiveEntities())
            {
                if (e is AttributeDefinition ad && !ad.constant) continue;
                if (!e.visible) continue;
                yield return e;
            }
        }

        internal override List<Seg> OutlineSegs()
        {
            var r = new List<Seg>();
            var m = BlockTransform;
            foreach (var e in VisibleContents())
                foreach (var s in e.OutlineSegs()) r.Add(s.Transformed(m));
            return r;
        }

        internal override List<Seg> PlotSegs()
        {
            var r = new List<Seg>();
            var m = BlockTransform;
            foreach (var e in VisibleContents())
                foreach (var s in e.PlotSegs()) r.Add(s.Transformed(m));
            return r;
        }

        public override Extents3d GeometricExtents
        {
            get
            {
                var m = BlockTransform;
                bool any = false;
                var ext = new Extents3d();
                foreach (var e in VisibleContents())
                {
                    Extents3d x;
                    try { x = e.GeometricExtents; } catch (Runtime.Exception) { continue; }
                    if (e is Curve || e is Hatch || e is Region || e is Wipeout || e is BlockReference || e is MLeader)
                    {
                        var g = Geo.Extents(SegsOf(e, m));
                        if (g == null) continue;
                        x = g.Value;
                    }
                    else x.TransformBy(m);
                    if (!any) { ext = x; any = true; } else ext.AddExtents(x);
                }
                if (!any) throw new Runtime.Exception(ErrorStatus.InvalidExtents);
                return ext;
            }
        }

        private static IEnumerable<Seg> SegsOf(Entity e, Matrix3d m)
        {
            foreach (var s in e.OutlineSegs()) yield return s.Transformed(m);
        }

        internal override void TransformCore(Matrix3d m)
        {
            var bt = m * BlockTransform;
            var origin = Definition?.origin ?? Point3d.Origin;
            position = origin.TransformBy(bt);
            var x = bt.Apply(Vector3d.XAxis); var y = bt.Apply(Vector3d.YAxis); var z = bt.Apply(Vector3d.ZAxis);
            rotation = Geo.Norm(Math.Atan2(x.Y, x.X));
            bool mirrored = x.X * y.Y - x.Y * y.X < 0;
            scale = new Scale3d(x.Length, mirrored ? -y.Length : y.Length, z.Length);
        }

        internal override IEnumerable<Entity> ExplodeCore()
        {
            var r = new List<Entity>();
            var m = BlockTransform;
            foreach (var e in VisibleContents())
            {
                var c = (Entity)e.Clone();
                using (WriteChecks.Suspend()) c.TransformCore(m);
                r.Add(c);
            }
            return r;
        }

        internal override List<Point3d> StretchPointList() => new List<Point3d> { position };
        internal override void MoveStretchPoint(int index, Vector3d offset) { if (index == 0) position += offset; }

        internal override void RemapIds(AcStandIn.Internals.IdMap map) { btrId = map.Id(btrId); }

    }

    public class DynamicBlockReferencePropertyCollection : ICollection, IEnumerable<DynamicBlockReferenceProperty>
    {
        internal readonly List<DynamicBlockReferenceProperty> Items = new List<DynamicBlockReferenceProperty>();

        public int Count => Items.Count;
        public DynamicBlockReferenceProperty this[int index] => Items[index];
        public List<DynamicBlockReferenceProperty>.Enumerator GetEnumerator() => Items.GetEnumerator();
        IEnumerator<DynamicBlockReferenceProperty> IEnumerable<DynamicBlockReferenceProperty>.GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => Items.GetEnumerator();
        void ICollection.CopyTo(Array array, int index) => ((ICollection)Items).CopyTo(array, index);
        bool ICollection.IsSynchronized => false;
        object ICollection.SyncRoot => this;
    }

    public class DynamicBlockReferenceProperty
    {
        private readonly BlockReference _owner;
        private readonly DynamicParameter _p;

        internal DynamicBlockReferenceProperty(BlockReference owner, DynamicParameter p) { _owner = owner; _p = p; }

        public string PropertyName => _p.Name;
        public string Description => _p.Name;
        public bool ReadOnly => _p.ReadOnly;
        public bool Show => true;
        public bool VisibleInCurrentVisibilityState => true;
        public DynamicBlockReferencePropertyUnitsType UnitsType => _p.Units;
        public short PropertyTypeCode => (short)(_p.DefaultValue is string ? 1 : _p.DefaultValue is short ? 3 : _p.DefaultValue is int ? 4 : 0);
        public ObjectId BlockId => _owner.ObjectId;

        public object Value
        {
            get => _owner.DynamicValueOf(_p);
            set => _owner.SetDynamicValue(_p, value);
        }

        public object[] GetAllowedValues() => _p.AllowedValues == null ? new object[0] : (object[])_p.AllowedValues.Clone();
    }
}

namespace AcStandIn
{
    using Autodesk.AutoCAD.DatabaseServices;

    // Dynamic block definitions for the stand-in (block libraries are made with it): named parameters,
    // and distance parameters with a stretch action. A reference whose values differ from the defaults gets an
    // anonymous copy of the definition with the stretch applied, as AutoCAD does.
    public static class DynamicBlocks
    {
        public static void AddParameter(BlockTableRecord definition, string name, object value, bool readOnly = false,
            DynamicBlockReferencePropertyUnitsType units = DynamicBlockReferencePropertyUnitsType.NoUnits, object[] allowedValues = null)
        {
            Add(definition, new DynamicParameter { Name = name, DefaultValue = value, ReadOnly = readOnly, Units = units, AllowedValues = allowedValues });
        }

        // A distance parameter: geometry inside the window (block coordinates) moves along direction by (value - baseValue).
        public static void AddStretchParameter(BlockTableRecord definition, string name, double baseValue,
            Point2d windowMin, Point2d windowMax, Vector2d direction)
        {
            Add(definition, new DynamicParameter
            {
                Name = name, DefaultValue = baseValue, Units = DynamicBlockReferencePropertyUnitsType.Distance,
                HasStretch = true, WindowMin = windowMin, WindowMax = windowMax, Direction = direction.GetNormal(),
            });
        }

        private static void Add(BlockTableRecord definition, DynamicParameter p)
        {
            definition.AssertWriteEnabled();
            if (definition.dynamicParameters == null) definition.dynamicParameters = new List<DynamicParameter>();
            definition.dynamicParameters.RemoveAll(x => x.Name == p.Name);
            definition.dynamicParameters.Add(p);
        }

        internal static void Rebuild(BlockReference br)
        {
            var source = br.DynamicDefinition;
            if (source == null || br.store == null) return;
            bool changed = false;
            foreach (var p in source.dynamicParameters ?? new List<DynamicParameter>())
                if (p.HasStretch && Math.Abs(Convert.ToDouble(br.DynamicValueOf(p)) - Convert.ToDouble(p.DefaultValue)) > 1e-9) changed = true;
            if (!changed)
            {
                br.btrId = source.ObjectId;
                return;
            }
            var db = br.store.Owner;
            using (WriteChecks.Suspend())
            {
                var copy = new BlockTableRecord { name = "*U", origin = source.origin, dynamicSource = source.handle };
                db.BlockTableObject.Add(copy);
                var stretches = new List<Tuple<DynamicParameter, Vector3d>>();
                foreach (var p in source.dynamicParameters)
                {
                    if (!p.HasStretch) continue;
                    double delta = Convert.ToDouble(br.DynamicValueOf(p)) - Convert.ToDouble(p.DefaultValue);
                    if (Math.Abs(delta) > 1e-12) stretches.Add(Tuple.Create(p, new Vector3d(p.Direction.X * delta, p.Direction.Y * delta, 0)));
                }
                foreach (var e in source.LiveEntities())
                {
                    var c = (Entity)e.Clone();
                    Stretch(c, stretches);
                    copy.AppendEntity(c);
                }
                br.btrId = copy.ObjectId;
            }
        }

        private static bool Inside(DynamicParameter p, Point3d q) =>
            q.X >= p.WindowMin.X - 1e-9 && q.X <= p.WindowMax.X + 1e-9 && q.Y >= p.WindowMin.Y - 1e-9 && q.Y <= p.WindowMax.Y + 1e-9;

        // Like the STRETCH command, with every window taken on the definition's own geometry: points inside a
        // window move by its offset (offsets of overlapping windows add up); an object wholly moved is translated.
        private static void Stretch(Entity e, List<Tuple<DynamicParameter, Vector3d>> stretches)
        {
            var pts = e.StretchPointList();
            if (pts.Count == 0) return;
            var moves = new Vector3d[pts.Count];
            for (int i = 0; i < pts.Count; i++)
                foreach (var st in stretches)
                    if (Inside(st.Item1, pts[i])) moves[i] += st.Item2;
            bool same = true;
            for (int i = 1; i < moves.Length; i++) if (!moves[i].IsEqualTo(moves[0])) same = false;
            if (same)
            {
                if (!moves[0].IsZeroLength()) e.TransformCore(Autodesk.AutoCAD.Geometry.Matrix3d.Displacement(moves[0]));
                return;
            }
            if (e is Circle || e is DBText || e is MText || e is BlockReference) return;
            for (int i = 0; i < moves.Length; i++) if (!moves[i].IsZeroLength()) e.MoveStretchPoint(i, moves[i]);
        }
    }
}

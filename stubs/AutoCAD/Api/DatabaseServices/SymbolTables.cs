// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices symbol tables and records): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections;
using System.Collections.Generic;
using AcStandIn.Internals;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    [Serializable]
    public abstract class SymbolTable : DBObject, IEnumerable<ObjectId>
    {
        internal List<long> records = new List<long>();

        public bool IncludingErased { get; set; }

        internal SymbolTableRecord Find(string name)
        {
            if (name == null || store == null) return null;
            foreach (var h in records)
            {
                var r = store.Get<SymbolTableRecord>(h);
                if (r != null && !r.erased && string.Equals(r.name, name, StringComparison.OrdinalIgnoreCase)) return r;
            }
            return null;
        }

        public bool Has(string key) => Find(key) != null;

        public bool Has(ObjectId id) => id.Store == store && records.Contains(id.HandleValue) && !id.IsErased;

        public ObjectId this[string key]
        {
            get
            {
                var r = Find(key);
                if (r == null) throw new Runtime.Exception(ErrorStatus.KeyNotFound, "eKeyNotFound");
                return r.ObjectId;
            }
        }

        internal virtual bool Accepts(SymbolTableRecord r) => true;

        public ObjectId Add(SymbolTableRecord value)
        {
            if (value == null) throw new ArgumentNullException(nameof(value));
            AssertWriteEnabled();
            if (store == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase);
            if (!Accepts(value)) throw new Runtime.Exception(ErrorStatus.InvalidInput, "eWrongObjectType");
            if (value.store != null) throw new Runtime.Exception(ErrorStatus.AlreadyInDb);
            if (string.IsNullOrEmpty(value.name)) throw new Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidSymbolTableName");
            if (value.name.StartsWith("*") && value is BlockTableRecord && value.name.Length <= 2)
                value.name = value.name.ToUpperInvariant() + (++store.AnonymousCounter);
            if (Find(value.name) != null) throw new Runtime.Exception(ErrorStatus.DuplicateRecordName, "eDuplicateRecordName");
            var id = store.Owner.AddObject(value, handle);
            records.Add(id.HandleValue);
            return id;
        }

        public IEnumerator<ObjectId> GetEnumerator()
        {
            foreach (var h in records.ToArray())
            {
                var r = store?.Get<DBObject>(h);
                if (r != null && (IncludingErased || !r.erased)) yield return store.Id(h);
            }
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        internal override void RemapIds(AcStandIn.Internals.IdMap map) { }
    }

    [Serializable]
    public abstract class SymbolTableRecord : DBObject
    {
        internal string name = "";

        public string Name
        {
            get => name;
            set
            {
                AssertWriteEnabled();
                if (store != null && !WriteChecks.Suspended && !string.Equals(name, value, StringComparison.OrdinalIgnoreCase))
                {
                    var table = OwnerId.Resolve() as SymbolTable;
                    if (table != null && table.Has(value)) throw new Runtime.Exception(ErrorStatus.DuplicateRecordName, "eDuplicateRecordName");
                }
                name = value;
            }
        }

        public bool IsDependent => name.Contains("|");
        public bool IsResolved => true;
    }

    [Serializable]
    public sealed class BlockTable : SymbolTable
    {
        internal override bool Accepts(SymbolTableRecord r) => r is BlockTableRecord;
    }

    [Serializable]
    public sealed class LayerTable : SymbolTable
    {
        internal override bool Accepts(SymbolTableRecord r) => r is LayerTableRecord;
        internal new LayerTableRecord Find(string name) => (LayerTableRecord)base.Find(name);
    }

    [Serializable]
    public sealed class LinetypeTable : SymbolTable
    {
        internal override bool Accepts(SymbolTableRecord r) => r is LinetypeTableRecord;
    }

    [Serializable]
    public sealed class RegAppTable : SymbolTable
    {
        internal override bool Accepts(SymbolTableRecord r) => r is RegAppTableRecord;
    }

    [Serializable]
    public sealed class DimStyleTable : SymbolTable
    {
        internal override bool Accepts(SymbolTableRecord r) => r is DimStyleTableRecord;
    }

    [Serializable]
    public sealed class TextStyleTable : SymbolTable
    {
        internal override bool Accepts(SymbolTableRecord r) => r is TextStyleTableRecord;
    }

    [Serializable]
    public class BlockTableRecord : SymbolTableRecord, IEnumerable<ObjectId>
    {
        public static readonly string ModelSpace = "*Model_Space";
        public static readonly string PaperSpace = "*Paper_Space";

        internal List<long> entities = new List<long>();
        internal Point3d origin;
        internal string comments = "";
        internal bool explodable = true;
        internal long LayoutIdValue;
        internal long drawOrderTable;
        // dynamic blocks: the parameters of a dynamic definition, and for an anonymous copy the definition it came from
        internal List<DynamicParameter> dynamicParameters;
        internal long dynamicSource;

        public BlockTableRecord() { }

        public Point3d Origin { get => origin; set => Set(ref origin, value); }
        public string Comments { get => comments; set => Set(ref comments, value); }
        public bool Explodable { get => explodable; set => Set(ref explodable, value); }
        public bool IsLayout => LayoutIdValue != 0 || string.Equals(name, ModelSpace, StringComparison.OrdinalIgnoreCase) || name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase);
        public bool IsAnonymous => name.StartsWith("*") && !IsLayout;
        public bool IsFromExternalReference => false;
        public bool IsDynamicBlock => dynamicParameters != null && dynamicParameters.Count > 0;
        public bool HasAttributeDefinitions
        {
            get
            {
                foreach (var h in entities) if (store?.Get<AttributeDefinition>(h) is AttributeDefinition a && !a.erased) return true;
                return false;
            }
        }
        public ObjectId LayoutId => store == null ? ObjectId.Null : store.Id(LayoutIdValue);

        public ObjectId DrawOrderTableId
        {
            get
            {
                if (store == null) return ObjectId.Null;
                if (drawOrderTable == 0 || store.Get<DrawOrderTable>(drawOrderTable) == null)
                    using (WriteChecks.Suspend())
                    {
                        var t = new DrawOrderTable();
                        drawOrderTable = store.Owner.AddObject(t, handle).HandleValue;
                        var top = store.Owner.TopTransaction;
                        top?.Created.Remove(t);
                    }
                return store.Id(drawOrderTable);
            }
        }

        public ObjectId AppendEntity(Entity entity)
        {
            if (entity == null) throw new ArgumentNullException(nameof(entity));
            AssertWriteEnabled();
            if (store == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase);
            if (entity.store != null) throw new Runtime.Exception(ErrorStatus.AlreadyInDb);
            var id = store.Owner.AddObject(entity, handle);
            entities.Add(id.HandleValue);
            return id;
        }

        public IEnumerator<ObjectId> GetEnumerator()
        {
            foreach (var h in entities.ToArray())
            {
                var e = store?.Get<DBObject>(h);
                if (e != null && !e.erased) yield return store.Id(h);
            }
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        internal IEnumerable<Entity> LiveEntities()
        {
            foreach (var h in entities)
                if (store?.Get<Entity>(h) is Entity e && !e.erased) yield return e;
        }

        public ObjectIdCollection GetBlockReferenceIds(bool directOnly, bool forceValidity)
        {
            var r = new ObjectIdCollection();
            if (store == null) return r;
            foreach (var o in store.Objects.Values)
                if (o is BlockReference br && !br.erased && br.btrId.HandleValue == handle && br.btrId.Store == store && br.ownerHandle != 0) r.Add(br.ObjectId);
            return r;
        }

        public ObjectIdCollection GetAnonymousBlockIds()
        {
            var r = new ObjectIdCollection();
            if (store == null) return r;
            foreach (var o in store.Objects.Values)
                if (o is BlockTableRecord b && !b.erased && b.dynamicSource == handle) r.Add(b.ObjectId);
            return r;
        }

        internal override void OnErased(bool erasing)
        {
            foreach (var e in LiveEntities()) e.erased = erasing;
        }

        internal override void RemapIds(AcStandIn.Internals.IdMap map)
        {
            entities = new List<long>();
            drawOrderTable = 0;
            LayoutIdValue = 0;
            if (dynamicSource != 0) dynamicSource = map.Handle(dynamicSource);
        }
    }

    [Serializable]
    public class LayerTableRecord : SymbolTableRecord
    {
        internal Color color = Color.FromColorIndex(ColorMethod.ByAci, 7);
        internal long linetype;
        internal bool isOff, isFrozen, isLocked, isPlottable = true, isHidden;
        internal string description = "";

        public LayerTableRecord() { }

        public Color Color { get => color; set => Set(ref color, value); }
        public ObjectId LinetypeObjectId
        {
            get => store == null ? ObjectId.Null : (linetype == 0 ? store.Id(store.Continuous) : store.Id(linetype));
            set { AssertWriteEnabled(); linetype = value.HandleValue; }
        }
        public bool IsOff { get => isOff; set => Set(ref isOff, value); }
        public bool IsFrozen { get => isFrozen; set => Set(ref isFrozen, value); }
        public bool IsLocked { get => isLocked; set => Set(ref isLocked, value); }
        public bool IsPlottable { get => isPlottable; set => Set(ref isPlottable, value); }
        public bool IsHidden { get => isHidden; set => Set(ref isHidden, value); }
        public string Description { get => description; set => Set(ref description, value); }
        public bool IsUsed => true;

        internal override void RemapIds(AcStandIn.Internals.IdMap map)
        {
            if (linetype != 0) linetype = map.Handle(linetype);
        }
    }

    [Serializable]
    public class LinetypeTableRecord : SymbolTableRecord
    {
        internal string asciiDescription = "";
        internal List<double> DashList = new List<double>();
        internal string comments = "";

        public LinetypeTableRecord() { }

        public string AsciiDescription { get => asciiDescription; set => Set(ref asciiDescription, value); }
        public string Comments { get => comments; set => Set(ref comments, value); }
        public int NumDashes => DashList.Count;
        public double PatternLength { get { double l = 0; foreach (var d in DashList) l += Math.Abs(d); return l; } }
        public double DashLengthAt(int index) => DashList[index];
    }

    [Serializable]
    public class RegAppTableRecord : SymbolTableRecord
    {
        public RegAppTableRecord() { }
    }

    [Serializable]
    public class TextStyleTableRecord : SymbolTableRecord
    {
        internal string fileName = "txt";
        internal double textSize, xScale = 1, obliquingAngle;

        public TextStyleTableRecord() { }

        public string FileName { get => fileName; set => Set(ref fileName, value); }
        public double TextSize { get => textSize; set => Set(ref textSize, value); }
        public double XScale { get => xScale; set => Set(ref xScale, value); }
        public double ObliquingAngle { get => obliquingAngle; set => Set(ref obliquingAngle, value); }
    }

    [Serializable]
    public class DimStyleTableRecord : SymbolTableRecord
    {
        internal double dimscale = 1, dimtxt = 2.5, dimasz = 2.5, dimexo = 0.625, dimexe = 1.25, dimgap = 0.625, dimlfac = 1, dimcen = 2.5;
        internal int dimdec = 2;
        internal string dimpost = "";

        public DimStyleTableRecord() { }

        public double Dimscale { get => dimscale; set => Set(ref dimscale, value); }
        public double Dimtxt { get => dimtxt; set => Set(ref dimtxt, value); }
        public double Dimasz { get => dimasz; set => Set(ref dimasz, value); }
        public double Dimexo { get => dimexo; set => Set(ref dimexo, value); }
        public double Dimexe { get => dimexe; set => Set(ref dimexe, value); }
        public double Dimgap { get => dimgap; set => Set(ref dimgap, value); }
        public double Dimlfac { get => dimlfac; set => Set(ref dimlfac, value); }
        public double Dimcen { get => dimcen; set => Set(ref dimcen, value); }
        public int Dimdec { get => dimdec; set => Set(ref dimdec, value); }
        public string Dimpost { get => dimpost; set => Set(ref dimpost, value); }
    }
}

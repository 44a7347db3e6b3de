// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices DBDictionary, DrawOrderTable, spatial filters): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    [Serializable]
    internal sealed class DictEntry
    {
        internal string Key;
        internal long Handle;
    }

    public struct DBDictionaryEntry
    {
        private readonly string _key;
        private readonly ObjectId _value;

        public DBDictionaryEntry(string key, ObjectId value) { _key = key; _value = value; }

        public string Key => _key;
        public ObjectId Value => _value;
        public ObjectId m_value => _value;
    }

    [Serializable]
    public class DBDictionary : DBObject, IEnumerable<DBDictionaryEntry>
    {
        internal List<DictEntry> entries = new List<DictEntry>();

        public DBDictionary() { }

        private DictEntry Entry(string key)
        {
            foreach (var e in entries)
                if (string.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase))
                {
                    var o = store?.Get<DBObject>(e.Handle);
                    if (o != null && !o.erased) return e;
                }
            return null;
        }

        public int Count
        {
            get { int n = 0; foreach (var e in entries) if (Entry(e.Key) == e) n++; return n; }
        }

        public bool Contains(string entryName) => Entry(entryName) != null;

        public bool Contains(ObjectId id)
        {
            foreach (var e in entries) if (id.Store == store && e.Handle == id.HandleValue && !id.IsErased) return true;
            return false;
        }

        public ObjectId GetAt(string entryName)
        {
            var e = Entry(entryName);
            if (e == null) throw new Runtime.Exception(ErrorStatus.KeyNotFound, "eKeyNotFound");
            return store.Id(e.Handle);
        }

        public ObjectId SetAt(string searchKey, DBObject newValue)
        {
            if (newValue == null) throw new ArgumentNullException(nameof(newValue));
            AssertWriteEnabled();
            if (store == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase);
            ObjectId id;
            if (newValue.store == null) id = store.Owner.AddObject(newValue, handle);
            else
            {
                id = newValue.ObjectId;
                newValue.ownerHandle = handle;
            }
            entries.RemoveAll(x => string.Equals(x.Key, searchKey, StringComparison.OrdinalIgnoreCase));
            entries.Add(new DictEntry { Key = searchKey, Handle = id.HandleValue });
            return id;
        }

        public void Remove(string key)
        {
            AssertWriteEnabled();
            if (Entry(key) == null) throw new Runtime.Exception(ErrorStatus.KeyNotFound, "eKeyNotFound");
            entries.RemoveAll(x => string.Equals(x.Key, key, StringComparison.OrdinalIgnoreCase));
        }

        public void Remove(ObjectId id)
        {
            AssertWriteEnabled();
            entries.RemoveAll(x => x.Handle == id.HandleValue);
        }

        public string NameAt(ObjectId id)
        {
            foreach (var e in entries) if (e.Handle == id.HandleValue) return e.Key;
            throw new Runtime.Exception(ErrorStatus.KeyNotFound);
        }

        public IEnumerator<DBDictionaryEntry> GetEnumerator()
        {
            foreach (var e in entries.ToArray())
                if (Entry(e.Key) == e) yield return new DBDictionaryEntry(e.Key, store.Id(e.Handle));
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        internal override void RemapIds(AcStandIn.Internals.IdMap map)
        {
            foreach (var e in entries) e.Handle = map.Handle(e.Handle);
            entries.RemoveAll(e => e.Handle == 0);
        }
    }

    // The drawing order of a block's entities: the block's own order, with the moves made through this table.
    [Serializable]
    public class DrawOrderTable : DBObject
    {
        internal List<long> order = new List<long>();

        public DrawOrderTable() { }

        private void Sync()
        {
            var btr = OwnerId.Resolve() as BlockTableRecord;
            if (btr == null) return;
            var live = new HashSet<long>();
            foreach (var e in btr.LiveEntities()) live.Add(e.handle);
            order.RemoveAll(h => !live.Contains(h));
            var have = new HashSet<long>(order);
            foreach (var e in btr.LiveEntities()) if (!have.Contains(e.handle)) order.Add(e.handle);
        }

        private List<long> Take(ObjectIdCollection ids)
        {
            var r = new List<long>();
            foreach (ObjectId id in ids) if (order.Remove(id.HandleValue)) r.Add(id.HandleValue);
            return r;
        }

        public void MoveToTop(ObjectIdCollection objectIds)
        {
            AssertWriteEnabled();
            Sync();
            order.AddRange(Take(objectIds));
        }

        public void MoveToBottom(ObjectIdCollection objectIds)
        {
            AssertWriteEnabled();
            Sync();
            order.InsertRange(0, Take(objectIds));
        }

        public void MoveBelow(ObjectIdCollection objectIds, ObjectId target)
        {
            AssertWriteEnabled();
            Sync();
            var moved = Take(objectIds);
            int i = order.IndexOf(target.HandleValue);
            if (i < 0) throw new Runtime.Exception(ErrorStatus.InvalidInput);
            order.InsertRange(i, moved);
        }

        public void MoveAbove(ObjectIdCollection objectIds, ObjectId target)
        {
            AssertWriteEnabled();
            Sync();
            var moved = Take(objectIds);
            int i = order.IndexOf(target.HandleValue);
            if (i < 0) throw new Runtime.Exception(ErrorStatus.InvalidInput);
            order.InsertRange(i + 1, moved);
        }

        public ObjectIdCollection GetFullDrawOrder(byte honorSortentsMask)
        {
            using (WriteChecks.Suspend()) Sync();
            var r = new ObjectIdCollection();
            foreach (var h in order) r.Add(store.Id(h));
            return r;
        }

        public ObjectId BlockId => OwnerId;

        internal override void RemapIds(AcStandIn.Internals.IdMap map)
        {
            order = order.ConvertAll(map.Handle);
            order.RemoveAll(h => h == 0);
        }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices.Filters
{
    [Serializable]
    public abstract class Filter : DBObject
    {
    }

    [Serializable]
    public struct SpatialFilterDefinition
    {
        private readonly Point2d[] _points;
        private readonly Vector3d _normal;
        private readonly double _elevation, _frontClip, _backClip;
        private readonly bool _enabled;

        public SpatialFilterDefinition(Point2dCollection points, Vector3d normal, double elevation, double frontClip, double backClip, bool enabled)
        {
            _points = points?.ToArray() ?? new Point2d[0];
            _normal = normal; _elevation = elevation; _frontClip = frontClip; _backClip = backClip; _enabled = enabled;
        }

        public Point2dCollection GetPoints() => new Point2dCollection(_points ?? new Point2d[0]);
        public Vector3d Normal => _normal;
        public double Elevation => _elevation;
        public double FrontClip => _frontClip;
        public double BackClip => _backClip;
        public bool Enabled => _enabled;
    }

    // A clip boundary kept on a block reference (in its extension dictionary ACAD_FILTER/SPATIAL).
    [Serializable]
    public class SpatialFilter : Filter
    {
        internal SpatialFilterDefinition definition;

        public SpatialFilter() { }

        public SpatialFilterDefinition Definition { get => definition; set => Set(ref definition, value); }
    }
}

// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices ids, handles, id collections): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections.Generic;
using System.Globalization;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead = 0, ForWrite = 1, ForNotify = 2 }

    [Serializable]
    public struct Handle : IEquatable<Handle>
    {
        private readonly long _value;

        public Handle(long value) { _value = value; }

        public long Value => _value;

        public bool Equals(Handle other) => _value == other._value;
        public override bool Equals(object obj) => obj is Handle h && Equals(h);
        public override int GetHashCode() => _value.GetHashCode();
        public static bool operator ==(Handle a, Handle b) => a._value == b._value;
        public static bool operator !=(Handle a, Handle b) => a._value != b._value;
        public override string ToString() => _value.ToString("X", CultureInfo.InvariantCulture);
    }

    // An id names an object of one database: the database's store and the object's handle.
    [Serializable]
    public struct ObjectId : IEquatable<ObjectId>, IComparable<ObjectId>
    {
        internal readonly DbStore Store;
        internal readonly long HandleValue;

        internal ObjectId(DbStore store, long handle) { Store = store; HandleValue = handle; }

        public static ObjectId Null => default(ObjectId);

        public bool IsNull => HandleValue == 0 || Store == null;
        public bool IsValid => !IsNull && Store.Objects.ContainsKey(HandleValue);
        public bool IsErased => !IsNull && (!Store.Objects.TryGetValue(HandleValue, out var o) || o.IsErased);
        public bool IsEffectivelyErased => IsErased;
        public bool IsResident => IsValid;
        public bool IsWellBehaved => IsValid;
        public Database Database => Store?.Owner;
        public Handle Handle => new Handle(HandleValue);
        public long OldIdPtr => HandleValue;
        public RXClass ObjectClass => IsValid ? RXClass.GetClass(Store.Objects[HandleValue].GetType()) : null;

        internal DBObject Resolve() => IsNull ? null : (Store.Objects.TryGetValue(HandleValue, out var o) ? o : null);

        public DBObject GetObject(OpenMode mode) => GetObject(mode, false, false);
        public DBObject GetObject(OpenMode mode, bool openErased) => GetObject(mode, openErased, false);
        public DBObject GetObject(OpenMode mode, bool openErased, bool forceOpenOnLockedLayer)
        {
            if (IsNull) throw new Runtime.Exception(ErrorStatus.NullObjectId);
            var top = Store.Owner?.TransactionManager.TopTransaction;
            if (top == null) throw new Runtime.Exception(ErrorStatus.NoActiveTransactions);
            return top.GetObject(this, mode, openErased, forceOpenOnLockedLayer);
        }

        public bool Equals(ObjectId other) => HandleValue == other.HandleValue && (HandleValue == 0 || ReferenceEquals(Store, other.Store));
        public override bool Equals(object obj) => obj is ObjectId id && Equals(id);
        public override int GetHashCode() => HandleValue == 0 ? 0 : HandleValue.GetHashCode() ^ (Store?.Serial ?? 0);
        public int CompareTo(ObjectId other) => HandleValue.CompareTo(other.HandleValue);
        public static bool operator ==(ObjectId a, ObjectId b) => a.Equals(b);
        public static bool operator !=(ObjectId a, ObjectId b) => !a.Equals(b);
        public static bool operator <(ObjectId a, ObjectId b) => a.HandleValue < b.HandleValue;
        public static bool operator >(ObjectId a, ObjectId b) => a.HandleValue > b.HandleValue;
        public override string ToString() => "(" + HandleValue.ToString(CultureInfo.InvariantCulture) + ")";
    }

    [Serializable]
    public class ObjectIdCollection : AcStandIn.Internals.TypedList<ObjectId>
    {
        public ObjectIdCollection() { }
        public ObjectIdCollection(ObjectId[] values) : base(values) { }
    }

    [Serializable]
    public class DBObjectCollection : AcStandIn.Internals.TypedList<DBObject>
    {
        public DBObjectCollection() { }
    }

    public struct IdPair
    {
        private readonly ObjectId _key, _value;
        private readonly bool _cloned, _primary, _translated;

        public IdPair(ObjectId key, ObjectId value, bool isCloned) : this(key, value, isCloned, true, true) { }
        public IdPair(ObjectId key, ObjectId value, bool isCloned, bool isPrimary, bool isOwnerXlated)
        {
            _key = key; _value = value; _cloned = isCloned; _primary = isPrimary; _translated = isOwnerXlated;
        }

        public ObjectId Key => _key;
        public ObjectId Value => _value;
        public bool IsCloned => _cloned;
        public bool IsPrimary => _primary;
        public bool IsOwnerXlated => _translated;
    }

    public enum DuplicateRecordCloning
    {
        NotApplicable = 0,
        Ignore = 1,
        Replace = 2,
        XrefMangleName = 3,
        MangleName = 4,
        MustBeDifferent = 5,
    }

    public class IdMapping : RXObject, IEnumerable<IdPair>
    {
        internal readonly Dictionary<ObjectId, IdPair> Pairs = new Dictionary<ObjectId, IdPair>();

        public IdMapping() { }

        public IdPair this[ObjectId key]
        {
            get
            {
                if (!Pairs.TryGetValue(key, out var p)) throw new Runtime.Exception(ErrorStatus.KeyNotFound);
                return p;
            }
        }

        public bool Contains(ObjectId key) => Pairs.ContainsKey(key);
        public void Add(IdPair pair) => Pairs[pair.Key] = pair;
        public void Delete(ObjectId key) => Pairs.Remove(key);
        public Database OriginalDatabase { get; internal set; }
        public Database DestinationDatabase { get; internal set; }
        public DuplicateRecordCloning DuplicateRecordCloning { get; internal set; }

        public IEnumerator<IdPair> GetEnumerator() => Pairs.Values.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ObjectEventArgs : EventArgs
    {
        private readonly DBObject _obj;
        public ObjectEventArgs(DBObject obj) { _obj = obj; }
        public DBObject DBObject => _obj;
    }

    public delegate void ObjectEventHandler(object sender, ObjectEventArgs e);

    public enum DwgVersion
    {
        Current = 0,
        AC1015 = 23,
        AC1018 = 25,
        AC1021 = 27,
        AC1024 = 29,
        AC1027 = 31,
        AC1032 = 33,
        Newest = 33,
    }
}

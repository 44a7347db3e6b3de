// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices transactions): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    // Transactions nest per database. Opening an object for write snapshots it; Abort (or Dispose without Commit)
    // restores every snapshot taken in the transaction and removes the objects it created.
    public class TransactionManager : RXObject
    {
        internal readonly Database Db;

        internal TransactionManager(Database database) { Db = database; }

        public Database Database => Db;

        public virtual Transaction StartTransaction()
        {
            var tr = new Transaction(this);
            Db.TxStack.Add(tr);
            return tr;
        }

        public Transaction TopTransaction => Db.TopTransaction;

        public DBObject GetObject(ObjectId id, OpenMode mode) => GetObject(id, mode, false);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased)
        {
            var top = Db.TopTransaction ?? throw new Runtime.Exception(ErrorStatus.NoActiveTransactions);
            return top.GetObject(id, mode, openErased);
        }

        public void AddNewlyCreatedDBObject(DBObject obj, bool add)
        {
            var top = Db.TopTransaction ?? throw new Runtime.Exception(ErrorStatus.NoActiveTransactions);
            top.AddNewlyCreatedDBObject(obj, add);
        }

        public void QueueForGraphicsFlush() { }
    }

    public class Transaction : RXObject
    {
        private readonly TransactionManager _manager;
        internal readonly Dictionary<DBObject, object[]> Snapshots = new Dictionary<DBObject, object[]>();
        internal readonly List<DBObject> Created = new List<DBObject>();
        internal readonly List<DBObject> Written = new List<DBObject>();
        private bool _ended;

        internal Transaction(TransactionManager manager) { _manager = manager; }

        public TransactionManager TransactionManager => _manager;
        internal Database Db => _manager.Db;

        public DBObject GetObject(ObjectId id, OpenMode mode) => GetObject(id, mode, false, false);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => GetObject(id, mode, openErased, false);

        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer)
        {
            if (_ended) throw new Runtime.Exception(ErrorStatus.NotApplicable, "eNotTopTransaction");
            if (id.IsNull) throw new Runtime.Exception(ErrorStatus.NullObjectId);
            var obj = id.Resolve();
            if (obj == null) throw new Runtime.Exception(ErrorStatus.WasErased, "eWasErased");
            if (obj.erased && !openErased) throw new Runtime.Exception(ErrorStatus.WasErased);
            obj.Revive();
            Db.OpenedObjects.Add(obj);
            if (mode == OpenMode.ForWrite)
            {
                if (!forceOpenOnLockedLayer && obj is Entity ent && ent.IsOnLockedLayer())
                    throw new Runtime.Exception(ErrorStatus.OnLockedLayer);
                PrepareWrite(obj);
            }
            return obj;
        }

        // The object becomes writable in this transaction; its state is kept so that Abort can restore it.
        internal void PrepareWrite(DBObject obj)
        {
            if (!Snapshots.ContainsKey(obj) && !Created.Contains(obj))
            {
                Snapshots[obj] = AcStandIn.Internals.StateCopy.Snapshot(obj);
                Written.Add(obj);
            }
            obj.writeEnabled = true;
            Db.OpenedObjects.Add(obj);
        }

        // Keeps the object's state for Abort without making it writable (changes made by the stand-in itself).
        internal void Keep(DBObject obj)
        {
            if (!Snapshots.ContainsKey(obj) && !Created.Contains(obj) && !IsCreatedInStack(obj))
            {
                Snapshots[obj] = AcStandIn.Internals.StateCopy.Snapshot(obj);
                Written.Add(obj);
            }
        }

        public void AddNewlyCreatedDBObject(DBObject obj, bool add)
        {
            if (obj == null) throw new ArgumentNullException(nameof(obj));
            if (!add) return;
            if (obj.store == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase);
            if (!Created.Contains(obj) && !Snapshots.ContainsKey(obj) && obj.store == Db.Store && !IsCreatedInStack(obj)) Created.Add(obj);
            obj.writeEnabled = true;
            Db.OpenedObjects.Add(obj);
        }

        private bool IsCreatedInStack(DBObject obj)
        {
            foreach (var t in Db.TxStack) if (t.Created.Contains(obj)) return true;
            return false;
        }

        public virtual void Commit()
        {
            if (_ended) throw new Runtime.Exception(ErrorStatus.NotApplicable, "eNotTopTransaction");
            EndInnerTransactions();
            _ended = true;
            Db.TxStack.Remove(this);
            var parent = Db.TopTransaction;
            if (parent != null)
            {
                foreach (var kv in Snapshots)
                    if (!parent.Snapshots.ContainsKey(kv.Key) && !parent.Created.Contains(kv.Key))
                    {
                        parent.Snapshots[kv.Key] = kv.Value;
                        parent.Written.Add(kv.Key);
                    }
                parent.Created.AddRange(Created);
                return;
            }
            var written = new List<DBObject>(Written);
            CloseAll();
            foreach (var o in written)
                if (o.store != null && o.store.Owner != null && !o.erased) o.store.Owner.RaiseModified(o);
        }

        public virtual void Abort()
        {
            if (_ended) return;
            EndInnerTransactions();
            _ended = true;
            Db.TxStack.Remove(this);
            using (WriteChecks.Suspend())
            {
                foreach (var kv in Snapshots) AcStandIn.Internals.StateCopy.Restore(kv.Key, kv.Value);
                for (int i = Created.Count - 1; i >= 0; i--)
                {
                    var o = Created[i];
                    o.store?.Owner?.RemoveObject(o);
                }
            }
            if (Db.TopTransaction == null) CloseAll();
        }

        private void EndInnerTransactions()
        {
            int idx = Db.TxStack.IndexOf(this);
            for (int i = Db.TxStack.Count - 1; i > idx && i >= 0; i--) Db.TxStack[i].Abort();
        }

        private void CloseAll()
        {
            foreach (var o in Db.OpenedObjects) o.writeEnabled = false;
            Db.OpenedObjects.Clear();
        }

        protected override void Dispose(bool disposing)
        {
            if (!_ended) Abort();
        }
    }
}

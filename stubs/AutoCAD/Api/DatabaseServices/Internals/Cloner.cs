// Stand-in for AutoCAD's .NET API (deep cloning between and within databases, linetype definitions): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace AcStandIn.Internals
{
    // Maps the handles a cloned object refers to: objects cloned in this operation map to their clones;
    // between databases, symbol table records are found (or cloned) by name; other objects drop out.
    internal sealed class IdMap
    {
        internal readonly DbStore Src, Dst;
        internal readonly IdMapping Mapping;
        internal readonly DuplicateRecordCloning Drc;
        private readonly Dictionary<long, long> _done = new Dictionary<long, long>();

        internal IdMap(DbStore src, DbStore dst, IdMapping mapping, DuplicateRecordCloning drc)
        {
            Src = src; Dst = dst; Mapping = mapping ?? new IdMapping(); Drc = drc;
            Mapping.OriginalDatabase = src.Owner; Mapping.DestinationDatabase = dst.Owner; Mapping.DuplicateRecordCloning = drc;
        }

        private bool Cross => Src != Dst;

        internal long Handle(long srcHandle)
        {
            if (srcHandle == 0) return 0;
            if (_done.TryGetValue(srcHandle, out var d)) return d;
            if (!Cross) return srcHandle;
            var o = Src.Get<DBObject>(srcHandle);
            if (o is SymbolTableRecord r) return CloneRecord(r, false);
            return 0;
        }

        internal ObjectId Id(ObjectId id)
        {
            if (id.IsNull || id.Store != Src) return id;
            long h = Handle(id.HandleValue);
            return h == 0 ? ObjectId.Null : Dst.Id(h);
        }

        private static void Keep(DBObject o) => o.store?.Owner?.TopTransaction?.Keep(o);

        private SymbolTable DstTableFor(SymbolTableRecord r)
        {
            long t = r is BlockTableRecord ? Dst.BlockTable : r is LayerTableRecord ? Dst.LayerTable : r is LinetypeTableRecord ? Dst.LinetypeTable
                : r is DimStyleTableRecord ? Dst.DimStyleTable : r is RegAppTableRecord ? Dst.RegAppTable : Dst.TextStyleTable;
            return Dst.Get<SymbolTable>(t);
        }

        internal long CloneRecord(SymbolTableRecord r, bool primary)
        {
            var table = DstTableFor(r);
            var btr = r as BlockTableRecord;
            bool anonymous = btr != null && btr.IsAnonymous;
            var existing = anonymous ? null : table.Find(r.name);
            if (existing != null && !Cross && existing == r && !primary) return r.handle;
            if (existing != null && (Drc != DuplicateRecordCloning.Replace || (existing is BlockTableRecord eb && eb.IsLayout) || existing == r))
            {
                _done[r.handle] = existing.handle;
                Mapping.Add(new IdPair(Src.Id(r.handle), existing.ObjectId, false, primary, true));
                return existing.handle;
            }
            var c = (SymbolTableRecord)StateCopy.CloneObject(r);
            if (anonymous) c.name = "*U";
            long h;
            if (existing != null)
            {
                // Replace: the existing record takes the copied state; a block's old contents are erased
                Keep(existing);
                h = existing.handle;
                _done[r.handle] = h;
                c.RemapIds(this);
                if (existing is BlockTableRecord oldBlock)
                    foreach (var e in oldBlock.LiveEntities()) { Keep(e); e.erased = true; }
                var fields = StateCopy.StateFields(existing.GetType());
                foreach (var f in fields)
                {
                    if (f.DeclaringType == typeof(DBObject) && f.Name != "xdata") continue;
                    f.SetValue(existing, f.GetValue(c));
                }
                existing.name = r.name;
            }
            else
            {
                Keep(table);
                table.Add(c);
                h = c.handle;
                _done[r.handle] = h;
                c.RemapIds(this);
            }
            Mapping.Add(new IdPair(Src.Id(r.handle), Dst.Id(h), true, primary, true));
            if (btr != null)
            {
                var target = Dst.Get<BlockTableRecord>(h);
                foreach (var e in btr.LiveEntities()) CloneEntity(e, target, false);
            }
            return h;
        }

        internal long CloneEntity(Entity e, BlockTableRecord owner, bool primary)
        {
            var c = (Entity)StateCopy.CloneObject(e);
            Keep(owner);
            var id = owner.AppendEntity(c);
            _done[e.handle] = id.HandleValue;
            if (Cross)
            {
                EnsureByName(Src.LayerTable, e.layer);
                EnsureByName(Src.LinetypeTable, e.linetype);
                if (e.xdata != null)
                    foreach (var tv in e.xdata)
                        if (tv.TypeCode == (short)DxfCode.ExtendedDataRegAppName) EnsureByName(Src.RegAppTable, Convert.ToString(tv.Value));
            }
            c.RemapIds(this);
            Mapping.Add(new IdPair(Src.Id(e.handle), id, true, primary, true));
            return id.HandleValue;
        }

        private void EnsureByName(long srcTable, string name)
        {
            var r = Src.Get<SymbolTable>(srcTable)?.Find(name);
            if (r != null) Handle(r.handle);
        }
    }

    internal static class Cloner
    {
        internal static void Clone(Database caller, ObjectIdCollection ids, ObjectId ownerId, IdMapping mapping, DuplicateRecordCloning drc, bool wblock)
        {
            if (ids == null || ids.Count == 0) return;
            var src = ids[0].Store ?? caller.Store;
            var dst = ownerId.Store ?? caller.Store;
            var owner = ownerId.Resolve() ?? throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.NullObjectId);
            var map = new IdMap(src, dst, mapping, drc);
            using (WriteChecks.Suspend())
            {
                foreach (ObjectId id in ids)
                {
                    var o = id.Resolve() ?? throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.NullObjectId);
                    if (o is Entity e)
                    {
                        var btr = owner as BlockTableRecord ?? throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "eWrongObjectType");
                        map.CloneEntity(e, btr, true);
                    }
                    else if (o is SymbolTableRecord r) map.CloneRecord(r, true);
                    else throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.NotApplicable);
                }
            }
        }

        internal static ObjectId InsertAsBlock(Database db, string blockName, Database source)
        {
            var map = new IdMap(source.Store, db.Store, new IdMapping(), DuplicateRecordCloning.Ignore);
            using (WriteChecks.Suspend())
            {
                var bt = db.BlockTableObject;
                var btr = bt.Find(blockName) as BlockTableRecord;
                if (btr == null)
                {
                    db.TopTransaction?.Keep(bt);
                    btr = new BlockTableRecord { name = blockName };
                    bt.Add(btr);
                }
                else
                {
                    db.TopTransaction?.Keep(btr);
                    foreach (var e in btr.LiveEntities()) { db.TopTransaction?.Keep(e); e.erased = true; }
                }
                foreach (var e in source.ModelSpaceRecord.LiveEntities()) map.CloneEntity(e, btr, true);
                return btr.ObjectId;
            }
        }

        internal static void InsertModelSpace(Database db, Matrix3d transform, Database source)
        {
            var map = new IdMap(source.Store, db.Store, new IdMapping(), DuplicateRecordCloning.Ignore);
            using (WriteChecks.Suspend())
            {
                var ms = db.ModelSpaceRecord;
                foreach (var e in new List<Entity>(source.ModelSpaceRecord.LiveEntities()))
                {
                    long h = map.CloneEntity(e, ms, true);
                    db.Store.Get<Entity>(h).TransformCore(transform);
                }
            }
        }
    }

    // Line patterns for LoadLineTypeFile: a few common names; any other name gets a plain dashed pattern.
    internal static class LinetypeLibrary
    {
        private static readonly Dictionary<string, Tuple<string, double[]>> Known = new Dictionary<string, Tuple<string, double[]>>(StringComparer.OrdinalIgnoreCase)
        {
            ["HIDDEN"] = Tuple.Create("Hidden __ __ __ __", new[] { 6.0, -3.0 }),
            ["HIDDEN2"] = Tuple.Create("Hidden (.5x) _ _ _ _", new[] { 3.0, -1.5 }),
            ["HIDDENX2"] = Tuple.Create("Hidden (2x) ____ ____", new[] { 12.0, -6.0 }),
            ["DASHED"] = Tuple.Create("Dashed __ __ __ __", new[] { 12.0, -6.0 }),
            ["DASHED2"] = Tuple.Create("Dashed (.5x) _ _ _ _", new[] { 6.0, -3.0 }),
            ["CENTER"] = Tuple.Create("Center ____ _ ____ _", new[] { 30.0, -6.0, 6.0, -6.0 }),
            ["CENTER2"] = Tuple.Create("Center (.5x) ___ _ ___", new[] { 18.0, -3.0, 3.0, -3.0 }),
            ["PHANTOM"] = Tuple.Create("Phantom ____ _ _ ____", new[] { 30.0, -6.0, 6.0, -6.0, 6.0, -6.0 }),
            ["DOT"] = Tuple.Create("Dot . . . . . .", new[] { 0.0, -6.0 }),
            ["DASHDOT"] = Tuple.Create("Dash dot __ . __ .", new[] { 12.0, -6.0, 0.0, -6.0 }),
            ["BORDER"] = Tuple.Create("Border __ __ . __ __", new[] { 12.0, -6.0, 12.0, -6.0, 0.0, -6.0 }),
            ["DIVIDE"] = Tuple.Create("Divide __ . . __ . .", new[] { 12.0, -6.0, 0.0, -6.0, 0.0, -6.0 }),
        };

        internal static string[] Names => new List<string>(Known.Keys).ToArray();

        internal static Tuple<string, double[]> Find(string name) =>
            Known.TryGetValue(name, out var d) ? d : Tuple.Create(name + " __ __ __", new[] { 6.0, -3.0 });
    }
}

// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices.Database and its store): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    // Everything a drawing holds: the objects by handle and the header values. Saved and read as a whole.
    [Serializable]
    internal sealed class DbStore
    {
        private static int _serials;

        [NonSerialized] internal Database Owner;
        internal readonly int Serial = System.Threading.Interlocked.Increment(ref _serials);
        internal readonly Dictionary<long, DBObject> Objects = new Dictionary<long, DBObject>();
        internal long NextHandle = 0x20;
        internal long BlockTable, LayerTable, LinetypeTable, RegAppTable, DimStyleTable, TextStyleTable;
        internal long NamedObjects, LayoutDictionary, ModelSpace, PaperSpace;
        internal long Clayer, Dimstyle, Textstyle, Celtype, Continuous, ByLayer, ByBlock;
        internal bool TileMode = true;
        internal double Ltscale = 1.0;
        internal int AnonymousCounter;
        internal string CurrentLayout = "Model";

        internal ObjectId Id(long handle) => handle == 0 ? ObjectId.Null : new ObjectId(this, handle);

        internal T Get<T>(long handle) where T : DBObject => Objects.TryGetValue(handle, out var o) ? o as T : null;
    }

    // Internal switch: objects are changed by the stand-in itself (loading, cloning, block updates), not by callers.
    internal static class WriteChecks
    {
        [ThreadStatic] private static int _suspended;

        internal static bool Suspended => _suspended > 0;

        internal static IDisposable Suspend() { _suspended++; return new Resume(); }

        private sealed class Resume : IDisposable
        {
            private bool _done;
            public void Dispose() { if (!_done) { _done = true; _suspended--; } }
        }
    }

    public class Database : RXObject
    {
        internal DbStore Store;
        internal readonly List<Transaction> TxStack = new List<Transaction>();
        internal readonly HashSet<DBObject> OpenedObjects = new HashSet<DBObject>();
        private readonly TransactionManager _transactionManager;
        private string _filename = "";

        public event ObjectEventHandler ObjectModified;
        public event ObjectEventHandler ObjectAppended;
        public event ObjectEventHandler ObjectErased;

        public Database() : this(true, false) { }

        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            _transactionManager = new TransactionManager(this);
            Store = new DbStore { Owner = this };
            using (WriteChecks.Suspend()) BuildDefaults();
        }

        public TransactionManager TransactionManager => _transactionManager;

        public ObjectId BlockTableId => Store.Id(Store.BlockTable);
        public ObjectId LayerTableId => Store.Id(Store.LayerTable);
        public ObjectId LinetypeTableId => Store.Id(Store.LinetypeTable);
        public ObjectId RegAppTableId => Store.Id(Store.RegAppTable);
        public ObjectId DimStyleTableId => Store.Id(Store.DimStyleTable);
        public ObjectId TextStyleTableId => Store.Id(Store.TextStyleTable);
        public ObjectId ContinuousLinetype => Store.Id(Store.Continuous);
        public ObjectId CurrentSpaceId => Store.Id(Store.TileMode ? Store.ModelSpace : Store.PaperSpace);

        public ObjectId Clayer
        {
            get => Store.Id(Store.Clayer);
            set { RequireOwn(value, typeof(LayerTableRecord)); Store.Clayer = value.HandleValue; }
        }

        public ObjectId Dimstyle
        {
            get => Store.Id(Store.Dimstyle);
            set { RequireOwn(value, typeof(DimStyleTableRecord)); Store.Dimstyle = value.HandleValue; }
        }

        public ObjectId Textstyle
        {
            get => Store.Id(Store.Textstyle);
            set { RequireOwn(value, typeof(TextStyleTableRecord)); Store.Textstyle = value.HandleValue; }
        }

        public ObjectId Celtype
        {
            get => Store.Id(Store.Celtype);
            set { RequireOwn(value, typeof(LinetypeTableRecord)); Store.Celtype = value.HandleValue; }
        }

        public bool TileMode { get => Store.TileMode; set => Store.TileMode = value; }
        public double Ltscale { get => Store.Ltscale; set => Store.Ltscale = value; }

        private void RequireOwn(ObjectId id, Type type)
        {
            var o = id.Store == Store ? id.Resolve() : null;
            if (o == null || !type.IsInstanceOfType(o)) throw new Runtime.Exception(ErrorStatus.InvalidInput);
        }

        // ---- objects of this database ----

        internal Transaction TopTransaction => TxStack.Count > 0 ? TxStack[TxStack.Count - 1] : null;

        // Makes a new object database-resident, owned by ownerHandle; a transaction in progress undoes it on abort.
        internal ObjectId AddObject(DBObject obj, long ownerHandle)
        {
            if (obj.store != null) throw new Runtime.Exception(ErrorStatus.AlreadyInDb);
            long h = Store.NextHandle++;
            obj.store = Store;
            obj.handle = h;
            obj.ownerHandle = ownerHandle;
            obj.erased = false;
            Store.Objects[h] = obj;
            var top = TopTransaction;
            if (top != null)
            {
                top.Created.Add(obj);
                obj.writeEnabled = true;
                OpenedObjects.Add(obj);
            }
            if (obj is Entity) ObjectAppended?.Invoke(this, new ObjectEventArgs(obj));
            return obj.ObjectId;
        }

        internal void RemoveObject(DBObject obj)
        {
            if (obj.store != Store) return;
            Store.Objects.Remove(obj.handle);
            obj.erased = true;
        }

        internal void RaiseModified(DBObject obj) => ObjectModified?.Invoke(this, new ObjectEventArgs(obj));
        internal void RaiseErased(DBObject obj) => ObjectErased?.Invoke(this, new ObjectEventArgs(obj));

        internal BlockTable BlockTableObject => Store.Get<BlockTable>(Store.BlockTable);
        internal LinetypeTable LinetypeTableObject => Store.Get<LinetypeTable>(Store.LinetypeTable);
        internal BlockTableRecord ModelSpaceRecord => Store.Get<BlockTableRecord>(Store.ModelSpace);

        private void BuildDefaults()
        {
            var s = Store;
            s.BlockTable = AddObject(new BlockTable(), 0).HandleValue;
            s.LayerTable = AddObject(new LayerTable(), 0).HandleValue;
            s.LinetypeTable = AddObject(new LinetypeTable(), 0).HandleValue;
            s.TextStyleTable = AddObject(new TextStyleTable(), 0).HandleValue;
            s.DimStyleTable = AddObject(new DimStyleTable(), 0).HandleValue;
            s.RegAppTable = AddObject(new RegAppTable(), 0).HandleValue;
            s.NamedObjects = AddObject(new DBDictionary(), 0).HandleValue;

            var lt = Store.Get<LinetypeTable>(s.LinetypeTable);
            s.ByBlock = lt.Add(new LinetypeTableRecord { Name = "ByBlock" }).HandleValue;
            s.ByLayer = lt.Add(new LinetypeTableRecord { Name = "ByLayer" }).HandleValue;
            s.Continuous = lt.Add(new LinetypeTableRecord { Name = "Continuous", AsciiDescription = "Solid line" }).HandleValue;
            s.Celtype = s.ByLayer;

            var layers = Store.Get<LayerTable>(s.LayerTable);
            s.Clayer = layers.Add(new LayerTableRecord { Name = "0" }).HandleValue;
            Store.Get<LayerTableRecord>(s.Clayer).LinetypeObjectId = ContinuousLinetype;

            s.Textstyle = Store.Get<TextStyleTable>(s.TextStyleTable).Add(new TextStyleTableRecord { Name = "Standard" }).HandleValue;
            s.Dimstyle = Store.Get<DimStyleTable>(s.DimStyleTable).Add(new DimStyleTableRecord { Name = "Standard" }).HandleValue;
            Store.Get<RegAppTable>(s.RegAppTable).Add(new RegAppTableRecord { Name = "ACAD" });

            var bt = Store.Get<BlockTable>(s.BlockTable);
            s.ModelSpace = bt.Add(new BlockTableRecord { Name = BlockTableRecord.ModelSpace }).HandleValue;
            s.PaperSpace = bt.Add(new BlockTableRecord { Name = BlockTableRecord.PaperSpace }).HandleValue;

            var nod = Store.Get<DBDictionary>(s.NamedObjects);
            var layouts = new DBDictionary();
            s.LayoutDictionary = nod.SetAt("ACAD_LAYOUT", layouts).HandleValue;
            nod.SetAt("ACAD_GROUP", new DBDictionary());
            var model = new Layout { LayoutName = "Model", TabOrder = 0 };
            model.SetModelType(true);
            model.BlockTableRecordIdValue = s.ModelSpace;
            layouts.SetAt("Model", model);
            var paper = new Layout { LayoutName = "Layout1", TabOrder = 1 };
            paper.BlockTableRecordIdValue = s.PaperSpace;
            layouts.SetAt("Layout1", paper);
            Store.Get<BlockTableRecord>(s.ModelSpace).LayoutIdValue = model.handle;
            Store.Get<BlockTableRecord>(s.PaperSpace).LayoutIdValue = paper.handle;
            foreach (var o in Store.Objects.Values) o.writeEnabled = false;
            OpenedObjects.Clear();
        }

        // ---- files in the stand-in's own format ----

        private const string FileHeader = "AcStandIn drawing 1";

        public void SaveAs(string fileName, DwgVersion version)
        {
            var dir = Path.GetDirectoryName(Path.GetFullPath(fileName));
            if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
            Store.CurrentLayout = Store.CurrentLayout ?? "Model";
            using (var fs = new FileStream(fileName, FileMode.Create, FileAccess.Write))
            {
                var w = new BinaryWriter(fs);
                w.Write(FileHeader);
                new BinaryFormatter().Serialize(fs, Store);
            }
            _filename = fileName;
        }

        public void SaveAs(string fileName, bool bBakAndRename, DwgVersion version, object security) => SaveAs(fileName, version);

        public void Save() => SaveAs(_filename, DwgVersion.Current);

        public void ReadDwgFile(string fileName, FileShare shareMode, bool allowCPConversion, string password)
        {
            if (!File.Exists(fileName)) throw new Runtime.Exception(ErrorStatus.FileNotFound, "eFileNotFound: " + fileName);
            DbStore loaded;
            try
            {
                using (var fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    var r = new BinaryReader(fs);
                    if (r.ReadString() != FileHeader) throw new InvalidDataException();
                    loaded = (DbStore)new BinaryFormatter().Deserialize(fs);
                }
            }
            catch (System.Exception ex) when (!(ex is Runtime.Exception))
            {
                throw new Runtime.Exception(ErrorStatus.BadDwgFile, "eBadDwgFile: " + fileName);
            }
            loaded.Owner = this;
            Store = loaded;
            TxStack.Clear();
            OpenedObjects.Clear();
            _filename = fileName;
        }

        public void ReadDwgFile(string fileName, FileOpenMode mode, bool allowCPConversion, string password) =>
            ReadDwgFile(fileName, FileShare.Read, allowCPConversion, password);

        // ---- linetypes ----

        public void LoadLineTypeFile(string ltName, string filename)
        {
            var table = LinetypeTableObject;
            using (WriteChecks.Suspend())
            {
                var names = ltName == "*" ? AcStandIn.Internals.LinetypeLibrary.Names : new[] { ltName };
                foreach (var n in names)
                {
                    if (string.IsNullOrEmpty(n) || table.Has(n)) continue;
                    var def = AcStandIn.Internals.LinetypeLibrary.Find(n);
                    var rec = new LinetypeTableRecord { Name = n.ToUpperInvariant(), AsciiDescription = def.Item1 };
                    rec.DashList = new List<double>(def.Item2);
                    TopTransaction?.Keep(table);
                    table.Add(rec);
                }
            }
        }

        public void SetDimstyleData(DimStyleTableRecord style)
        {
            if (style == null) throw new ArgumentNullException(nameof(style));
            HeaderDimscale = style.Dimscale;
            HeaderDimtxt = style.Dimtxt;
        }

        internal double HeaderDimscale = 1.0;
        internal double HeaderDimtxt = 2.5;

        // ---- cloning between and within databases ----

        public void DeepCloneObjects(ObjectIdCollection identifiers, ObjectId id, IdMapping mapping, bool deferXlation) =>
            AcStandIn.Internals.Cloner.Clone(this, identifiers, id, mapping, DuplicateRecordCloning.Ignore, false);

        public void WblockCloneObjects(ObjectIdCollection identifiers, ObjectId id, IdMapping mapping, DuplicateRecordCloning cloning, bool deferTranslation) =>
            AcStandIn.Internals.Cloner.Clone(this, identifiers, id, mapping, cloning, true);

        public ObjectId Insert(string blockName, Database dataBase, bool preserveSourceDatabase) =>
            AcStandIn.Internals.Cloner.InsertAsBlock(this, blockName, dataBase);

        public void Insert(Matrix3d transform, Database fromDatabase, bool preserveSourceDatabase) =>
            AcStandIn.Internals.Cloner.InsertModelSpace(this, transform, fromDatabase);

        // Keeps in the collection only the objects nothing refers to (and that the drawing does not need).
        public void Purge(ObjectIdCollection ids)
        {
            var used = AcStandIn.Internals.References.Used(Store);
            for (int i = ids.Count - 1; i >= 0; i--)
                if (ids[i].Store != Store || used.Contains(ids[i].HandleValue) || ids[i].IsErased) ids.RemoveAt(i);
        }

        protected override void Dispose(bool disposing)
        {
            for (int i = TxStack.Count - 1; i >= 0; i--) TxStack[i].Dispose();
        }
    }

    public enum FileOpenMode { OpenForReadAndReadShare = 0, OpenForReadAndWriteNoShare = 1, OpenForReadAndAllShare = 2, OpenTryForReadShare = 3 }

    public sealed class HostApplicationServices : RXObject
    {
        private static Database _working;

        // The active document's database, unless code has set another one.
        public static Database WorkingDatabase
        {
            get => _working ?? ActiveDocumentDatabase;
            set => _working = value == ActiveDocumentDatabase ? null : value;
        }

        private static Database ActiveDocumentDatabase
        {
            get
            {
                try { return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument?.Database; }
                catch (System.Exception) { return null; }
            }
        }

        public static HostApplicationServices Current { get; } = new HostApplicationServices();
    }

    public static class SymbolUtilityServices
    {
        public static ObjectId GetBlockModelSpaceId(Database db) => db.Store.Id(db.Store.ModelSpace);
    }
}

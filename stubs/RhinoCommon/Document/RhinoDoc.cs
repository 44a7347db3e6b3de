// Stand-in for RhinoCommon (the Rhino API), not Rhino: the in-memory document, its tables, undo records and events.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Display;
using Rhino.Geometry;

namespace Rhino
{
    public class DocumentEventArgs : EventArgs
    {
        internal DocumentEventArgs(RhinoDoc doc) { Document = doc; }
        public RhinoDoc Document { get; }
        public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    }
    public class DocumentOpenEventArgs : DocumentEventArgs
    {
        internal DocumentOpenEventArgs(RhinoDoc doc, string fileName, bool merge, bool reference) : base(doc) { FileName = fileName; Merge = merge; Reference = reference; }
        public string FileName { get; }
        public bool Merge { get; }
        public bool Reference { get; }
    }
    public class DocumentSaveEventArgs : DocumentEventArgs
    {
        internal DocumentSaveEventArgs(RhinoDoc doc, string fileName, bool exportSelected) : base(doc) { FileName = fileName; ExportSelected = exportSelected; }
        public string FileName { get; }
        public bool ExportSelected { get; }
    }

    public sealed class RhinoDoc
    {
        static uint s_docSerial = 1;
        internal readonly List<RhinoObject> m_objects = new List<RhinoObject>();
        internal readonly List<Layer> m_layers = new List<Layer>();
        internal readonly List<Group> m_groups = new List<Group>();
        internal readonly List<InstanceDefinition> m_idefs = new List<InstanceDefinition>();
        internal int m_currentLayer;

        RhinoDoc()
        {
            RuntimeSerialNumber = s_docSerial++;
            Objects = new ObjectTable(this); Layers = new LayerTable(this); Groups = new GroupTable(this);
            Views = new ViewTable(this); InstanceDefinitions = new InstanceDefinitionTable(this);
            Layers.Add(new Layer { Name = "Default" });
        }

        public static RhinoDoc ActiveDoc { get; internal set; }

        /// <summary>A new empty document made active (the host's File New).</summary>
        internal static RhinoDoc CreateNew()
        {
            if (ActiveDoc != null) CloseDocument?.Invoke(null, new DocumentEventArgs(ActiveDoc));
            var d = new RhinoDoc(); ActiveDoc = d;
            return d;
        }
        internal static void RaiseNewDocument(RhinoDoc d) => NewDocument?.Invoke(null, new DocumentEventArgs(d));

        public uint RuntimeSerialNumber { get; }
        public ObjectTable Objects { get; }
        public LayerTable Layers { get; }
        public GroupTable Groups { get; }
        public ViewTable Views { get; }
        public InstanceDefinitionTable InstanceDefinitions { get; }
        public string Path { get; internal set; }
        public string Name => Path == null ? null : System.IO.Path.GetFileName(Path);
        public bool Modified { get => m_modified; set { m_modified = value; if (value) m_changes++; } }
        bool m_modified;
        public UnitSystem ModelUnitSystem { get; set; } = UnitSystem.Millimeters;
        public double ModelAbsoluteTolerance { get; set; } = 0.001;
        public double ModelAngleToleranceRadians { get; set; } = Math.PI / 180.0;
        public double ModelAngleToleranceDegrees { get => RhinoMath.ToDegrees(ModelAngleToleranceRadians); set => ModelAngleToleranceRadians = RhinoMath.ToRadians(value); }

        // ---- undo ----
        sealed class UndoRecord
        {
            public uint Serial; public string Description;
            public List<RhinoObject> Objects; public List<Layer> Layers; public List<Group> Groups; public int CurrentLayer;
            public long ChangeCount;
        }
        /// <summary>Counts changes to the document; a command that changed nothing leaves no undo record.</summary>
        internal long m_changes;
        uint m_nextUndo = 1;
        UndoRecord m_active;
        readonly List<UndoRecord> m_undo = new List<UndoRecord>();

        public uint CurrentUndoRecordSerialNumber => m_active?.Serial ?? 0;
        public bool UndoRecordingIsActive => m_active != null;

        public uint BeginUndoRecord(string description)
        {
            if (m_active != null) return 0;
            m_active = new UndoRecord
            {
                Serial = m_nextUndo++, Description = description,
                Objects = m_objects.Select(o => o.CloneForUndo()).ToList(),
                Layers = m_layers.Select(l => l.Copy()).ToList(),
                Groups = m_groups.Select(g => (Group)g.MemberwiseCopy()).ToList(),
                CurrentLayer = m_currentLayer, ChangeCount = m_changes,
            };
            return m_active.Serial;
        }

        public bool EndUndoRecord(uint undoRecordSerialNumber)
        {
            if (m_active == null || m_active.Serial != undoRecordSerialNumber) return false;
            AddRecord(m_active); m_active = null;
            return true;
        }

        /// <summary>Keeps the last 50 undo steps (each holds a copy of the document).</summary>
        void AddRecord(UndoRecord r)
        {
            m_undo.Add(r);
            if (m_undo.Count > 50) m_undo.RemoveAt(0);
        }

        /// <summary>Ends the active record; it is dropped when nothing changed since it began (or when drop is set).</summary>
        internal void EndActiveRecord(bool drop)
        {
            if (m_active == null) return;
            if (!drop && m_active.ChangeCount != m_changes) AddRecord(m_active);
            m_active = null;
        }

        public bool ClearUndoRecords(bool purgeDeletedObjects) { m_undo.Clear(); return true; }
        public bool ClearUndoRecords(uint undoSerialNumber, bool purgeDeletedObjects)
        {
            m_undo.RemoveAll(r => r.Serial <= undoSerialNumber);
            return true;
        }

        /// <summary>Restores the document to how it was when the last finished undo record began.</summary>
        public bool Undo()
        {
            if (m_active != null || m_undo.Count == 0) return false;
            var r = m_undo[m_undo.Count - 1]; m_undo.RemoveAt(m_undo.Count - 1);
            m_objects.Clear(); m_objects.AddRange(r.Objects.Select(o => o.CloneForUndo()));
            m_layers.Clear(); m_layers.AddRange(r.Layers.Select(l => l.Copy()));
            m_groups.Clear(); m_groups.AddRange(r.Groups);
            m_currentLayer = r.CurrentLayer;
            Commands.Command.RaiseUndoRedo(this);
            return true;
        }

        /// <summary>Reads the objects and layers of a file in the stand-in's format into this document.</summary>
        public bool Import(string filePath)
        {
            try { return FileIO.File3dm.ReadInto(this, filePath, true); }
            catch (Exception ex) { RhinoApp.WriteLine("Import failed: " + ex.Message); return false; }
        }

        // ---- events ----
        public static event EventHandler<DocumentEventArgs> NewDocument;
        public static event EventHandler<DocumentEventArgs> CloseDocument;
        public static event EventHandler<DocumentOpenEventArgs> BeginOpenDocument;
        public static event EventHandler<DocumentOpenEventArgs> EndOpenDocument;
        public static event EventHandler<DocumentSaveEventArgs> BeginSaveDocument;
        public static event EventHandler<DocumentSaveEventArgs> EndSaveDocument;
        public static event EventHandler<RhinoObjectEventArgs> AddRhinoObject;
        public static event EventHandler<RhinoObjectEventArgs> DeleteRhinoObject;
        public static event EventHandler<RhinoObjectEventArgs> UndeleteRhinoObject;
        public static event EventHandler<RhinoReplaceObjectEventArgs> ReplaceRhinoObject;
        public static event EventHandler<RhinoObjectSelectionEventArgs> SelectObjects;
        public static event EventHandler<RhinoObjectSelectionEventArgs> DeselectObjects;
        public static event EventHandler<RhinoDeselectAllObjectsEventArgs> DeselectAllObjects;

        internal void RaiseAdd(RhinoObject o) { Modified = true; AddRhinoObject?.Invoke(this, new RhinoObjectEventArgs(o)); }
        internal void RaiseDelete(RhinoObject o) { Modified = true; DeleteRhinoObject?.Invoke(this, new RhinoObjectEventArgs(o)); }
        internal void RaiseUndelete(RhinoObject o) => UndeleteRhinoObject?.Invoke(this, new RhinoObjectEventArgs(o));
        internal void RaiseReplace(RhinoObject a, RhinoObject b) { Modified = true; ReplaceRhinoObject?.Invoke(this, new RhinoReplaceObjectEventArgs(this, a, b)); }
        internal void RaiseSelection(RhinoObject o, bool on)
        {
            var e = new RhinoObjectSelectionEventArgs(this, on, new[] { o });
            if (on) SelectObjects?.Invoke(this, e); else DeselectObjects?.Invoke(this, e);
        }
        internal void RaiseDeselectAll(int count) => DeselectAllObjects?.Invoke(this, new RhinoDeselectAllObjectsEventArgs(this, count));
        internal static void RaiseBeginOpen(RhinoDoc d, string path, bool merge) => BeginOpenDocument?.Invoke(d, new DocumentOpenEventArgs(d, path, merge, false));
        internal static void RaiseEndOpen(RhinoDoc d, string path, bool merge) => EndOpenDocument?.Invoke(d, new DocumentOpenEventArgs(d, path, merge, false));
        internal static void RaiseBeginSave(RhinoDoc d, string path) => BeginSaveDocument?.Invoke(d, new DocumentSaveEventArgs(d, path, false));
        internal static void RaiseEndSave(RhinoDoc d, string path) => EndSaveDocument?.Invoke(d, new DocumentSaveEventArgs(d, path, false));
    }
}

namespace Rhino.DocObjects.Tables
{
    public sealed class ObjectTable : IEnumerable<RhinoObject>
    {
        readonly RhinoDoc m_doc;
        internal ObjectTable(RhinoDoc doc) { m_doc = doc; }
        List<RhinoObject> Live => m_doc.m_objects;
        public int Count => Live.Count;
        public RhinoDoc Document => m_doc;

        public IEnumerator<RhinoObject> GetEnumerator() => Live.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        // ---- adding ----
        internal Guid AddObject(GeometryBase geometry, ObjectAttributes attributes, bool copy = true, Guid keepId = default)
        {
            if (geometry == null || !geometry.IsValid) return Guid.Empty;
            // the document keeps surfaces (other than extrusions) as breps of one face, as Rhino does
            if (geometry is Surface srf && !(geometry is Extrusion)) { geometry = Brep.CreateFromSurface(srf); copy = false; }
            var a = attributes?.Duplicate() ?? new ObjectAttributes { LayerIndex = m_doc.m_currentLayer };
            if (m_doc.Layers[a.LayerIndex] == null) a.LayerIndex = m_doc.m_currentLayer;
            var id = keepId != Guid.Empty && FindId(keepId) == null ? keepId : Guid.NewGuid();
            var o = new RhinoObject(m_doc, copy ? geometry.Duplicate() : geometry, a, id);
            Live.Add(o);
            m_doc.RaiseAdd(o);
            return id;
        }

        public Guid Add(GeometryBase geometry) => AddObject(geometry, null);
        public Guid Add(GeometryBase geometry, ObjectAttributes attributes) => AddObject(geometry, attributes);
        public Guid AddBrep(Brep brep) => AddObject(brep, null);
        public Guid AddBrep(Brep brep, ObjectAttributes attributes) => AddObject(brep, attributes);
        public Guid AddCurve(Curve curve) => AddObject(curve, null);
        public Guid AddCurve(Curve curve, ObjectAttributes attributes) => AddObject(curve, attributes);
        public Guid AddLine(Line line) => AddLine(line, null);
        public Guid AddLine(Line line, ObjectAttributes attributes) => line.IsValid ? AddObject(new PolylineCurve(new[] { line.From, line.To }), attributes, false) : Guid.Empty;
        public Guid AddMesh(Mesh mesh) => AddObject(mesh, null);
        public Guid AddMesh(Mesh mesh, ObjectAttributes attributes) => AddObject(mesh, attributes);
        public Guid AddPoint(Point3d point) => AddPoint(point, null);
        public Guid AddPoint(Point3d point, ObjectAttributes attributes) => point.IsValid ? AddObject(new PointGeometry(point), attributes, false) : Guid.Empty;
        public Guid AddSurface(Surface surface) => AddObject(surface, null);
        public Guid AddSurface(Surface surface, ObjectAttributes attributes) => AddObject(surface, attributes);
        public Guid AddTextDot(string text, Point3d location) => AddObject(new TextDot(text, location), null, false);
        public Guid AddTextDot(TextDot dot) => AddObject(dot, null);

        // ---- finding ----
        public RhinoObject Find(Guid id) => FindId(id);
        public RhinoObject Find(uint runtimeSerialNumber) => Live.FirstOrDefault(o => o.RuntimeSerialNumber == runtimeSerialNumber);
        public RhinoObject FindId(Guid id) => id == Guid.Empty ? null : Live.FirstOrDefault(o => o.Id == id);
        public GeometryBase FindGeometry(Guid id) => FindId(id)?.Geometry;

        public IEnumerable<RhinoObject> GetObjectList(ObjectEnumeratorSettings settings)
        {
            settings = settings ?? new ObjectEnumeratorSettings();
            foreach (var o in Live.ToList())
            {
                if (o.IsHidden && !settings.HiddenObjects) continue;
                if (o.IsLocked && !settings.LockedObjects) continue;
                if (!o.IsHidden && !o.IsLocked && !settings.NormalObjects) continue;
                if (settings.LayerIndexFilter >= 0 && o.Attributes.LayerIndex != settings.LayerIndexFilter) continue;
                if (settings.VisibleFilter && (o.IsHidden || !(m_doc.Layers[o.Attributes.LayerIndex]?.IsVisible ?? true))) continue;
                if (settings.SelectedObjectsFilter && !o.m_selected) continue;
                if ((o.ObjectType & settings.ObjectTypeFilter) == 0) continue;
                if (settings.NameFilter != null && !string.Equals(o.Name, settings.NameFilter, StringComparison.OrdinalIgnoreCase)) continue;
                yield return o;
            }
        }
        public IEnumerable<RhinoObject> GetObjectList(ObjectType typeFilter) => GetObjectList(new ObjectEnumeratorSettings { ObjectTypeFilter = typeFilter });

        public IEnumerable<RhinoObject> GetSelectedObjects(bool includeLights, bool includeGrips) => Live.Where(o => o.m_selected).ToList();

        // ---- selection and visibility ----
        public int UnselectAll() => UnselectAll(false);
        public int UnselectAll(bool ignorePersistentSelections)
        {
            int n = 0;
            foreach (var o in Live) if (o.m_selected) { o.m_selected = false; n++; }
            if (n > 0) m_doc.RaiseDeselectAll(n);
            return n;
        }
        public bool Select(Guid objectId) => Select(objectId, true);
        public bool Select(Guid objectId, bool select)
        {
            var o = FindId(objectId); if (o == null) return false;
            return o.Select(select) == (select ? 1 : 0);
        }
        public bool Hide(RhinoObject obj, bool ignoreLayerMode) { if (obj == null || obj.m_hidden) return false; obj.m_hidden = true; obj.m_selected = false; obj.m_attributes.Visible = false; m_doc.Modified = true; return true; }
        public bool Hide(Guid objectId, bool ignoreLayerMode) => Hide(FindId(objectId), ignoreLayerMode);
        public bool Show(RhinoObject obj, bool ignoreLayerMode) { if (obj == null || !obj.m_hidden) return false; obj.m_hidden = false; obj.m_attributes.Visible = true; m_doc.Modified = true; return true; }
        public bool Show(Guid objectId, bool ignoreLayerMode) => Show(FindId(objectId), ignoreLayerMode);
        public bool Lock(RhinoObject obj, bool ignoreLayerMode) { if (obj == null || obj.m_locked) return false; obj.m_locked = true; obj.m_selected = false; m_doc.Modified = true; return true; }
        public bool Unlock(RhinoObject obj, bool ignoreLayerMode) { if (obj == null || !obj.m_locked) return false; obj.m_locked = false; m_doc.Modified = true; return true; }
        public bool Unlock(Guid objectId, bool ignoreLayerMode) => Unlock(FindId(objectId), ignoreLayerMode);

        // ---- deleting, replacing, transforming ----
        public bool Delete(RhinoObject obj, bool quiet)
        {
            if (obj == null || !Live.Contains(obj)) return false;
            Live.Remove(obj); obj.IsDeleted = true; obj.m_selected = false;
            m_doc.RaiseDelete(obj);
            return true;
        }
        public bool Delete(Guid objectId, bool quiet) => Delete(FindId(objectId), quiet);
        public int Delete(IEnumerable<Guid> objectIds, bool quiet) => objectIds.Count(id => Delete(id, quiet));

        internal bool ReplaceGeometry(RhinoObject old, GeometryBase geometry, bool copy = true)
        {
            if (old == null || geometry == null || !Live.Contains(old)) return false;
            if (geometry is Surface srf && !(geometry is Extrusion)) { geometry = Brep.CreateFromSurface(srf); copy = false; }
            var o = new RhinoObject(m_doc, copy ? geometry.Duplicate() : geometry, old.Attributes.Duplicate(), old.Id) { m_hidden = old.m_hidden, m_locked = old.m_locked };
            int i = Live.IndexOf(old); Live[i] = o;
            old.IsDeleted = true;
            m_doc.RaiseReplace(old, o);
            return true;
        }
        public bool Replace(Guid objectId, GeometryBase geometry) => ReplaceGeometry(FindId(objectId), geometry);
        public bool Replace(Guid objectId, Curve curve) => ReplaceGeometry(FindId(objectId), curve);
        public bool Replace(Guid objectId, Brep brep) => ReplaceGeometry(FindId(objectId), brep);
        public bool Replace(Guid objectId, Mesh mesh) => ReplaceGeometry(FindId(objectId), mesh);
        public bool Replace(Guid objectId, Leader leader) => ReplaceGeometry(FindId(objectId), leader);
        public bool Replace(Guid objectId, TextEntity text) => ReplaceGeometry(FindId(objectId), text);
        public bool Replace(Guid objectId, TextDot dot) => ReplaceGeometry(FindId(objectId), dot);

        public Guid Transform(RhinoObject obj, Transform xform, bool deleteOriginal)
        {
            if (obj == null || !Live.Contains(obj)) return Guid.Empty;
            var g = obj.Geometry.Duplicate();
            if (!g.Transform(xform)) return Guid.Empty;
            if (deleteOriginal) return ReplaceGeometry(obj, g, false) ? obj.Id : Guid.Empty;
            return AddObject(g, obj.Attributes, false);
        }
        public Guid Transform(Guid objectId, Transform xform, bool deleteOriginal) => Transform(FindId(objectId), xform, deleteOriginal);

        public bool ModifyAttributes(RhinoObject obj, ObjectAttributes newAttributes, bool quiet)
        {
            if (obj == null || newAttributes == null || !Live.Contains(obj)) return false;
            obj.Attributes = newAttributes;
            obj.m_hidden = !newAttributes.Visible;
            m_doc.Modified = true;
            return true;
        }
        public bool ModifyAttributes(Guid objectId, ObjectAttributes newAttributes, bool quiet) => ModifyAttributes(FindId(objectId), newAttributes, quiet);

        /// <summary>Applies the moved grips: a new object from the grips' locations, replacing the owner when deleteOriginal.</summary>
        public RhinoObject GripUpdate(RhinoObject obj, bool deleteOriginal)
        {
            if (obj == null || obj.m_grips == null || !Live.Contains(obj)) return null;
            var g = obj.GeometryFromGrips();
            if (deleteOriginal)
            {
                if (!ReplaceGeometry(obj, g, false)) return null;
                var updated = FindId(obj.Id);
                // a cage carries its captives along
                if (updated?.Geometry is RhinoStandIn.CageGeometry) RhinoStandIn.Cages.Apply(m_doc, updated);
                return updated;
            }
            var id = AddObject(g, obj.Attributes, false);
            return FindId(id);
        }
    }

    public sealed class LayerTable : IEnumerable<Layer>
    {
        readonly RhinoDoc m_doc;
        internal LayerTable(RhinoDoc doc) { m_doc = doc; }
        public int Count => m_doc.m_layers.Count;
        public Layer this[int index] => index >= 0 && index < m_doc.m_layers.Count ? m_doc.m_layers[index] : null;
        public int CurrentLayerIndex => m_doc.m_currentLayer;
        public Layer CurrentLayer => this[m_doc.m_currentLayer];
        public bool SetCurrentLayerIndex(int layerIndex, bool quiet)
        {
            if (this[layerIndex] == null) return false;
            m_doc.m_currentLayer = layerIndex; return true;
        }
        public IEnumerator<Layer> GetEnumerator() => m_doc.m_layers.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        bool NameTaken(string name, Guid parent, Guid except) =>
            m_doc.m_layers.Any(l => l.Id != except && l.ParentLayerId == parent && string.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase));

        static bool ValidName(string name) => !string.IsNullOrWhiteSpace(name) && !name.Contains(ModelComponent.NamePathSeparator) && name.Trim() == name;

        public int Add(Layer layer)
        {
            if (layer == null || !ValidName(layer.Name) || NameTaken(layer.Name, layer.ParentLayerId, Guid.Empty)) return -1;
            var l = layer.Copy();
            if (l.Id == Guid.Empty || m_doc.m_layers.Any(x => x.Id == l.Id)) l.Id = Guid.NewGuid();
            l.m_doc = m_doc; l.Index = m_doc.m_layers.Count;
            m_doc.m_layers.Add(l); m_doc.Modified = true;
            return l.Index;
        }
        public int Add(string layerName, System.Drawing.Color layerColor) => Add(new Layer { Name = layerName, Color = layerColor });

        public Layer FindId(Guid id) => m_doc.m_layers.FirstOrDefault(l => l.Id == id);
        public Layer FindName(string layerName) => m_doc.m_layers.FirstOrDefault(l => string.Equals(l.Name, layerName, StringComparison.OrdinalIgnoreCase));
        public Layer FindIndex(int index) => this[index];
        public int FindByFullPath(string layerPath, int notFoundReturnValue)
        {
            var l = m_doc.m_layers.FirstOrDefault(x => string.Equals(x.FullPath, layerPath, StringComparison.OrdinalIgnoreCase));
            return l?.Index ?? notFoundReturnValue;
        }

        public bool Modify(Layer newSettings, Guid layerId, bool quiet)
        {
            var l = FindId(layerId);
            if (l == null || newSettings == null || !ValidName(newSettings.Name) || NameTaken(newSettings.Name, newSettings.ParentLayerId, layerId)) return false;
            if (newSettings.ParentLayerId == layerId) return false;
            if (!ReferenceEquals(l, newSettings)) l.CopySettingsFrom(newSettings);
            m_doc.Modified = true;
            return true;
        }
        public bool Modify(Layer newSettings, int layerIndex, bool quiet) => this[layerIndex] != null && Modify(newSettings, this[layerIndex].Id, quiet);

        /// <summary>Copies a layer (under the same parent, with a free name), optionally with its objects and sub-layers.</summary>
        public int[] Duplicate(int layerIndex, bool duplicateObjects, bool duplicateSublayers)
        {
            var src = this[layerIndex]; if (src == null) return null;
            var res = new List<int>();
            int top = DuplicateOne(src, src.ParentLayerId, duplicateObjects, FreeName(src.Name, src.ParentLayerId));
            if (top < 0) return null;
            res.Add(top);
            if (duplicateSublayers) DuplicateChildren(src, this[top].Id, duplicateObjects, res);
            return res.ToArray();
        }

        void DuplicateChildren(Layer src, Guid newParent, bool objects, List<int> res)
        {
            foreach (var child in m_doc.m_layers.Where(l => l.ParentLayerId == src.Id).ToList())
            {
                int i = DuplicateOne(child, newParent, objects, child.Name);
                if (i < 0) continue;
                res.Add(i); DuplicateChildren(child, this[i].Id, objects, res);
            }
        }

        int DuplicateOne(Layer src, Guid parent, bool objects, string name)
        {
            var copy = src.Copy(); copy.Id = Guid.NewGuid(); copy.Name = name; copy.ParentLayerId = parent;
            int i = Add(copy);
            if (i >= 0 && objects)
                foreach (var o in m_doc.m_objects.Where(x => x.Attributes.LayerIndex == src.Index).ToList())
                {
                    var a = o.Attributes.Duplicate(); a.LayerIndex = i;
                    m_doc.Objects.Add(o.Geometry, a);
                }
            return i;
        }

        string FreeName(string name, Guid parent)
        {
            for (int k = 1; ; k++)
            {
                string n = $"{name} ({k:000})";
                if (!NameTaken(n, parent, Guid.Empty)) return n;
            }
        }
    }

    public sealed class GroupTable : IEnumerable<Group>
    {
        readonly RhinoDoc m_doc;
        internal GroupTable(RhinoDoc doc) { m_doc = doc; }
        public int Count => m_doc.m_groups.Count;
        public IEnumerator<Group> GetEnumerator() => m_doc.m_groups.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        public int Add() => Add(null);
        public int Add(string groupName)
        {
            if (groupName != null && FindName(groupName) != null) return -1;
            var g = new Group { Index = m_doc.m_groups.Count };
            g.Name = groupName ?? $"Group{g.Index:00}";
            m_doc.m_groups.Add(g); m_doc.Modified = true;
            return g.Index;
        }
        public int Add(string groupName, IEnumerable<Guid> objectIds)
        {
            int i = Add(groupName);
            if (i >= 0) foreach (var id in objectIds) { var o = m_doc.Objects.FindId(id); if (o != null) o.m_attributes.AddToGroup(i); }
            return i;
        }
        public Group FindIndex(int groupIndex) => groupIndex >= 0 && groupIndex < m_doc.m_groups.Count ? m_doc.m_groups[groupIndex] : null;
        public Group FindName(string groupName) => m_doc.m_groups.FirstOrDefault(g => !g.m_deleted && string.Equals(g.Name, groupName, StringComparison.OrdinalIgnoreCase));
        public string[] GroupNames(bool ignoreDeletedGroups)
        {
            var names = m_doc.m_groups.Where(g => !(ignoreDeletedGroups && g.m_deleted)).Select(g => g.Name).ToArray();
            return names.Length == 0 ? null : names;
        }
        public RhinoObject[] GroupMembers(int groupIndex) => m_doc.m_objects.Where(o => o.Attributes.m_groups.Contains(groupIndex)).ToArray();
    }

    public sealed class InstanceDefinitionTable : IEnumerable<InstanceDefinition>
    {
        readonly RhinoDoc m_doc;
        internal InstanceDefinitionTable(RhinoDoc doc) { m_doc = doc; }
        public int Count => m_doc.m_idefs.Count;
        public InstanceDefinition FindId(Guid id) => m_doc.m_idefs.FirstOrDefault(d => d.Id == id);
        public InstanceDefinition Find(string instanceDefinitionName) => m_doc.m_idefs.FirstOrDefault(d => string.Equals(d.Name, instanceDefinitionName, StringComparison.OrdinalIgnoreCase));
        public int Add(string name, string description, Point3d basePoint, IEnumerable<GeometryBase> geometry, IEnumerable<ObjectAttributes> attributes)
        {
            if (string.IsNullOrWhiteSpace(name) || Find(name) != null) return -1;
            var d = new InstanceDefinition { Name = name, Index = m_doc.m_idefs.Count };
            var g = geometry.ToList(); var a = attributes?.ToList();
            var move = Geometry.Transform.Translation(Point3d.Origin - basePoint);
            for (int i = 0; i < g.Count; i++)
            {
                var x = g[i].Duplicate(); x.Transform(move);
                d.m_objects.Add(new RhinoObject(m_doc, x, a != null && i < a.Count ? a[i].Duplicate() : new ObjectAttributes(), Guid.NewGuid()));
            }
            m_doc.m_idefs.Add(d);
            return d.Index;
        }
        public IEnumerator<InstanceDefinition> GetEnumerator() => m_doc.m_idefs.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class ViewTable : IEnumerable<RhinoView>
    {
        readonly RhinoDoc m_doc;
        readonly RhinoView m_view;
        internal ViewTable(RhinoDoc doc) { m_doc = doc; m_view = new RhinoView(doc); }
        public bool RedrawEnabled { get; set; } = true;
        public RhinoView ActiveView { get => m_view; set { } }
        /// <summary>Redraws the views: every enabled display conduit is asked for its bounding box and draws its foreground.</summary>
        public void Redraw() { if (RedrawEnabled) m_view.Redraw(); }
        public IEnumerator<RhinoView> GetEnumerator() { yield return m_view; }
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

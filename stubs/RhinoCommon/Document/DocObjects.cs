// Stand-in for RhinoCommon (the Rhino API), not Rhino: document objects, attributes, layers, groups, instance definitions.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.Linq;
using Rhino.Geometry;
using Rhino.Runtime;

namespace Rhino.DocObjects
{
    [Flags]
    public enum ObjectType : uint
    {
        None = 0, Point = 1, PointSet = 2, Curve = 4, Surface = 8, Brep = 0x10, Mesh = 0x20, Light = 0x100,
        Annotation = 0x200, InstanceDefinition = 0x800, InstanceReference = 0x1000, TextDot = 0x2000, Grip = 0x4000,
        Detail = 0x8000, Hatch = 0x10000, MorphControl = 0x20000, SubD = 0x40000, BrepLoop = 0x80000,
        PolysrfFilter = 0x200000, EdgeFilter = 0x400000, PolyedgeFilter = 0x800000, MeshVertex = 0x01000000,
        MeshEdge = 0x02000000, MeshFace = 0x04000000, Cage = 0x08000000, Phantom = 0x10000000, ClipPlane = 0x20000000,
        Extrusion = 0x40000000, AnyObject = 0xFFFFFFFF
    }

    public enum ObjectColorSource { ColorFromLayer = 0, ColorFromObject = 1, ColorFromMaterial = 2, ColorFromParent = 3 }

    public abstract class ModelComponent : CommonObject
    {
        public static string NamePathSeparator => "::";
        public virtual Guid Id { get; set; } = Guid.NewGuid();
        public virtual string Name { get; set; } = "";
        public virtual int Index { get; internal set; } = -1;
        internal object MemberwiseCopy() => MemberwiseClone();
    }

    public class ObjectAttributes : CommonObject
    {
        internal NameValueCollection m_user = new NameValueCollection();
        internal List<int> m_groups = new List<int>();

        public ObjectAttributes() { }
        public Guid ObjectId { get; internal set; }
        public string Name { get; set; } = "";
        public int LayerIndex { get; set; }
        public Color ObjectColor { get; set; } = Color.Black;
        public ObjectColorSource ColorSource { get; set; } = ObjectColorSource.ColorFromLayer;
        public bool Visible { get; set; } = true;
        public int MaterialIndex { get; set; } = -1;
        public int UserStringCount => m_user.Count;
        public override bool IsValid => LayerIndex >= 0;

        public ObjectAttributes Duplicate()
        {
            var a = (ObjectAttributes)MemberwiseClone();
            a.m_user = new NameValueCollection(m_user); a.m_groups = new List<int>(m_groups);
            return a;
        }

        public bool SetUserString(string key, string value)
        {
            if (string.IsNullOrEmpty(key)) return false;
            if (value == null) m_user.Remove(key); else m_user[key] = value;
            return true;
        }
        public string GetUserString(string key) => key == null ? null : m_user[key];
        public bool DeleteUserString(string key) { if (key == null || m_user[key] == null) return false; m_user.Remove(key); return true; }
        public void DeleteAllUserStrings() => m_user.Clear();
        public NameValueCollection GetUserStrings() => new NameValueCollection(m_user);

        public void AddToGroup(int groupIndex) { if (groupIndex >= 0 && !m_groups.Contains(groupIndex)) m_groups.Add(groupIndex); }
        public void RemoveFromGroup(int groupIndex) => m_groups.Remove(groupIndex);
        public void RemoveFromAllGroups() => m_groups.Clear();
        public int GroupCount => m_groups.Count;
        public int[] GetGroupList() => m_groups.Count == 0 ? null : m_groups.ToArray();
    }

    public class ObjectEnumeratorSettings
    {
        public ObjectEnumeratorSettings() { }
        public bool NormalObjects { get; set; } = true;
        public bool LockedObjects { get; set; } = true;
        public bool HiddenObjects { get; set; }
        public bool DeletedObjects { get; set; }
        public bool VisibleFilter { get; set; }
        public bool SelectedObjectsFilter { get; set; }
        public int LayerIndexFilter { get; set; } = -1;
        public ObjectType ObjectTypeFilter { get; set; } = ObjectType.AnyObject;
        public string NameFilter { get; set; }
    }

    public class RhinoObject : ModelComponent
    {
        static uint s_nextSerial = 1;
        internal GeometryBase m_geometry;
        internal ObjectAttributes m_attributes;
        internal RhinoDoc m_doc;
        internal bool m_selected, m_hidden, m_locked;
        internal List<GripObject> m_grips;

        internal RhinoObject(RhinoDoc doc, GeometryBase geometry, ObjectAttributes attributes, Guid id)
        {
            m_doc = doc; m_geometry = geometry; m_attributes = attributes ?? new ObjectAttributes();
            base.Id = id; m_attributes.ObjectId = id;
            RuntimeSerialNumber = s_nextSerial++;
            m_hidden = !m_attributes.Visible;
        }

        public static uint NextRuntimeSerialNumber => s_nextSerial;
        public uint RuntimeSerialNumber { get; internal set; }
        public RhinoDoc Document => m_doc;
        /// <summary>As in Rhino, the document's geometry cannot be changed through it: a caller that transforms or edits it works on its own copy.</summary>
        public GeometryBase Geometry => m_geometry?.Duplicate();
        /// <summary>As in Rhino, a brep object of a single face is a surface object.</summary>
        public virtual ObjectType ObjectType => m_geometry is Brep b && b.m_faces.Count == 1 ? ObjectType.Surface : m_geometry?.ObjectType ?? ObjectType.None;
        public override Guid Id { get => base.Id; set { } }
        public override string Name { get => m_attributes.Name; set => m_attributes.Name = value; }
        /// <summary>As in Rhino, a copy: changes reach the document only through ModifyAttributes or the setter.</summary>
        public ObjectAttributes Attributes
        {
            get => m_attributes.Duplicate();
            set { if (value == null) return; m_attributes = value.Duplicate(); m_attributes.ObjectId = Id; }
        }
        public bool IsHidden => m_hidden;
        public bool IsLocked => m_locked;
        public bool IsDeleted { get; internal set; }
        public bool IsSelectable() => !m_hidden && !m_locked && !IsDeleted && LayerIsUsable();
        bool LayerIsUsable()
        {
            var l = m_doc?.Layers[m_attributes.LayerIndex];
            return l == null || (l.IsVisible && !l.IsLocked);
        }
        public override bool IsValid => m_geometry != null && m_geometry.IsValid;

        public int IsSelected(bool checkSubObjects) => m_selected ? 1 : 0;
        public int Select(bool on) => Select(on, true);
        public int Select(bool on, bool syncHighlight)
        {
            if (on && !IsSelectable()) return 0;
            if (m_selected == on) return on ? 1 : 0;
            m_selected = on;
            m_doc?.RaiseSelection(this, on);
            return on ? 1 : 0;
        }

        public GeometryBase DuplicateGeometry() => m_geometry?.Duplicate();

        public bool GripsOn
        {
            get => m_grips != null;
            set
            {
                if (!value) { m_grips = null; return; }
                if (m_grips != null) return;
                var pts = GripPoints(m_geometry);
                if (pts == null) return;
                m_grips = pts.Select((p, i) => new GripObject(this, i, p)).ToList();
            }
        }
        public GripObject[] GetGrips() => m_grips?.ToArray();

        /// <summary>Control points that grips stand on: NURBS control points, polyline vertices, mesh vertices, point locations.</summary>
        internal static List<Point3d> GripPoints(GeometryBase g)
        {
            switch (g)
            {
                case NurbsCurve nc: return nc.m_cv.ToList();
                case PolylineCurve pc: return new List<Point3d>(pc.m_pts);
                case Curve c: return c.ToNurbsCurve()?.m_cv.ToList();
                case Surface s: return s.Nurbs.m_cv.Cast<Point3d>().ToList();
                case Brep b when b.m_faces.Count == 1 && b.m_faces[0].m_trim == null: return b.m_faces[0].m_srf.m_cv.Cast<Point3d>().ToList();
                case Mesh m: return new List<Point3d>(m.m_v);
                case PointCloud pc: return new List<Point3d>(pc.m_points);
                case PointGeometry pg: return new List<Point3d> { pg.Location };
                case TextDot td: return new List<Point3d> { td.Point };
                case RhinoStandIn.CageGeometry cg: return cg.GripPoints();
                default: return null;
            }
        }

        /// <summary>The geometry rebuilt from the grips' current locations.</summary>
        internal GeometryBase GeometryFromGrips()
        {
            var g = m_geometry.Duplicate(); var p = m_grips.Select(x => x.CurrentLocation).ToList();
            switch (g)
            {
                case NurbsCurve nc: for (int i = 0; i < p.Count; i++) nc.m_cv[i] = p[i]; return nc;
                case PolylineCurve pc: for (int i = 0; i < p.Count; i++) pc.m_pts[i] = p[i]; return pc;
                case Curve c: { var n = c.ToNurbsCurve(); for (int i = 0; i < p.Count; i++) n.m_cv[i] = p[i]; return n; }
                case Surface s: { var n = s.Nurbs; int nv = n.CvCountV; for (int i = 0; i < p.Count; i++) n.m_cv[i / nv, i % nv] = p[i]; return g; }
                case Brep b: { var n = b.m_faces[0].m_srf; int nv = n.CvCountV; for (int i = 0; i < p.Count; i++) n.m_cv[i / nv, i % nv] = p[i]; return b; }
                case Mesh m: for (int i = 0; i < p.Count; i++) m.m_v[i] = p[i]; return m;
                case PointCloud pc: for (int i = 0; i < p.Count; i++) pc.m_points[i] = p[i]; return pc;
                case PointGeometry pg: pg.Location = p[0]; return pg;
                case TextDot td: td.Point = p[0]; return td;
                case RhinoStandIn.CageGeometry cg: return cg.WithGrips(p);
                default: return g;
            }
        }

        internal RhinoObject CloneForUndo()
        {
            var o = (RhinoObject)MemberwiseClone();
            o.m_geometry = m_geometry?.Duplicate(); o.m_attributes = m_attributes.Duplicate(); o.m_grips = null;
            return o;
        }
    }

    public class GripObject : RhinoObject
    {
        readonly Point3d m_original;
        internal GripObject(RhinoObject owner, int index, Point3d location)
            : base(null, new PointGeometry(location), new ObjectAttributes(), Guid.NewGuid())
        { OwnerObject = owner; Index = index; m_original = location; }
        public RhinoObject OwnerObject { get; }
        public override ObjectType ObjectType => ObjectType.Grip;
        public Point3d OriginalLocation => m_original;
        public Point3d CurrentLocation
        {
            get => ((PointGeometry)m_geometry).Location;
            set => ((PointGeometry)m_geometry).Location = value;
        }
        public bool Moved => CurrentLocation != m_original;
    }

    public class ObjRef : IDisposable
    {
        readonly RhinoObject m_obj;
        internal ObjRef(RhinoObject obj) { m_obj = obj; }
        public Guid ObjectId => m_obj?.Id ?? Guid.Empty;
        public RhinoObject Object() => m_obj;
        public GeometryBase Geometry() => m_obj?.Geometry;
        public Curve Curve() => m_obj?.Geometry as Curve;
        public Brep Brep() => m_obj?.Geometry as Brep ?? (m_obj?.Geometry as Surface)?.ToBrep();
        public Surface Surface() => m_obj?.Geometry as Surface;
        public Mesh Mesh() => m_obj?.Geometry as Mesh;
        public void Dispose() { }
    }

    public class Layer : ModelComponent
    {
        internal RhinoDoc m_doc;
        public Layer() { }
        public override string Name { get; set; } = "";
        public Guid ParentLayerId { get; set; }
        public Color Color { get; set; } = Color.Black;
        public bool IsVisible { get; set; } = true;
        public bool IsLocked { get; set; }
        public bool IsExpanded { get; set; } = true;
        public int LinetypeIndex { get; set; } = -1;
        public int RenderMaterialIndex { get; set; } = -1;
        public override bool IsValid => !string.IsNullOrWhiteSpace(Name);

        public static Layer GetDefaultLayerProperties() => new Layer();

        public string FullPath
        {
            get
            {
                var names = new List<string> { Name }; var seen = new HashSet<Guid> { Id };
                var parent = ParentLayerId;
                while (parent != Guid.Empty && m_doc != null && seen.Add(parent))
                {
                    var p = m_doc.Layers.FindId(parent);
                    if (p == null) break;
                    names.Insert(0, p.Name); parent = p.ParentLayerId;
                }
                return string.Join(NamePathSeparator, names);
            }
        }

        public Layer[] GetChildren()
        {
            if (m_doc == null) return null;
            var c = m_doc.Layers.Where(l => l.ParentLayerId == Id).ToArray();
            return c.Length == 0 ? null : c;
        }
        public bool IsChildOf(Layer otherLayer) => otherLayer != null && ParentLayerId == otherLayer.Id;

        internal Layer Copy()
        {
            var l = (Layer)MemberwiseClone(); return l;
        }
        internal void CopySettingsFrom(Layer other)
        {
            Name = other.Name; ParentLayerId = other.ParentLayerId; Color = other.Color; IsVisible = other.IsVisible; IsLocked = other.IsLocked;
            IsExpanded = other.IsExpanded; LinetypeIndex = other.LinetypeIndex; RenderMaterialIndex = other.RenderMaterialIndex;
        }
    }

    public class Group : ModelComponent
    {
        internal Group() { }
        internal bool m_deleted;
        public bool IsDeleted => m_deleted;
    }

    public class InstanceDefinition : ModelComponent
    {
        internal List<RhinoObject> m_objects = new List<RhinoObject>();
        internal InstanceDefinition() { }
        public RhinoObject[] GetObjects() => m_objects.ToArray();
        public int ObjectCount => m_objects.Count;
    }

    public class RhinoObjectEventArgs : EventArgs
    {
        internal RhinoObjectEventArgs(RhinoObject obj) { TheObject = obj; }
        public Guid ObjectId => TheObject?.Id ?? Guid.Empty;
        public RhinoObject TheObject { get; }
    }

    public class RhinoObjectSelectionEventArgs : EventArgs
    {
        internal RhinoObjectSelectionEventArgs(RhinoDoc doc, bool selected, RhinoObject[] objects) { Document = doc; Selected = selected; RhinoObjects = objects; }
        public RhinoDoc Document { get; }
        public bool Selected { get; }
        public RhinoObject[] RhinoObjects { get; }
    }

    public class RhinoDeselectAllObjectsEventArgs : EventArgs
    {
        internal RhinoDeselectAllObjectsEventArgs(RhinoDoc doc, int count) { Document = doc; ObjectCount = count; }
        public RhinoDoc Document { get; }
        public int ObjectCount { get; }
        public bool ScriptActive => false;
    }

    public class RhinoReplaceObjectEventArgs : EventArgs
    {
        internal RhinoReplaceObjectEventArgs(RhinoDoc doc, RhinoObject oldObj, RhinoObject newObj) { Document = doc; OldRhinoObject = oldObj; NewRhinoObject = newObj; }
        public RhinoDoc Document { get; }
        public Guid ObjectId => NewRhinoObject?.Id ?? Guid.Empty;
        public RhinoObject OldRhinoObject { get; }
        public RhinoObject NewRhinoObject { get; }
    }
}

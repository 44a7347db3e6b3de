// Stand-in for AutoCAD's .NET API (helpers of the in-memory database: object state copy, OCS, DXF names): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace AcStandIn.Internals
{
    // Deep copy of an object's own state: lists, dictionaries and geometry objects are copied; references to
    // databases and database objects, and [NonSerialized] (transient) fields, are not.
    internal static class StateCopy
    {
        private static readonly MethodInfo MemberwiseCloneMethod =
            typeof(object).GetMethod("MemberwiseClone", BindingFlags.Instance | BindingFlags.NonPublic);

        private static readonly Dictionary<Type, List<FieldInfo>> FieldCache = new Dictionary<Type, List<FieldInfo>>();

        internal static List<FieldInfo> StateFields(Type t)
        {
            lock (FieldCache)
            {
                if (FieldCache.TryGetValue(t, out var list)) return list;
                list = new List<FieldInfo>();
                for (var x = t; x != null && x != typeof(object); x = x.BaseType)
                    foreach (var f in x.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                        if (!f.IsNotSerialized && !typeof(Delegate).IsAssignableFrom(f.FieldType)) list.Add(f);
                FieldCache[t] = list;
                return list;
            }
        }

        private static bool Shared(object v) =>
            v is DBObject || v is Database || v is DbStore || v is Delegate || v is Type || v is Autodesk.AutoCAD.Colors.Color || v is Autodesk.AutoCAD.Runtime.RXClass;

        internal static object CopyValue(object v)
        {
            if (v == null) return null;
            var t = v.GetType();
            if (t.IsPrimitive || t.IsEnum || v is string || Shared(v)) return v;
            if (t.IsValueType) return v;
            if (v is Array a)
            {
                var r = (Array)a.Clone();
                for (int i = 0; i < r.Length; i++) r.SetValue(CopyValue(r.GetValue(i)), i);
                return r;
            }
            if (t.IsGenericType && v is IList list)
            {
                var r = (IList)Activator.CreateInstance(t);
                foreach (var e in list) r.Add(CopyValue(e));
                return r;
            }
            if (t.IsGenericType && v is IDictionary dict)
            {
                var r = (IDictionary)Activator.CreateInstance(t, dict is IDictionary<string, ObjectId> || IsStringKeyed(t) ? new object[] { StringComparer.OrdinalIgnoreCase } : new object[0]);
                foreach (DictionaryEntry e in dict) r[e.Key] = CopyValue(e.Value);
                return r;
            }
            var copy = MemberwiseCloneMethod.Invoke(v, null);
            foreach (var f in StateFields(t)) f.SetValue(copy, CopyValue(f.GetValue(v)));
            foreach (var f in TransientFields(t)) f.SetValue(copy, f.FieldType.IsValueType ? Activator.CreateInstance(f.FieldType) : null);
            return copy;
        }

        private static bool IsStringKeyed(Type t) => t.GetGenericArguments()[0] == typeof(string);

        private static IEnumerable<FieldInfo> TransientFields(Type t)
        {
            for (var x = t; x != null && x != typeof(object); x = x.BaseType)
                foreach (var f in x.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                    if (f.IsNotSerialized) yield return f;
        }

        // Copy of an RXObject (Clone): a database object loses its identity (not database-resident).
        internal static object CloneObject(object source)
        {
            var copy = MemberwiseCloneMethod.Invoke(source, null);
            foreach (var f in StateFields(source.GetType())) f.SetValue(copy, CopyValue(f.GetValue(source)));
            foreach (var f in TransientFields(source.GetType())) f.SetValue(copy, f.FieldType.IsValueType ? Activator.CreateInstance(f.FieldType) : null);
            if (copy is DBObject o) o.ResetIdentity();
            return copy;
        }

        // Snapshot of a database object's state, to undo a transaction's changes.
        internal static object[] Snapshot(DBObject obj)
        {
            var fields = StateFields(obj.GetType());
            var r = new object[fields.Count];
            for (int i = 0; i < r.Length; i++) r[i] = CopyValue(fields[i].GetValue(obj));
            return r;
        }

        internal static void Restore(DBObject obj, object[] snapshot)
        {
            var fields = StateFields(obj.GetType());
            for (int i = 0; i < snapshot.Length; i++) fields[i].SetValue(obj, snapshot[i]);
        }
    }

    // Arbitrary-axis algorithm (the OCS X axis of a normal).
    internal static class Ocs
    {
        internal static Vector3d XAxis(Vector3d normal)
        {
            var n = normal.GetNormal();
            if (Math.Abs(n.X) < 1.0 / 64 && Math.Abs(n.Y) < 1.0 / 64) return Vector3d.YAxis.CrossProduct(n).GetNormal();
            return Vector3d.ZAxis.CrossProduct(n).GetNormal();
        }
    }

    // DXF entity names, as used by selection filters (group 0).
    internal static class DxfNames
    {
        internal static string Of(Type t)
        {
            for (var x = t; x != null; x = x.BaseType)
            {
                switch (x.Name)
                {
                    case "Line": return "LINE";
                    case "Polyline": return "LWPOLYLINE";
                    case "Polyline2d": return "POLYLINE";
                    case "Polyline3d": return "POLYLINE";
                    case "Arc": return "ARC";
                    case "Circle": return "CIRCLE";
                    case "Ellipse": return "ELLIPSE";
                    case "Ray": return "RAY";
                    case "DBText": return t.Name == "AttributeDefinition" ? "ATTDEF" : "TEXT";
                    case "MText": return "MTEXT";
                    case "BlockReference": return "INSERT";
                    case "Dimension": return "DIMENSION";
                    case "Hatch": return "HATCH";
                    case "Region": return "REGION";
                    case "Wipeout": return "WIPEOUT";
                    case "MLeader": return "MULTILEADER";
                    case "BlockTableRecord": return "BLOCK_RECORD";
                    case "LayerTableRecord": return "LAYER";
                    case "DBDictionary": return "DICTIONARY";
                    case "Layout": return "LAYOUT";
                }
            }
            return t.Name.ToUpperInvariant();
        }
    }
}

// Stand-in for RhinoCommon (the Rhino API), not Rhino: Rhino.Collections (generic list, point list, archivable dictionary).
using System;
using System.Collections;
using System.Collections.Generic;
using Rhino.Geometry;

namespace Rhino.Collections
{
    public class RhinoList<T> : IList<T>, IReadOnlyList<T>
    {
        readonly List<T> m_items;
        public RhinoList() { m_items = new List<T>(); }
        public RhinoList(int initialCapacity) { m_items = new List<T>(Math.Max(0, initialCapacity)); }
        public RhinoList(IEnumerable<T> collection) { m_items = collection == null ? new List<T>() : new List<T>(collection); }

        public int Count => m_items.Count;
        public int Capacity { get => m_items.Capacity; set => m_items.Capacity = value; }
        public T this[int index] { get => m_items[index]; set => m_items[index] = value; }
        public T First => m_items.Count > 0 ? m_items[0] : default(T);
        public T Last => m_items.Count > 0 ? m_items[m_items.Count - 1] : default(T);
        bool ICollection<T>.IsReadOnly => false;

        public void Add(T item) => m_items.Add(item);
        public void AddRange(IEnumerable<T> collection) => m_items.AddRange(collection);
        public void Insert(int index, T item) => m_items.Insert(index, item);
        public bool Remove(T item) => m_items.Remove(item);
        public void RemoveAt(int index) => m_items.RemoveAt(index);
        public void RemoveRange(int index, int count) => m_items.RemoveRange(index, count);
        public void Clear() => m_items.Clear();
        public bool Contains(T item) => m_items.Contains(item);
        public int IndexOf(T item) => m_items.IndexOf(item);
        public void Reverse() => m_items.Reverse();
        public T[] ToArray() => m_items.ToArray();
        public void CopyTo(T[] array, int arrayIndex) => m_items.CopyTo(array, arrayIndex);
        public IEnumerator<T> GetEnumerator() => m_items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => m_items.GetEnumerator();
    }

    public class Point3dList : RhinoList<Point3d>
    {
        public Point3dList() { }
        public Point3dList(int initialCapacity) : base(initialCapacity) { }
        public Point3dList(IEnumerable<Point3d> collection) : base(collection) { }
        public void Add(double x, double y, double z) => Add(new Point3d(x, y, z));
        public BoundingBox BoundingBox => new BoundingBox(this);
        public void Transform(Transform xform) { for (int i = 0; i < Count; i++) this[i] = xform * this[i]; }
        public int ClosestIndex(Point3d testPoint)
        {
            int best = -1; double bd = double.MaxValue;
            for (int i = 0; i < Count; i++) { double d = this[i].DistanceToSquared(testPoint); if (d < bd) { bd = d; best = i; } }
            return best;
        }
    }

    /// <summary>String-keyed dictionary of values that the stand-in's archive format can write and read.</summary>
    public class ArchivableDictionary : IDictionary<string, object>, ICloneable
    {
        readonly Dictionary<string, object> m_items = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public ArchivableDictionary() { }
        public ArchivableDictionary(int version, string name) { Version = version; Name = name; }

        public int Version { get; set; } = 1;
        public string Name { get; set; } = "";
        public int Count => m_items.Count;
        public ICollection<string> Keys => m_items.Keys;
        public ICollection<object> Values => m_items.Values;
        bool ICollection<KeyValuePair<string, object>>.IsReadOnly => false;
        public object this[string key] { get => m_items.TryGetValue(key, out var v) ? v : null; set => Set(key, value); }

        public void Clear() => m_items.Clear();
        public bool ContainsKey(string key) => m_items.ContainsKey(key);
        public bool Remove(string key) => m_items.Remove(key);
        public bool TryGetValue(string key, out object value) => m_items.TryGetValue(key, out value);
        public void Add(string key, object value) => Set(key, value);

        public bool Set(string key, object value)
        {
            if (key == null) return false;
            if (value != null && !RhinoStandIn.ArchiveFormat.CanWrite(value)) throw new NotSupportedException("Cannot archive a value of type " + value.GetType().Name);
            m_items[key] = value;
            return true;
        }
        public string GetString(string key) => this[key] as string;
        public string GetString(string key, string defaultValue) => this[key] as string ?? defaultValue;
        public int GetInteger(string key) => Convert.ToInt32(this[key]);
        public int GetInteger(string key, int defaultValue) => ContainsKey(key) ? Convert.ToInt32(this[key]) : defaultValue;
        public double GetDouble(string key) => Convert.ToDouble(this[key]);
        public double GetDouble(string key, double defaultValue) => ContainsKey(key) ? Convert.ToDouble(this[key]) : defaultValue;
        public bool GetBool(string key) => Convert.ToBoolean(this[key]);
        public bool GetBool(string key, bool defaultValue) => ContainsKey(key) ? Convert.ToBoolean(this[key]) : defaultValue;
        public Guid GetGuid(string key) => (Guid)this[key];
        public ArchivableDictionary GetDictionary(string key) => this[key] as ArchivableDictionary;

        public object Clone()
        {
            var d = new ArchivableDictionary(Version, Name);
            foreach (var kv in m_items) d.m_items[kv.Key] = kv.Value is ArchivableDictionary ad ? ad.Clone() : kv.Value;
            return d;
        }

        void ICollection<KeyValuePair<string, object>>.Add(KeyValuePair<string, object> item) => Set(item.Key, item.Value);
        bool ICollection<KeyValuePair<string, object>>.Contains(KeyValuePair<string, object> item) => ((ICollection<KeyValuePair<string, object>>)m_items).Contains(item);
        void ICollection<KeyValuePair<string, object>>.CopyTo(KeyValuePair<string, object>[] array, int arrayIndex) => ((ICollection<KeyValuePair<string, object>>)m_items).CopyTo(array, arrayIndex);
        bool ICollection<KeyValuePair<string, object>>.Remove(KeyValuePair<string, object> item) => ((ICollection<KeyValuePair<string, object>>)m_items).Remove(item);
        public IEnumerator<KeyValuePair<string, object>> GetEnumerator() => m_items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => m_items.GetEnumerator();
    }
}

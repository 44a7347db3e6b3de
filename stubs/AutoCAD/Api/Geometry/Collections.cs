// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry collections): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

namespace AcStandIn.Internals
{
    // Common body of the typed collections: an ordered list with the AutoCAD collection members.
    [Serializable]
    public abstract class TypedList<T> : DisposableWrapper, IList, IEnumerable<T>
    {
        internal readonly List<T> Items = new List<T>();

        protected TypedList() { }
        protected TypedList(IEnumerable<T> values) { if (values != null) Items.AddRange(values); }

        public int Count => Items.Count;
        public T this[int index] { get => Items[index]; set => Items[index] = value; }
        public int Add(T value) { Items.Add(value); return Items.Count - 1; }
        public void AddRange(IEnumerable<T> values) => Items.AddRange(values);
        public void Insert(int index, T value) => Items.Insert(index, value);
        public void Remove(T value) => Items.Remove(value);
        public void RemoveAt(int index) => Items.RemoveAt(index);
        public void Clear() => Items.Clear();
        public bool Contains(T value) => Items.Contains(value);
        public int IndexOf(T value) => Items.IndexOf(value);
        public void CopyTo(T[] array, int index) => Items.CopyTo(array, index);
        public T[] ToArray() => Items.ToArray();
        public List<T>.Enumerator GetEnumerator() => Items.GetEnumerator();

        IEnumerator<T> IEnumerable<T>.GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => Items.GetEnumerator();
        object IList.this[int index] { get => Items[index]; set => Items[index] = (T)value; }
        int IList.Add(object value) => Add((T)value);
        bool IList.Contains(object value) => value is T t && Items.Contains(t);
        int IList.IndexOf(object value) => value is T t ? Items.IndexOf(t) : -1;
        void IList.Insert(int index, object value) => Items.Insert(index, (T)value);
        void IList.Remove(object value) { if (value is T t) Items.Remove(t); }
        bool IList.IsFixedSize => false;
        bool IList.IsReadOnly => false;
        void ICollection.CopyTo(Array array, int index) => ((ICollection)Items).CopyTo(array, index);
        bool ICollection.IsSynchronized => false;
        object ICollection.SyncRoot => this;
    }
}

namespace Autodesk.AutoCAD.Geometry
{
    [Serializable]
    public class Point3dCollection : AcStandIn.Internals.TypedList<Point3d>
    {
        public Point3dCollection() { }
        public Point3dCollection(Point3d[] values) : base(values) { }
    }

    [Serializable]
    public class Point2dCollection : AcStandIn.Internals.TypedList<Point2d>
    {
        public Point2dCollection() { }
        public Point2dCollection(int capacity) { }
        public Point2dCollection(Point2d[] values) : base(values) { }
    }

    [Serializable]
    public class DoubleCollection : AcStandIn.Internals.TypedList<double>
    {
        public DoubleCollection() { }
        public DoubleCollection(int capacity) { }
        public DoubleCollection(double[] values) : base(values) { }
    }

    [Serializable]
    public class IntegerCollection : AcStandIn.Internals.TypedList<int>
    {
        public IntegerCollection() { }
        public IntegerCollection(int[] values) : base(values) { }
    }

    [Serializable]
    public class Curve2dCollection : AcStandIn.Internals.TypedList<Curve2d>
    {
        public Curve2dCollection() { }
        public Curve2dCollection(Curve2d[] values) : base(values) { }
    }
}

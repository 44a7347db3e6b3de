// Stand-in for the AutoCAD .NET API (selection sets and filters), not AutoCAD.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.EditorInput
{
    public enum SelectionMethod
    {
        NonGraphical = 0,
        PickPoint = 1,
        Window = 2,
        Crossing = 3,
    }

    public class SelectedObject
    {
        public SelectedObject(ObjectId id, SelectionMethod method, System.IntPtr gsMarker)
        {
            ObjectId = id;
            SelectionMethod = method;
        }

        public ObjectId ObjectId { get; }
        public SelectionMethod SelectionMethod { get; }
    }

    public class SelectionSet : IEnumerable<SelectedObject>
    {
        private readonly List<SelectedObject> _items;

        internal SelectionSet(IEnumerable<ObjectId> ids, SelectionMethod method = SelectionMethod.NonGraphical)
        {
            _items = ids.Select(id => new SelectedObject(id, method, System.IntPtr.Zero)).ToList();
        }

        public int Count => _items.Count;

        public SelectedObject this[int index] => _items[index];

        public ObjectId[] GetObjectIds() => _items.Select(o => o.ObjectId).ToArray();

        public static SelectionSet FromObjectIds(ObjectId[] ids) => new SelectionSet(ids ?? new ObjectId[0]);

        public IEnumerator<SelectedObject> GetEnumerator() => _items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class SelectionFilter
    {
        private readonly TypedValue[] _values;

        public SelectionFilter(TypedValue[] value) { _values = value ?? new TypedValue[0]; }

        public TypedValue[] GetFilter() => (TypedValue[])_values.Clone();
    }
}

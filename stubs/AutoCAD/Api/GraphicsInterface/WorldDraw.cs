// Stand-in for the AutoCAD .NET API (world drawing for jigs, transient graphics), not AutoCAD: nothing is shown;
// what is drawn is kept, so the host can tell what a jig drew.
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.GraphicsInterface
{
    /// <summary>The geometry sink of a <see cref="WorldDraw"/>: records each drawable with the model transform in force.</summary>
    public class WorldGeometry : RXObject
    {
        private readonly Stack<Matrix3d> _transforms = new Stack<Matrix3d>();

        internal WorldGeometry() { }

        internal List<Drawable> Drawn { get; } = new List<Drawable>();

        public Matrix3d ModelToWorldTransform => _transforms.Count == 0 ? Matrix3d.Identity : _transforms.Peek();

        public bool Draw(Drawable value)
        {
            if (value != null) Drawn.Add(value);
            return true;
        }

        public bool PushModelTransform(Matrix3d matrix)
        {
            _transforms.Push(_transforms.Count == 0 ? matrix : _transforms.Peek() * matrix);
            return true;
        }

        public bool PopModelTransform()
        {
            if (_transforms.Count > 0) _transforms.Pop();
            return true;
        }
    }

    public class WorldDraw : RXObject
    {
        internal WorldDraw() { Geometry = new WorldGeometry(); }

        public WorldGeometry Geometry { get; }
    }

    public enum TransientDrawingMode
    {
        DirectShortTerm = 0,
        Highlight = 1,
        DirectTopmost = 2,
        Main = 3,
        Contrast = 4,
        Subcontrast = 5,
    }

    /// <summary>Keeps the transient drawables that are added until they are erased.</summary>
    public class TransientManager : RXObject
    {
        private static readonly TransientManager _current = new TransientManager();
        private readonly List<Drawable> _transients = new List<Drawable>();

        private TransientManager() { }

        public static TransientManager CurrentTransientManager => _current;

        public bool AddTransient(Drawable drawable, TransientDrawingMode mode, int subDrawingMode, IntegerCollection viewportNumbers)
        {
            if (drawable == null || _transients.Contains(drawable)) return false;
            _transients.Add(drawable);
            return true;
        }

        public bool EraseTransient(Drawable drawable, IntegerCollection viewportNumbers) => _transients.Remove(drawable);
    }
}

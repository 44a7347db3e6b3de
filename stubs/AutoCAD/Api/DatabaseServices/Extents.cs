// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices Extents3d/Extents2d): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    [Serializable]
    public struct Extents3d : IEquatable<Extents3d>
    {
        private Point3d _min, _max;

        public Extents3d(Point3d min, Point3d max) { _min = min; _max = max; }

        public Point3d MinPoint => _min;
        public Point3d MaxPoint => _max;

        public void AddPoint(Point3d point)
        {
            _min = new Point3d(Math.Min(_min.X, point.X), Math.Min(_min.Y, point.Y), Math.Min(_min.Z, point.Z));
            _max = new Point3d(Math.Max(_max.X, point.X), Math.Max(_max.Y, point.Y), Math.Max(_max.Z, point.Z));
        }

        public void AddExtents(Extents3d src)
        {
            AddPoint(src._min);
            AddPoint(src._max);
        }

        public void Set(Point3d min, Point3d max) { _min = min; _max = max; }

        public void ExpandBy(Vector3d vector)
        {
            AddPoint(_min + vector);
            AddPoint(_max + vector);
        }

        public void TransformBy(Matrix3d mat)
        {
            bool first = true;
            Extents3d r = default;
            for (int i = 0; i < 8; i++)
            {
                var p = new Point3d((i & 1) == 0 ? _min.X : _max.X, (i & 2) == 0 ? _min.Y : _max.Y, (i & 4) == 0 ? _min.Z : _max.Z).TransformBy(mat);
                if (first) { r = new Extents3d(p, p); first = false; }
                else r.AddPoint(p);
            }
            this = r;
        }

        public bool IsEqualTo(Extents3d other) => IsEqualTo(other, Tolerance.Global);
        public bool IsEqualTo(Extents3d other, Tolerance tolerance) => _min.IsEqualTo(other._min, tolerance) && _max.IsEqualTo(other._max, tolerance);

        public bool Equals(Extents3d other) => _min.Equals(other._min) && _max.Equals(other._max);
        public override bool Equals(object obj) => obj is Extents3d e && Equals(e);
        public override int GetHashCode() => _min.GetHashCode() ^ (_max.GetHashCode() * 31);
        public static bool operator ==(Extents3d a, Extents3d b) => a.Equals(b);
        public static bool operator !=(Extents3d a, Extents3d b) => !a.Equals(b);
        public override string ToString() => "(" + _min + "," + _max + ")";
    }

    [Serializable]
    public struct Extents2d : IEquatable<Extents2d>
    {
        private Point2d _min, _max;

        public Extents2d(double minX, double minY, double maxX, double maxY) { _min = new Point2d(minX, minY); _max = new Point2d(maxX, maxY); }
        public Extents2d(Point2d min, Point2d max) { _min = min; _max = max; }

        public Point2d MinPoint => _min;
        public Point2d MaxPoint => _max;

        public void AddPoint(Point2d point)
        {
            _min = new Point2d(Math.Min(_min.X, point.X), Math.Min(_min.Y, point.Y));
            _max = new Point2d(Math.Max(_max.X, point.X), Math.Max(_max.Y, point.Y));
        }

        public bool Equals(Extents2d other) => _min.Equals(other._min) && _max.Equals(other._max);
        public override bool Equals(object obj) => obj is Extents2d e && Equals(e);
        public override int GetHashCode() => _min.GetHashCode() ^ (_max.GetHashCode() * 31);
        public override string ToString() => "(" + _min + "," + _max + ")";
    }
}

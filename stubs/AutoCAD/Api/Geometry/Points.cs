// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry points, vectors, tolerance): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Globalization;

namespace Autodesk.AutoCAD.Geometry
{
    [Serializable]
    public struct Tolerance
    {
        private readonly double _equalVector;
        private readonly double _equalPoint;

        public Tolerance(double equalVector, double equalPoint) { _equalVector = equalVector; _equalPoint = equalPoint; }

        public double EqualVector => _equalVector;
        public double EqualPoint => _equalPoint;

        public static Tolerance Global { get; set; } = new Tolerance(1e-12, 1e-10);

        public override string ToString() => "(" + _equalVector.ToString(CultureInfo.InvariantCulture) + "," + _equalPoint.ToString(CultureInfo.InvariantCulture) + ")";
    }

    [Serializable]
    public struct Point3d : IEquatable<Point3d>, IFormattable
    {
        private readonly double _x, _y, _z;

        public Point3d(double x, double y, double z) { _x = x; _y = y; _z = z; }
        public Point3d(double[] xyz) { _x = xyz[0]; _y = xyz[1]; _z = xyz.Length > 2 ? xyz[2] : 0; }

        public double X => _x;
        public double Y => _y;
        public double Z => _z;
        public double this[int i] => i == 0 ? _x : i == 1 ? _y : _z;

        public static Point3d Origin => new Point3d(0, 0, 0);

        public Point3d Add(Vector3d value) => this + value;
        public Point3d Subtract(Vector3d value) => this - value;
        public Point3d MultiplyBy(double value) => new Point3d(_x * value, _y * value, _z * value);
        public Point3d DivideBy(double value) => new Point3d(_x / value, _y / value, _z / value);
        public Point3d TransformBy(Matrix3d leftSide) => leftSide.Apply(this);
        public Vector3d GetAsVector() => new Vector3d(_x, _y, _z);
        public Vector3d GetVectorTo(Point3d point) => new Vector3d(point._x - _x, point._y - _y, point._z - _z);
        public double DistanceTo(Point3d point) => GetVectorTo(point).Length;
        public Point2d Convert2d(PlanarEntity plane) { var p = plane.ToLocal(this); return new Point2d(p.X, p.Y); }
        public Point3d RotateBy(double angle, Vector3d vector, Point3d centerPoint) => TransformBy(Matrix3d.Rotation(angle, vector, centerPoint));
        public double[] ToArray() => new[] { _x, _y, _z };

        public bool IsEqualTo(Point3d a) => IsEqualTo(a, Tolerance.Global);
        public bool IsEqualTo(Point3d a, Tolerance tolerance) => DistanceTo(a) <= tolerance.EqualPoint;

        public static Point3d operator +(Point3d p, Vector3d v) => new Point3d(p._x + v.X, p._y + v.Y, p._z + v.Z);
        public static Point3d operator -(Point3d p, Vector3d v) => new Point3d(p._x - v.X, p._y - v.Y, p._z - v.Z);
        public static Vector3d operator -(Point3d a, Point3d b) => new Vector3d(a._x - b._x, a._y - b._y, a._z - b._z);
        public static Point3d operator *(double s, Point3d p) => p.MultiplyBy(s);
        public static Point3d operator *(Point3d p, double s) => p.MultiplyBy(s);
        public static Point3d operator *(Matrix3d m, Point3d p) => m.Apply(p);
        public static Point3d operator /(Point3d p, double s) => p.DivideBy(s);
        public static bool operator ==(Point3d a, Point3d b) => a.IsEqualTo(b);
        public static bool operator !=(Point3d a, Point3d b) => !a.IsEqualTo(b);

        public bool Equals(Point3d other) => _x == other._x && _y == other._y && _z == other._z;
        public override bool Equals(object obj) => obj is Point3d p && Equals(p);
        public override int GetHashCode() => _x.GetHashCode() ^ (_y.GetHashCode() * 397) ^ (_z.GetHashCode() * 7919);
        public override string ToString() => ToString(null, CultureInfo.InvariantCulture);
        public string ToString(IFormatProvider provider) => ToString(null, provider);
        public string ToString(string format, IFormatProvider provider) =>
            "(" + _x.ToString(format, provider) + "," + _y.ToString(format, provider) + "," + _z.ToString(format, provider) + ")";
    }

    [Serializable]
    public struct Point2d : IEquatable<Point2d>, IFormattable
    {
        private readonly double _x, _y;

        public Point2d(double x, double y) { _x = x; _y = y; }
        public Point2d(double[] xy) { _x = xy[0]; _y = xy[1]; }

        public double X => _x;
        public double Y => _y;
        public double this[int i] => i == 0 ? _x : _y;

        public static Point2d Origin => new Point2d(0, 0);

        public double GetDistanceTo(Point2d point) => Math.Sqrt((point._x - _x) * (point._x - _x) + (point._y - _y) * (point._y - _y));
        public Vector2d GetVectorTo(Point2d point) => new Vector2d(point._x - _x, point._y - _y);
        public Vector2d GetAsVector() => new Vector2d(_x, _y);
        public Point2d Add(Vector2d v) => this + v;
        public Point2d Subtract(Vector2d v) => this - v;
        public Point2d MultiplyBy(double s) => new Point2d(_x * s, _y * s);
        public Point2d DivideBy(double s) => new Point2d(_x / s, _y / s);
        public Point3d Convert3d() => new Point3d(_x, _y, 0);
        public bool IsEqualTo(Point2d a) => IsEqualTo(a, Tolerance.Global);
        public bool IsEqualTo(Point2d a, Tolerance tolerance) => GetDistanceTo(a) <= tolerance.EqualPoint;
        public double[] ToArray() => new[] { _x, _y };

        public static Point2d operator +(Point2d p, Vector2d v) => new Point2d(p._x + v.X, p._y + v.Y);
        public static Point2d operator -(Point2d p, Vector2d v) => new Point2d(p._x - v.X, p._y - v.Y);
        public static Vector2d operator -(Point2d a, Point2d b) => new Vector2d(a._x - b._x, a._y - b._y);
        public static Point2d operator *(double s, Point2d p) => p.MultiplyBy(s);
        public static Point2d operator *(Point2d p, double s) => p.MultiplyBy(s);
        public static Point2d operator /(Point2d p, double s) => p.DivideBy(s);
        public static bool operator ==(Point2d a, Point2d b) => a.IsEqualTo(b);
        public static bool operator !=(Point2d a, Point2d b) => !a.IsEqualTo(b);

        public bool Equals(Point2d other) => _x == other._x && _y == other._y;
        public override bool Equals(object obj) => obj is Point2d p && Equals(p);
        public override int GetHashCode() => _x.GetHashCode() ^ (_y.GetHashCode() * 397);
        public override string ToString() => ToString(null, CultureInfo.InvariantCulture);
        public string ToString(IFormatProvider provider) => ToString(null, provider);
        public string ToString(string format, IFormatProvider provider) => "(" + _x.ToString(format, provider) + "," + _y.ToString(format, provider) + ")";
    }

    [Serializable]
    public struct Vector3d : IEquatable<Vector3d>, IFormattable
    {
        private readonly double _x, _y, _z;

        public Vector3d(double x, double y, double z) { _x = x; _y = y; _z = z; }
        public Vector3d(double[] xyz) { _x = xyz[0]; _y = xyz[1]; _z = xyz.Length > 2 ? xyz[2] : 0; }

        public double X => _x;
        public double Y => _y;
        public double Z => _z;
        public double this[int i] => i == 0 ? _x : i == 1 ? _y : _z;
        public double Length => Math.Sqrt(_x * _x + _y * _y + _z * _z);
        public double LengthSqrd => _x * _x + _y * _y + _z * _z;

        public static Vector3d XAxis => new Vector3d(1, 0, 0);
        public static Vector3d YAxis => new Vector3d(0, 1, 0);
        public static Vector3d ZAxis => new Vector3d(0, 0, 1);

        public Vector3d GetNormal()
        {
            double l = Length;
            return l == 0 ? this : new Vector3d(_x / l, _y / l, _z / l);
        }
        public Vector3d GetNormal(Tolerance tolerance) => GetNormal();
        public Vector3d Negate() => new Vector3d(-_x, -_y, -_z);
        public Vector3d MultiplyBy(double s) => new Vector3d(_x * s, _y * s, _z * s);
        public Vector3d DivideBy(double s) => new Vector3d(_x / s, _y / s, _z / s);
        public Vector3d Add(Vector3d v) => this + v;
        public Vector3d Subtract(Vector3d v) => this - v;
        public double DotProduct(Vector3d v) => _x * v._x + _y * v._y + _z * v._z;
        public Vector3d CrossProduct(Vector3d v) => new Vector3d(_y * v._z - _z * v._y, _z * v._x - _x * v._z, _x * v._y - _y * v._x);
        public bool IsZeroLength() => IsZeroLength(Tolerance.Global);
        public bool IsZeroLength(Tolerance tolerance) => Length <= tolerance.EqualVector;
        public bool IsEqualTo(Vector3d v) => IsEqualTo(v, Tolerance.Global);
        public bool IsEqualTo(Vector3d v, Tolerance tolerance) => (this - v).Length <= tolerance.EqualVector;
        public bool IsParallelTo(Vector3d v) => GetNormal().CrossProduct(v.GetNormal()).Length <= 1e-9;
        public bool IsPerpendicularTo(Vector3d v) => Math.Abs(GetNormal().DotProduct(v.GetNormal())) <= 1e-9;
        public Vector3d TransformBy(Matrix3d leftSide) => leftSide.Apply(this);
        public Vector3d GetPerpendicularVector()
        {
            var n = GetNormal();
            return (Math.Abs(n._x) < 1.0 / 64 && Math.Abs(n._y) < 1.0 / 64 ? YAxis.CrossProduct(n) : ZAxis.CrossProduct(n)).GetNormal();
        }
        public double GetAngleTo(Vector3d v)
        {
            double l = Length * v.Length;
            if (l == 0) return 0;
            double c = DotProduct(v) / l;
            return Math.Acos(Math.Max(-1, Math.Min(1, c)));
        }
        public double GetAngleTo(Vector3d v, Vector3d referenceVector)
        {
            double a = GetAngleTo(v);
            return CrossProduct(v).DotProduct(referenceVector) < 0 ? 2 * Math.PI - a : a;
        }
        // Rodrigues' rotation about an axis through the origin.
        public Vector3d RotateBy(double angle, Vector3d axis)
        {
            var k = axis.GetNormal();
            double c = Math.Cos(angle), s = Math.Sin(angle);
            return this * c + k.CrossProduct(this) * s + k * (k.DotProduct(this) * (1 - c));
        }
        // Angle of the projection onto the plane, measured from the plane's X axis (arbitrary-axis rule) about its normal.
        public double AngleOnPlane(PlanarEntity plane)
        {
            var n = plane.Normal.GetNormal();
            var xAxis = AcStandIn.Internals.Ocs.XAxis(n);
            var yAxis = n.CrossProduct(xAxis);
            double a = Math.Atan2(DotProduct(yAxis), DotProduct(xAxis));
            return a < 0 ? a + 2 * Math.PI : a;
        }
        public Vector2d Convert2d(PlanarEntity plane)
        {
            var n = plane.Normal.GetNormal();
            var xAxis = AcStandIn.Internals.Ocs.XAxis(n);
            return new Vector2d(DotProduct(xAxis), DotProduct(n.CrossProduct(xAxis)));
        }
        public double[] ToArray() => new[] { _x, _y, _z };

        public static Vector3d operator +(Vector3d a, Vector3d b) => new Vector3d(a._x + b._x, a._y + b._y, a._z + b._z);
        public static Vector3d operator -(Vector3d a, Vector3d b) => new Vector3d(a._x - b._x, a._y - b._y, a._z - b._z);
        public static Vector3d operator -(Vector3d a) => a.Negate();
        public static Vector3d operator *(Vector3d v, double s) => v.MultiplyBy(s);
        public static Vector3d operator *(double s, Vector3d v) => v.MultiplyBy(s);
        public static Vector3d operator *(Matrix3d m, Vector3d v) => m.Apply(v);
        public static Vector3d operator /(Vector3d v, double s) => v.DivideBy(s);
        public static bool operator ==(Vector3d a, Vector3d b) => a.IsEqualTo(b);
        public static bool operator !=(Vector3d a, Vector3d b) => !a.IsEqualTo(b);

        public bool Equals(Vector3d other) => _x == other._x && _y == other._y && _z == other._z;
        public override bool Equals(object obj) => obj is Vector3d v && Equals(v);
        public override int GetHashCode() => _x.GetHashCode() ^ (_y.GetHashCode() * 397) ^ (_z.GetHashCode() * 7919);
        public override string ToString() => ToString(null, CultureInfo.InvariantCulture);
        public string ToString(IFormatProvider provider) => ToString(null, provider);
        public string ToString(string format, IFormatProvider provider) =>
            "(" + _x.ToString(format, provider) + "," + _y.ToString(format, provider) + "," + _z.ToString(format, provider) + ")";
    }

    [Serializable]
    public struct Vector2d : IEquatable<Vector2d>, IFormattable
    {
        private readonly double _x, _y;

        public Vector2d(double x, double y) { _x = x; _y = y; }

        public double X => _x;
        public double Y => _y;
        public double Length => Math.Sqrt(_x * _x + _y * _y);
        public double Angle { get { double a = Math.Atan2(_y, _x); return a < 0 ? a + 2 * Math.PI : a; } }

        public static Vector2d XAxis => new Vector2d(1, 0);
        public static Vector2d YAxis => new Vector2d(0, 1);

        public Vector2d GetNormal() { double l = Length; return l == 0 ? this : new Vector2d(_x / l, _y / l); }
        public Vector2d Negate() => new Vector2d(-_x, -_y);
        public double DotProduct(Vector2d v) => _x * v._x + _y * v._y;
        public double GetAngleTo(Vector2d v)
        {
            double l = Length * v.Length;
            return l == 0 ? 0 : Math.Acos(Math.Max(-1, Math.Min(1, DotProduct(v) / l)));
        }
        public Vector2d RotateBy(double angle)
        {
            double c = Math.Cos(angle), s = Math.Sin(angle);
            return new Vector2d(_x * c - _y * s, _x * s + _y * c);
        }
        public Vector2d MultiplyBy(double s) => new Vector2d(_x * s, _y * s);
        public Vector2d DivideBy(double s) => new Vector2d(_x / s, _y / s);
        public bool IsZeroLength() => Length <= Tolerance.Global.EqualVector;
        public bool IsEqualTo(Vector2d v) => (this - v).Length <= Tolerance.Global.EqualVector;

        public static Vector2d operator +(Vector2d a, Vector2d b) => new Vector2d(a._x + b._x, a._y + b._y);
        public static Vector2d operator -(Vector2d a, Vector2d b) => new Vector2d(a._x - b._x, a._y - b._y);
        public static Vector2d operator -(Vector2d a) => a.Negate();
        public static Vector2d operator *(Vector2d v, double s) => v.MultiplyBy(s);
        public static Vector2d operator *(double s, Vector2d v) => v.MultiplyBy(s);
        public static Vector2d operator /(Vector2d v, double s) => v.DivideBy(s);
        public static bool operator ==(Vector2d a, Vector2d b) => a.IsEqualTo(b);
        public static bool operator !=(Vector2d a, Vector2d b) => !a.IsEqualTo(b);

        public bool Equals(Vector2d other) => _x == other._x && _y == other._y;
        public override bool Equals(object obj) => obj is Vector2d v && Equals(v);
        public override int GetHashCode() => _x.GetHashCode() ^ (_y.GetHashCode() * 397);
        public override string ToString() => ToString(null, CultureInfo.InvariantCulture);
        public string ToString(string format, IFormatProvider provider) => "(" + _x.ToString(format, provider) + "," + _y.ToString(format, provider) + ")";
    }

    [Serializable]
    public struct Scale3d : IEquatable<Scale3d>
    {
        private readonly double _x, _y, _z;

        public Scale3d(double factor) { _x = _y = _z = factor; }
        public Scale3d(double x, double y, double z) { _x = x; _y = y; _z = z; }

        public double X => _x;
        public double Y => _y;
        public double Z => _z;

        public bool Equals(Scale3d other) => _x == other._x && _y == other._y && _z == other._z;
        public override bool Equals(object obj) => obj is Scale3d s && Equals(s);
        public override int GetHashCode() => _x.GetHashCode() ^ (_y.GetHashCode() * 397) ^ (_z.GetHashCode() * 7919);
        public static bool operator ==(Scale3d a, Scale3d b) => a.Equals(b);
        public static bool operator !=(Scale3d a, Scale3d b) => !a.Equals(b);
        public override string ToString() => "(" + _x.ToString(CultureInfo.InvariantCulture) + "," + _y.ToString(CultureInfo.InvariantCulture) + "," + _z.ToString(CultureInfo.InvariantCulture) + ")";
    }
}

// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry.Matrix3d): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Globalization;
using System.Text;

namespace Autodesk.AutoCAD.Geometry
{
    // Row-major 4x4 affine matrix; points are column vectors (p' = M p).
    [Serializable]
    public struct Matrix3d : IEquatable<Matrix3d>
    {
        private readonly double[] _m;

        public Matrix3d(double[] data)
        {
            if (data == null || data.Length != 16) throw new ArgumentException("16 values expected", nameof(data));
            _m = (double[])data.Clone();
        }

        private static readonly double[] IdentityData = { 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1 };
        private double[] M => _m ?? IdentityData;

        public double this[int row, int column] => M[row * 4 + column];

        public static Matrix3d Identity => new Matrix3d(IdentityData);

        public double[] ToArray() => (double[])M.Clone();

        public Vector3d Translation => new Vector3d(M[3], M[7], M[11]);

        public static Matrix3d Displacement(Vector3d vector) =>
            new Matrix3d(new double[] { 1, 0, 0, vector.X, 0, 1, 0, vector.Y, 0, 0, 1, vector.Z, 0, 0, 0, 1 });

        public static Matrix3d Scaling(double scaleAll, Point3d center)
        {
            double s = scaleAll;
            return new Matrix3d(new double[] {
                s, 0, 0, center.X * (1 - s),
                0, s, 0, center.Y * (1 - s),
                0, 0, s, center.Z * (1 - s),
                0, 0, 0, 1 });
        }

        public static Matrix3d Rotation(double angle, Vector3d axis, Point3d center)
        {
            var k = axis.GetNormal();
            double c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c;
            double x = k.X, y = k.Y, z = k.Z;
            var r = new Matrix3d(new double[] {
                t * x * x + c,     t * x * y - s * z, t * x * z + s * y, 0,
                t * x * y + s * z, t * y * y + c,     t * y * z - s * x, 0,
                t * x * z - s * y, t * y * z + s * x, t * z * z + c,     0,
                0, 0, 0, 1 });
            return Displacement(center.GetAsVector()) * r * Displacement(center.GetAsVector().Negate());
        }

        public static Matrix3d Mirroring(Point3d point) => Scaling(-1, point);

        // Reflection about a line in 3D (a half-turn about the line).
        public static Matrix3d Mirroring(Line3d line)
        {
            var k = line.Direction;
            var a = line.PointOnLine;
            var h = new Matrix3d(new double[] {
                2 * k.X * k.X - 1, 2 * k.X * k.Y, 2 * k.X * k.Z, 0,
                2 * k.Y * k.X, 2 * k.Y * k.Y - 1, 2 * k.Y * k.Z, 0,
                2 * k.Z * k.X, 2 * k.Z * k.Y, 2 * k.Z * k.Z - 1, 0,
                0, 0, 0, 1 });
            return Displacement(a.GetAsVector()) * h * Displacement(a.GetAsVector().Negate());
        }

        public static Matrix3d Mirroring(Plane plane)
        {
            var n = plane.Normal.GetNormal();
            var p = plane.PointOnPlane;
            double d = n.DotProduct(p.GetAsVector());
            return new Matrix3d(new double[] {
                1 - 2 * n.X * n.X, -2 * n.X * n.Y, -2 * n.X * n.Z, 2 * d * n.X,
                -2 * n.Y * n.X, 1 - 2 * n.Y * n.Y, -2 * n.Y * n.Z, 2 * d * n.Y,
                -2 * n.Z * n.X, -2 * n.Z * n.Y, 1 - 2 * n.Z * n.Z, 2 * d * n.Z,
                0, 0, 0, 1 });
        }

        // Object coordinate system of a normal (arbitrary-axis algorithm) to world.
        public static Matrix3d PlaneToWorld(Vector3d normal)
        {
            var n = normal.GetNormal();
            var xa = AcStandIn.Internals.Ocs.XAxis(n);
            var ya = n.CrossProduct(xa);
            return AlignCoordinateSystem(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, Point3d.Origin, xa, ya, n);
        }

        public static Matrix3d PlaneToWorld(Plane plane)
        {
            var n = plane.Normal.GetNormal();
            var xa = AcStandIn.Internals.Ocs.XAxis(n);
            var ya = n.CrossProduct(xa);
            return AlignCoordinateSystem(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, plane.PointOnPlane, xa, ya, n);
        }

        public static Matrix3d WorldToPlane(Vector3d normal) => PlaneToWorld(normal).Inverse();
        public static Matrix3d WorldToPlane(Plane plane) => PlaneToWorld(plane).Inverse();

        public static Matrix3d AlignCoordinateSystem(Point3d fromOrigin, Vector3d fromXAxis, Vector3d fromYAxis, Vector3d fromZAxis,
            Point3d toOrigin, Vector3d toXAxis, Vector3d toYAxis, Vector3d toZAxis)
        {
            var from = new Matrix3d(new double[] {
                fromXAxis.X, fromYAxis.X, fromZAxis.X, fromOrigin.X,
                fromXAxis.Y, fromYAxis.Y, fromZAxis.Y, fromOrigin.Y,
                fromXAxis.Z, fromYAxis.Z, fromZAxis.Z, fromOrigin.Z,
                0, 0, 0, 1 });
            var to = new Matrix3d(new double[] {
                toXAxis.X, toYAxis.X, toZAxis.X, toOrigin.X,
                toXAxis.Y, toYAxis.Y, toZAxis.Y, toOrigin.Y,
                toXAxis.Z, toYAxis.Z, toZAxis.Z, toOrigin.Z,
                0, 0, 0, 1 });
            return to * from.Inverse();
        }

        public Matrix3d PostMultiplyBy(Matrix3d rightSide) => this * rightSide;
        public Matrix3d PreMultiplyBy(Matrix3d leftSide) => leftSide * this;

        public static Matrix3d operator *(Matrix3d a, Matrix3d b)
        {
            var x = a.M; var y = b.M;
            var r = new double[16];
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                {
                    double s = 0;
                    for (int k = 0; k < 4; k++) s += x[i * 4 + k] * y[k * 4 + j];
                    r[i * 4 + j] = s;
                }
            return new Matrix3d(r);
        }

        public double Determinant
        {
            get
            {
                var m = M;
                return m[0] * (m[5] * m[10] - m[6] * m[9]) - m[1] * (m[4] * m[10] - m[6] * m[8]) + m[2] * (m[4] * m[9] - m[5] * m[8]);
            }
        }

        public Matrix3d Inverse()
        {
            var a = (double[])M.Clone();
            var inv = (double[])IdentityData.Clone();
            for (int c = 0; c < 4; c++)
            {
                int piv = c;
                for (int r = c + 1; r < 4; r++) if (Math.Abs(a[r * 4 + c]) > Math.Abs(a[piv * 4 + c])) piv = r;
                if (Math.Abs(a[piv * 4 + c]) < 1e-300) throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "Matrix is singular");
                if (piv != c)
                    for (int k = 0; k < 4; k++)
                    {
                        double t = a[c * 4 + k]; a[c * 4 + k] = a[piv * 4 + k]; a[piv * 4 + k] = t;
                        t = inv[c * 4 + k]; inv[c * 4 + k] = inv[piv * 4 + k]; inv[piv * 4 + k] = t;
                    }
                double d = a[c * 4 + c];
                for (int k = 0; k < 4; k++) { a[c * 4 + k] /= d; inv[c * 4 + k] /= d; }
                for (int r = 0; r < 4; r++)
                {
                    if (r == c) continue;
                    double f = a[r * 4 + c];
                    if (f == 0) continue;
                    for (int k = 0; k < 4; k++) { a[r * 4 + k] -= f * a[c * 4 + k]; inv[r * 4 + k] -= f * inv[c * 4 + k]; }
                }
            }
            return new Matrix3d(inv);
        }

        internal Point3d Apply(Point3d p)
        {
            var m = M;
            return new Point3d(
                m[0] * p.X + m[1] * p.Y + m[2] * p.Z + m[3],
                m[4] * p.X + m[5] * p.Y + m[6] * p.Z + m[7],
                m[8] * p.X + m[9] * p.Y + m[10] * p.Z + m[11]);
        }

        internal Vector3d Apply(Vector3d v)
        {
            var m = M;
            return new Vector3d(
                m[0] * v.X + m[1] * v.Y + m[2] * v.Z,
                m[4] * v.X + m[5] * v.Y + m[6] * v.Z,
                m[8] * v.X + m[9] * v.Y + m[10] * v.Z);
        }

        // Uniform scale factor of the linear part (lengths of transformed unit vectors, averaged).
        internal double ScaleFactor => (Apply(Vector3d.XAxis).Length + Apply(Vector3d.YAxis).Length + Apply(Vector3d.ZAxis).Length) / 3;

        public bool IsEqualTo(Matrix3d other) => IsEqualTo(other, Tolerance.Global);
        public bool IsEqualTo(Matrix3d other, Tolerance tolerance)
        {
            var a = M; var b = other.M;
            for (int i = 0; i < 16; i++) if (Math.Abs(a[i] - b[i]) > Math.Max(tolerance.EqualPoint, 1e-12)) return false;
            return true;
        }

        public bool Equals(Matrix3d other)
        {
            var a = M; var b = other.M;
            for (int i = 0; i < 16; i++) if (a[i] != b[i]) return false;
            return true;
        }
        public override bool Equals(object obj) => obj is Matrix3d m && Equals(m);
        public override int GetHashCode() { int h = 17; foreach (var d in M) h = h * 31 + d.GetHashCode(); return h; }
        public static bool operator ==(Matrix3d a, Matrix3d b) => a.IsEqualTo(b);
        public static bool operator !=(Matrix3d a, Matrix3d b) => !a.IsEqualTo(b);

        public override string ToString()
        {
            var sb = new StringBuilder("(");
            for (int r = 0; r < 4; r++)
            {
                sb.Append(r == 0 ? "(" : ",(");
                for (int c = 0; c < 4; c++) sb.Append(c == 0 ? "" : ",").Append(M[r * 4 + c].ToString(CultureInfo.InvariantCulture));
                sb.Append(')');
            }
            return sb.Append(')').ToString();
        }
    }
}

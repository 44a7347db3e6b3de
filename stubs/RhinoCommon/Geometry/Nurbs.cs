// Stand-in for RhinoCommon (the Rhino API), not Rhino: the NURBS arithmetic behind its curves and surfaces
// (basis functions, knot insertion, interpolation and least-squares fitting), written from the textbook algorithms.
using System;
using System.Collections.Generic;
using Rhino.Geometry;

namespace RhinoStandIn
{
    internal static class Nurbs
    {
        /// <summary>Span index i with U[i] &lt;= u &lt; U[i+1] for a full knot vector of n control points.</summary>
        public static int FindSpan(int n, int p, double u, double[] U)
        {
            if (u >= U[n]) { int k = n - 1; while (k > p && U[k] == U[k + 1]) k--; return k; }
            if (u <= U[p]) { int k = p; while (k < n - 1 && U[k] == U[k + 1]) k++; return k; }
            int low = p, high = n;
            int mid = (low + high) / 2;
            while (u < U[mid] || u >= U[mid + 1])
            {
                if (u < U[mid]) high = mid; else low = mid;
                mid = (low + high) / 2;
            }
            return mid;
        }

        public static double[] BasisFuns(int i, double u, int p, double[] U)
        {
            var N = new double[p + 1]; var left = new double[p + 1]; var right = new double[p + 1];
            N[0] = 1.0;
            for (int j = 1; j <= p; j++)
            {
                left[j] = u - U[i + 1 - j]; right[j] = U[i + j] - u;
                double saved = 0.0;
                for (int r = 0; r < j; r++)
                {
                    double den = right[r + 1] + left[j - r];
                    double temp = den == 0 ? 0 : N[r] / den;
                    N[r] = saved + right[r + 1] * temp;
                    saved = left[j - r] * temp;
                }
                N[j] = saved;
            }
            return N;
        }

        /// <summary>Clamped knot vector with uniform interior knots for n control points of degree p on [0,1].</summary>
        public static double[] ClampedUniformKnots(int n, int p, double t0 = 0, double t1 = 1)
        {
            var U = new double[n + p + 1];
            int spans = n - p;
            for (int i = 0; i < U.Length; i++)
            {
                double k = i <= p ? 0 : i >= n ? spans : i - p;
                U[i] = t0 + (t1 - t0) * k / spans;
            }
            return U;
        }

        /// <summary>Clamped knots averaged from the parameters (Piegl and Tiller 9.8).</summary>
        public static double[] AveragedKnots(double[] par, int p, int n)
        {
            var U = new double[n + p + 1];
            for (int i = 0; i <= p; i++) { U[i] = par[0]; U[n + i] = par[par.Length - 1]; }
            int m = par.Length;
            if (m == n)
            {
                for (int j = 1; j < n - p; j++) { double s = 0; for (int i = j; i < j + p; i++) s += par[i]; U[j + p] = s / p; }
            }
            else
            {
                double d = (double)m / (n - p);
                for (int j = 1; j < n - p; j++)
                {
                    int i = (int)(j * d); double alpha = j * d - i;
                    U[p + j] = (1 - alpha) * par[Math.Max(0, i - 1)] + alpha * par[Math.Min(m - 1, i)];
                }
            }
            return U;
        }

        public static double[] ChordParameters(IList<Point3d> pts)
        {
            var par = new double[pts.Count];
            for (int i = 1; i < pts.Count; i++) par[i] = par[i - 1] + Math.Max(1e-12, pts[i].DistanceTo(pts[i - 1]));
            double total = par[pts.Count - 1];
            if (total > 0) for (int i = 0; i < par.Length; i++) par[i] /= total;
            return par;
        }

        /// <summary>Solves A x = b for several right-hand sides (Gaussian elimination with partial pivoting).</summary>
        public static bool Solve(double[,] A, double[][] B)
        {
            int n = A.GetLength(0), m = B.Length;
            for (int c = 0; c < n; c++)
            {
                int piv = c;
                for (int r = c + 1; r < n; r++) if (Math.Abs(A[r, c]) > Math.Abs(A[piv, c])) piv = r;
                if (Math.Abs(A[piv, c]) < 1e-14) return false;
                if (piv != c)
                {
                    for (int k = 0; k < n; k++) { var t = A[c, k]; A[c, k] = A[piv, k]; A[piv, k] = t; }
                    for (int k = 0; k < m; k++) { var t = B[k][c]; B[k][c] = B[k][piv]; B[k][piv] = t; }
                }
                for (int r = c + 1; r < n; r++)
                {
                    double f = A[r, c] / A[c, c];
                    if (f == 0) continue;
                    for (int k = c; k < n; k++) A[r, k] -= f * A[c, k];
                    for (int k = 0; k < m; k++) B[k][r] -= f * B[k][c];
                }
            }
            for (int k = 0; k < m; k++)
                for (int r = n - 1; r >= 0; r--)
                {
                    double s = B[k][r];
                    for (int c = r + 1; c < n; c++) s -= A[r, c] * B[k][c];
                    B[k][r] = s / A[r, r];
                }
            return true;
        }

        static double[] Row(int n, int span, int p, double[] N)
        {
            var row = new double[n];
            for (int j = 0; j <= p; j++) row[span - p + j] = N[j];
            return row;
        }

        /// <summary>Global interpolation through the points with optional end tangents (Piegl and Tiller A9.1 and 9.2.2).</summary>
        public static NurbsCurve Interpolate(IList<Point3d> pts, int degree, double[] par, Vector3d startTangent, Vector3d endTangent)
        {
            int m = pts.Count;
            if (m < 2) return null;
            bool t0 = startTangent.IsValid && !startTangent.IsZero, t1 = endTangent.IsValid && !endTangent.IsZero;
            int n = m + (t0 ? 1 : 0) + (t1 ? 1 : 0);
            int p = Math.Max(1, Math.Min(degree, n - 1));
            double[] U;
            if (!t0 && !t1) U = AveragedKnots(par, p, n);
            else
            {
                // knots averaged over the parameters with the end parameters repeated where tangents add rows
                var ext = new List<double>();
                if (t0) ext.Add(par[0]);
                ext.AddRange(par);
                if (t1) ext.Add(par[m - 1]);
                U = AveragedKnots(ext.ToArray(), p, n);
            }
            var A = new double[n, n];
            var B = new[] { new double[n], new double[n], new double[n] };
            int row = 0;
            void AddRow(double[] r, Vector3d v) { for (int k = 0; k < n; k++) A[row, k] = r[k]; B[0][row] = v.X; B[1][row] = v.Y; B[2][row] = v.Z; row++; }
            for (int i = 0; i < m; i++)
            {
                int span = FindSpan(n, p, par[i], U);
                AddRow(Row(n, span, p, BasisFuns(span, par[i], p, U)), new Vector3d(pts[i]));
                if (i == 0 && t0)
                {
                    // first derivative at the start: p/(U[p+1]-U[1]) (P1 - P0)
                    var r = new double[n]; double f = p / (U[p + 1] - U[1]); r[0] = -f; r[1] = f;
                    var tan = startTangent; tan.Unitize();
                    AddRow(r, tan * TotalChord(pts));
                }
            }
            if (t1)
            {
                var r = new double[n]; double f = p / (U[n + p - 1] - U[n - 1]); r[n - 2] = -f; r[n - 1] = f;
                var tan = endTangent; tan.Unitize();
                // move the tangent row before the last point row to keep the matrix banded
                AddRow(r, tan * TotalChord(pts));
            }
            if (!Solve(A, B)) return null;
            var cv = new Point3d[n];
            for (int i = 0; i < n; i++) cv[i] = new Point3d(B[0][i], B[1][i], B[2][i]);
            return new NurbsCurve(p, cv, null, U);
        }

        static double TotalChord(IList<Point3d> pts)
        {
            double l = 0; for (int i = 1; i < pts.Count; i++) l += pts[i].DistanceTo(pts[i - 1]);
            return l;
        }

        /// <summary>Least-squares approximation with fixed end points (Piegl and Tiller 9.4.1).</summary>
        public static NurbsCurve Approximate(IList<Point3d> pts, double[] par, int degree, int count)
        {
            int m = pts.Count;
            int n = Math.Max(2, Math.Min(count, m));
            int p = Math.Max(1, Math.Min(degree, n - 1));
            if (n == m) return Interpolate(pts, p, par, Vector3d.Unset, Vector3d.Unset);
            double[] U = AveragedKnots(par, p, n);
            int inner = n - 2;
            var cv = new Point3d[n];
            cv[0] = pts[0]; cv[n - 1] = pts[m - 1];
            if (inner > 0)
            {
                var NtN = new double[inner, inner];
                var R = new[] { new double[inner], new double[inner], new double[inner] };
                for (int k = 1; k < m - 1; k++)
                {
                    int span = FindSpan(n, p, par[k], U);
                    var row = Row(n, span, p, BasisFuns(span, par[k], p, U));
                    Vector3d rk = new Vector3d(pts[k]) - new Vector3d(pts[0]) * row[0] - new Vector3d(pts[m - 1]) * row[n - 1];
                    for (int i = 1; i < n - 1; i++)
                    {
                        if (row[i] == 0) continue;
                        R[0][i - 1] += row[i] * rk.X; R[1][i - 1] += row[i] * rk.Y; R[2][i - 1] += row[i] * rk.Z;
                        for (int j = 1; j < n - 1; j++) NtN[i - 1, j - 1] += row[i] * row[j];
                    }
                }
                if (!Solve(NtN, R)) return null;
                for (int i = 1; i < n - 1; i++) cv[i] = new Point3d(R[0][i - 1], R[1][i - 1], R[2][i - 1]);
            }
            return new NurbsCurve(p, cv, null, U);
        }

        /// <summary>Inserts knot u once into a (homogeneous) control polygon (Boehm, Piegl and Tiller A5.1).</summary>
        public static void InsertKnot(int p, ref double[] U, ref double[][] Pw, double u)
        {
            int n = Pw.Length;
            int k = FindSpan(n, p, u, U);
            var UQ = new double[U.Length + 1];
            for (int i = 0; i <= k; i++) UQ[i] = U[i];
            UQ[k + 1] = u;
            for (int i = k + 1; i < U.Length; i++) UQ[i + 1] = U[i];
            var Q = new double[n + 1][];
            for (int i = 0; i <= k - p; i++) Q[i] = Pw[i];
            for (int i = k; i < n; i++) Q[i + 1] = Pw[i];
            for (int i = k - p + 1; i <= k; i++)
            {
                double den = U[i + p] - U[i];
                double a = den == 0 ? 0 : (u - U[i]) / den;
                var q = new double[Pw[i].Length];
                for (int c = 0; c < q.Length; c++) q[c] = a * Pw[i][c] + (1 - a) * Pw[i - 1][c];
                Q[i] = q;
            }
            U = UQ; Pw = Q;
        }

        public static int Multiplicity(double[] U, double u)
        {
            int s = 0; foreach (var k in U) if (Math.Abs(k - u) < 1e-12) s++;
            return s;
        }

        /// <summary>Splits a (homogeneous) control polygon at u into two clamped pieces.</summary>
        public static void Split(int p, double[] U, double[][] Pw, double u, out double[] UL, out double[][] PL, out double[] UR, out double[][] PR)
        {
            for (int i = 0; i < U.Length; i++) if (Math.Abs(U[i] - u) < 1e-12) U[i] = u;
            int s = Multiplicity(U, u);
            for (int r = s; r < p + 1; r++) InsertKnot(p, ref U, ref Pw, u);
            // now u has multiplicity p+1: the control point index where the split happens
            int first = Array.IndexOf(U, u);
            int nL = first; // control points of the left piece: U[0..first+p]
            UL = new double[nL + p + 1]; Array.Copy(U, 0, UL, 0, nL + p); UL[nL + p] = u;
            PL = new double[nL][]; Array.Copy(Pw, 0, PL, 0, nL);
            int nR = Pw.Length - nL;
            UR = new double[nR + p + 1]; UR[0] = u; Array.Copy(U, first + 1, UR, 1, nR + p);
            PR = new double[nR][]; Array.Copy(Pw, nL, PR, 0, nR);
        }
    }
}

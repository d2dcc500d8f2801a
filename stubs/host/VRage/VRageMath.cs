// Stand-in for the game's VRageMath library (vectors, matrices, bounding volumes, colour) as the
// Nexus plug-in uses it. The maths is done for real; only the members the plug-in calls exist.
using System;
using ProtoBuf;

namespace VRageMath
{
    public enum ContainmentType { Disjoint, Contains, Intersects }

    public static class Base6Directions
    {
        public enum Direction : byte { Forward, Backward, Left, Right, Up, Down }

        public static Vector3 GetVector(Direction direction)
        {
            switch (direction)
            {
                case Direction.Forward: return new Vector3(0, 0, -1);
                case Direction.Backward: return new Vector3(0, 0, 1);
                case Direction.Left: return new Vector3(-1, 0, 0);
                case Direction.Right: return new Vector3(1, 0, 0);
                case Direction.Up: return new Vector3(0, 1, 0);
                default: return new Vector3(0, -1, 0);
            }
        }
    }

    [ProtoContract]
    public struct Vector3 : IEquatable<Vector3>
    {
        [ProtoMember(1)] public float X;
        [ProtoMember(2)] public float Y;
        [ProtoMember(3)] public float Z;

        public static readonly Vector3 Zero = new Vector3(0, 0, 0);

        public Vector3(float x, float y, float z) { X = x; Y = y; Z = z; }
        public Vector3(double x, double y, double z) { X = (float)x; Y = (float)y; Z = (float)z; }

        public float Length() => (float)Math.Sqrt(X * X + Y * Y + Z * Z);
        public float LengthSquared() => X * X + Y * Y + Z * Z;
        /// <summary>
        /// A zero vector comes back unchanged here. The game's Normalize divides by the length
        /// without a check, so a zero vector gives NaN components there.
        /// </summary>
        public static Vector3 Normalize(Vector3 v) { var l = v.Length(); return l == 0 ? v : v / l; }
        /// <summary>
        /// Returns the length and leaves a zero vector as it is. The game's instance Normalize also
        /// returns the length, but it turns a zero vector into NaN.
        /// </summary>
        public float Normalize() { var l = Length(); if (l != 0) { X /= l; Y /= l; Z /= l; } return l; }

        public static Vector3 operator +(Vector3 a, Vector3 b) => new Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3 operator -(Vector3 a, Vector3 b) => new Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3 operator -(Vector3 a) => new Vector3(-a.X, -a.Y, -a.Z);
        public static Vector3 operator *(Vector3 a, Vector3 b) => new Vector3(a.X * b.X, a.Y * b.Y, a.Z * b.Z);
        public static Vector3 operator *(Vector3 a, float s) => new Vector3(a.X * s, a.Y * s, a.Z * s);
        public static Vector3 operator *(float s, Vector3 a) => a * s;
        public static Vector3 operator /(Vector3 a, float s) => new Vector3(a.X / s, a.Y / s, a.Z / s);
        public static Vector3 operator +(Vector3 a, float s) => new Vector3(a.X + s, a.Y + s, a.Z + s);
        public static bool operator ==(Vector3 a, Vector3 b) => a.X == b.X && a.Y == b.Y && a.Z == b.Z;
        public static bool operator !=(Vector3 a, Vector3 b) => !(a == b);
        public bool Equals(Vector3 o) => this == o;
        public override bool Equals(object o) => o is Vector3 v && this == v;
        public override int GetHashCode() => X.GetHashCode() ^ (Y.GetHashCode() << 2) ^ (Z.GetHashCode() >> 2);
        public override string ToString() => $"X:{X} Y:{Y} Z:{Z}";

        public static implicit operator Vector3D(Vector3 v) => new Vector3D(v.X, v.Y, v.Z);
    }

    [ProtoContract]
    public struct Vector3D : IEquatable<Vector3D>
    {
        [ProtoMember(1)] public double X;
        [ProtoMember(2)] public double Y;
        [ProtoMember(3)] public double Z;

        public static readonly Vector3D Zero = new Vector3D(0, 0, 0);
        public static readonly Vector3D Up = new Vector3D(0, 1, 0);

        public Vector3D(double x, double y, double z) { X = x; Y = y; Z = z; }

        public double Length() => Math.Sqrt(X * X + Y * Y + Z * Z);
        public double LengthSquared() => X * X + Y * Y + Z * Z;
        /// <summary>
        /// Both Normalize overloads leave a zero vector unchanged, as Vector3 does here. The game
        /// divides by the zero length and gets NaN components.
        /// </summary>
        public double Normalize() { var l = Length(); if (l != 0) { X /= l; Y /= l; Z /= l; } return l; }
        public static Vector3D Normalize(Vector3D v) { var l = v.Length(); return l == 0 ? v : v / l; }
        public static double Distance(Vector3D a, Vector3D b) => (a - b).Length();
        public static double DistanceSquared(Vector3D a, Vector3D b) => (a - b).LengthSquared();
        public static double Dot(Vector3D a, Vector3D b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;
        public static Vector3D Cross(Vector3D a, Vector3D b) => new Vector3D(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
        public static bool IsZero(Vector3D v, double epsilon = 0.0001) => Math.Abs(v.X) < epsilon && Math.Abs(v.Y) < epsilon && Math.Abs(v.Z) < epsilon;
        public static Vector3D Min(Vector3D a, Vector3D b) => new Vector3D(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Min(a.Z, b.Z));
        public static Vector3D Max(Vector3D a, Vector3D b) => new Vector3D(Math.Max(a.X, b.X), Math.Max(a.Y, b.Y), Math.Max(a.Z, b.Z));

        /// <summary>A unit vector perpendicular to v (v is assumed non-zero).</summary>
        public static Vector3D CalculatePerpendicularVector(Vector3D v)
        {
            var axis = Math.Abs(v.X) < Math.Abs(v.Y) ? (Math.Abs(v.X) < Math.Abs(v.Z) ? new Vector3D(1, 0, 0) : new Vector3D(0, 0, 1))
                                                     : (Math.Abs(v.Y) < Math.Abs(v.Z) ? new Vector3D(0, 1, 0) : new Vector3D(0, 0, 1));
            return Normalize(Cross(v, axis));
        }

        public static Vector3D Transform(Vector3D p, MatrixD m) => new Vector3D(
            p.X * m.M11 + p.Y * m.M21 + p.Z * m.M31 + m.M41,
            p.X * m.M12 + p.Y * m.M22 + p.Z * m.M32 + m.M42,
            p.X * m.M13 + p.Y * m.M23 + p.Z * m.M33 + m.M43);

        public static Vector3D operator +(Vector3D a, Vector3D b) => new Vector3D(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3D operator -(Vector3D a, Vector3D b) => new Vector3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3D operator -(Vector3D a) => new Vector3D(-a.X, -a.Y, -a.Z);
        public static Vector3D operator *(Vector3D a, Vector3D b) => new Vector3D(a.X * b.X, a.Y * b.Y, a.Z * b.Z);
        public static Vector3D operator *(Vector3D a, double s) => new Vector3D(a.X * s, a.Y * s, a.Z * s);
        public static Vector3D operator *(double s, Vector3D a) => a * s;
        public static Vector3D operator /(Vector3D a, double s) => new Vector3D(a.X / s, a.Y / s, a.Z / s);
        public static Vector3D operator +(Vector3D a, Vector3 b) => new Vector3D(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3D operator +(Vector3 a, Vector3D b) => new Vector3D(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3D operator -(Vector3D a, Vector3 b) => new Vector3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3D operator -(Vector3 a, Vector3D b) => new Vector3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3D operator +(Vector3D a, double s) => new Vector3D(a.X + s, a.Y + s, a.Z + s);
        public static bool operator ==(Vector3D a, Vector3D b) => a.X == b.X && a.Y == b.Y && a.Z == b.Z;
        public static bool operator !=(Vector3D a, Vector3D b) => !(a == b);
        public bool Equals(Vector3D o) => this == o;
        public override bool Equals(object o) => o is Vector3D v && this == v;
        public override int GetHashCode() => X.GetHashCode() ^ (Y.GetHashCode() << 2) ^ (Z.GetHashCode() >> 2);
        public override string ToString() => $"X:{X} Y:{Y} Z:{Z}";

        public static implicit operator Vector3(Vector3D v) => new Vector3((float)v.X, (float)v.Y, (float)v.Z);
    }

    [ProtoContract]
    public struct Vector3I
    {
        [ProtoMember(1)] public int X;
        [ProtoMember(2)] public int Y;
        [ProtoMember(3)] public int Z;
        public Vector3I(int x, int y, int z) { X = x; Y = y; Z = z; }
    }

    /// <summary>Row-vector 4x4 matrix (translation in row 4), as the game uses.</summary>
    public struct MatrixD
    {
        public double M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44;

        public static readonly MatrixD Identity = new MatrixD(1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1);

        public MatrixD(double m11, double m12, double m13, double m14, double m21, double m22, double m23, double m24,
                       double m31, double m32, double m33, double m34, double m41, double m42, double m43, double m44)
        {
            M11 = m11; M12 = m12; M13 = m13; M14 = m14; M21 = m21; M22 = m22; M23 = m23; M24 = m24;
            M31 = m31; M32 = m32; M33 = m33; M34 = m34; M41 = m41; M42 = m42; M43 = m43; M44 = m44;
        }

        public Vector3D Translation { get => new Vector3D(M41, M42, M43); set { M41 = value.X; M42 = value.Y; M43 = value.Z; } }
        public Vector3D Right { get => new Vector3D(M11, M12, M13); set { M11 = value.X; M12 = value.Y; M13 = value.Z; } }
        public Vector3D Up { get => new Vector3D(M21, M22, M23); set { M21 = value.X; M22 = value.Y; M23 = value.Z; } }
        public Vector3D Backward { get => new Vector3D(M31, M32, M33); set { M31 = value.X; M32 = value.Y; M33 = value.Z; } }
        public Vector3D Forward { get => -Backward; set => Backward = -value; }

        public static MatrixD CreateWorld(Vector3D position, Vector3D forward, Vector3D up)
        {
            var f = Vector3D.Normalize(forward);
            var r = Vector3D.Normalize(Vector3D.Cross(f, up));
            var u = Vector3D.Cross(r, f);
            var m = Identity;
            m.Right = r; m.Up = u; m.Forward = f; m.Translation = position;
            return m;
        }

        public Vector3D GetDirectionVector(Base6Directions.Direction direction)
        {
            switch (direction)
            {
                case Base6Directions.Direction.Forward: return Forward;
                case Base6Directions.Direction.Backward: return Backward;
                case Base6Directions.Direction.Left: return -Right;
                case Base6Directions.Direction.Right: return Right;
                case Base6Directions.Direction.Up: return Up;
                default: return -Up;
            }
        }

        public static MatrixD CreateTranslation(Vector3D p) { var m = Identity; m.Translation = p; return m; }

        public static MatrixD operator *(MatrixD a, MatrixD b)
        {
            var r = new MatrixD();
            var A = a.ToArray(); var B = b.ToArray(); var R = new double[16];
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                {
                    double s = 0;
                    for (int k = 0; k < 4; k++) s += A[i * 4 + k] * B[k * 4 + j];
                    R[i * 4 + j] = s;
                }
            r.FromArray(R);
            return r;
        }

        public static MatrixD operator +(MatrixD a, MatrixD b) => Zip(a, b, (x, y) => x + y);
        public static MatrixD operator -(MatrixD a, MatrixD b) => Zip(a, b, (x, y) => x - y);
        public static bool operator ==(MatrixD a, MatrixD b) { var A = a.ToArray(); var B = b.ToArray(); for (int i = 0; i < 16; i++) if (A[i] != B[i]) return false; return true; }
        public static bool operator !=(MatrixD a, MatrixD b) => !(a == b);
        public override bool Equals(object o) => o is MatrixD m && this == m;
        public override int GetHashCode() => Translation.GetHashCode();

        private static MatrixD Zip(MatrixD a, MatrixD b, Func<double, double, double> f)
        {
            var A = a.ToArray(); var B = b.ToArray();
            for (int i = 0; i < 16; i++) A[i] = f(A[i], B[i]);
            var r = new MatrixD(); r.FromArray(A); return r;
        }

        /// <summary>General 4x4 inverse by Gauss-Jordan elimination.</summary>
        public static MatrixD Invert(MatrixD m)
        {
            var a = m.ToArray(); var inv = Identity.ToArray();
            for (int c = 0; c < 4; c++)
            {
                int p = c;
                for (int r = c + 1; r < 4; r++) if (Math.Abs(a[r * 4 + c]) > Math.Abs(a[p * 4 + c])) p = r;
                // A singular matrix throws here. The game's Invert multiplies by the reciprocal of
                // the determinant without checking it, so it returns infinite or NaN elements
                // instead of failing.
                if (a[p * 4 + c] == 0) throw new InvalidOperationException("Matrix is singular");
                if (p != c) for (int k = 0; k < 4; k++) { Swap(a, p * 4 + k, c * 4 + k); Swap(inv, p * 4 + k, c * 4 + k); }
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
            var res = new MatrixD(); res.FromArray(inv); return res;
        }

        private static void Swap(double[] a, int i, int j) { var t = a[i]; a[i] = a[j]; a[j] = t; }

        private double[] ToArray() => new[] { M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44 };
        private void FromArray(double[] a)
        {
            M11 = a[0]; M12 = a[1]; M13 = a[2]; M14 = a[3]; M21 = a[4]; M22 = a[5]; M23 = a[6]; M24 = a[7];
            M31 = a[8]; M32 = a[9]; M33 = a[10]; M34 = a[11]; M41 = a[12]; M42 = a[13]; M43 = a[14]; M44 = a[15];
        }
    }

    public struct BoundingBox
    {
        public Vector3 Min, Max;
        public BoundingBox(Vector3 min, Vector3 max) { Min = min; Max = max; }
        public Vector3 Size => Max - Min;
        public Vector3 Center => (Min + Max) / 2f;
        public BoundingBox Include(BoundingBox box)
        {
            Min = new Vector3(Math.Min(Min.X, box.Min.X), Math.Min(Min.Y, box.Min.Y), Math.Min(Min.Z, box.Min.Z));
            Max = new Vector3(Math.Max(Max.X, box.Max.X), Math.Max(Max.Y, box.Max.Y), Math.Max(Max.Z, box.Max.Z));
            return this;
        }
        public static implicit operator BoundingBoxD(BoundingBox b) => new BoundingBoxD(b.Min, b.Max);
    }

    public struct BoundingBoxD
    {
        public Vector3D Min, Max;
        /// <summary>Set when the box holds no point yet, so the first Include takes the point as is.</summary>
        private bool m_valid;
        public BoundingBoxD(Vector3D min, Vector3D max) { Min = min; Max = max; m_valid = true; }
        public Vector3D Size => Max - Min;
        public Vector3D Center => (Min + Max) / 2;
        public Vector3D HalfExtents => (Max - Min) / 2;
        /// <summary>
        /// A box made with the default constructor takes its first point as both corners here. In
        /// the game, a default box has all-zero corners, so Include would stretch it from the
        /// origin, and an empty box must be made with CreateInvalid instead.
        /// </summary>
        public BoundingBoxD Include(Vector3D p)
        {
            if (!m_valid) { Min = Max = p; m_valid = true; }
            else { Min = Vector3D.Min(Min, p); Max = Vector3D.Max(Max, p); }
            return this;
        }
        public BoundingBoxD Include(BoundingBoxD box) { Include(box.Min); return Include(box.Max); }
        /// <summary>Distance along the ray to the box, or null when the ray misses it.</summary>
        public double? Intersects(RayD ray)
        {
            double tMin = 0, tMax = double.MaxValue;
            double[] o = { ray.Position.X, ray.Position.Y, ray.Position.Z }, d = { ray.Direction.X, ray.Direction.Y, ray.Direction.Z };
            double[] mn = { Min.X, Min.Y, Min.Z }, mx = { Max.X, Max.Y, Max.Z };
            for (int i = 0; i < 3; i++)
            {
                if (Math.Abs(d[i]) < 1e-12) { if (o[i] < mn[i] || o[i] > mx[i]) return null; continue; }
                double t1 = (mn[i] - o[i]) / d[i], t2 = (mx[i] - o[i]) / d[i];
                if (t1 > t2) { var t = t1; t1 = t2; t2 = t; }
                tMin = Math.Max(tMin, t1); tMax = Math.Min(tMax, t2);
                if (tMin > tMax) return null;
            }
            return tMin;
        }

        public ContainmentType Contains(Vector3D p) =>
            p.X >= Min.X && p.X <= Max.X && p.Y >= Min.Y && p.Y <= Max.Y && p.Z >= Min.Z && p.Z <= Max.Z ? ContainmentType.Contains : ContainmentType.Disjoint;
    }

    public struct RayD
    {
        public Vector3D Position, Direction;
        public RayD(Vector3D position, Vector3D direction) { Position = position; Direction = direction; }
    }

    public struct BoundingSphereD
    {
        public Vector3D Center;
        public double Radius;
        public BoundingSphereD(Vector3D center, double radius) { Center = center; Radius = radius; }
        public ContainmentType Contains(Vector3D point) => Vector3D.DistanceSquared(point, Center) <= Radius * Radius ? ContainmentType.Contains : ContainmentType.Disjoint;
        public ContainmentType Contains(BoundingSphereD s)
        {
            double d = Vector3D.Distance(Center, s.Center);
            if (d > Radius + s.Radius) return ContainmentType.Disjoint;
            return d + s.Radius <= Radius ? ContainmentType.Contains : ContainmentType.Intersects;
        }
        public bool Intersects(BoundingSphereD s) => Vector3D.Distance(Center, s.Center) <= Radius + s.Radius;
    }

    /// <summary>A box given by centre, half extents and an orientation (the rotation part of a world matrix).</summary>
    public struct MyOrientedBoundingBoxD
    {
        public Vector3D Center;
        public Vector3D HalfExtent;
        public MatrixD Orientation;

        public MyOrientedBoundingBoxD(BoundingBoxD localBox, MatrixD worldMatrix)
        {
            HalfExtent = localBox.HalfExtents;
            Center = Vector3D.Transform(localBox.Center, worldMatrix);
            Orientation = worldMatrix;
            Orientation.Translation = Vector3D.Zero;
        }

        public void Transform(MatrixD matrix)
        {
            Center = Vector3D.Transform(Center, matrix);
            var t = matrix; t.Translation = Vector3D.Zero;
            Orientation = Orientation * t;
        }

        public void GetCorners(Vector3D[] corners, int startIndex)
        {
            int i = startIndex;
            for (int x = -1; x <= 1; x += 2)
                for (int y = -1; y <= 1; y += 2)
                    for (int z = -1; z <= 1; z += 2)
                        corners[i++] = Center + Vector3D.Transform(new Vector3D(x * HalfExtent.X, y * HalfExtent.Y, z * HalfExtent.Z), Orientation);
        }

        public ContainmentType Contains(ref Vector3D point)
        {
            var local = Vector3D.Transform(point - Center, MatrixD.Invert(Orientation));
            return Math.Abs(local.X) <= HalfExtent.X && Math.Abs(local.Y) <= HalfExtent.Y && Math.Abs(local.Z) <= HalfExtent.Z
                ? ContainmentType.Contains : ContainmentType.Disjoint;
        }
    }

    /// <summary>8-bit RGBA colour; X/Y/Z read R/G/B as the game's colour does.</summary>
    public struct Color
    {
        public byte R, G, B, A;
        public Color(int r, int g, int b, int a = 255) { R = (byte)r; G = (byte)g; B = (byte)b; A = (byte)a; }
        public Color(float r, float g, float b) : this((int)(r * 255), (int)(g * 255), (int)(b * 255)) { }
        public byte X => R;
        public byte Y => G;
        public byte Z => B;
        public static Color White => new Color(255, 255, 255);
        public static Color Red => new Color(255, 0, 0);
        public static Color Yellow => new Color(255, 255, 0);
        public static Color Gold => new Color(255, 215, 0);
        public static Color Orange => new Color(255, 165, 0);
        public static Color Purple => new Color(128, 0, 128);
        public Vector3 ToVector3() => new Vector3(R / 255f, G / 255f, B / 255f);
    }
}

namespace ParallelTasks
{
    /// <summary>Stand-in for the game's ParallelTasks.Parallel (runs the body for each item).</summary>
    public static class Parallel
    {
        public static void ForEach<T>(System.Collections.Generic.IEnumerable<T> items, Action<T> body) =>
            System.Threading.Tasks.Parallel.ForEach(items, body);

        public static void For(int fromInclusive, int toExclusive, Action<int> body) =>
            System.Threading.Tasks.Parallel.For(fromInclusive, toExclusive, body);
    }
}

// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices dimensions): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections.Generic;
using System.Globalization;
using AcStandIn.Internals;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    // A dimension measures its defining points; its picture (extension lines, dimension line, text) is made from them.
    [Serializable]
    public abstract class Dimension : Entity
    {
        internal long dimStyle;
        internal Point3d textPosition;
        internal bool textPositionSet;
        internal double dimlfac = 1, dimscale, dimtxt, dimasz, textRotation, elevation;
        internal string dimensionText = "", prefix = "", suffix = "";
        internal Vector3d normal = Vector3d.ZAxis;

        public ObjectId DimensionStyle
        {
            get => store == null ? ObjectId.Null : store.Id(dimStyle == 0 ? store.Dimstyle : dimStyle);
            set { AssertWriteEnabled(); dimStyle = value.HandleValue; }
        }

        public string DimensionStyleName => StyleRecord?.Name ?? "Standard";

        internal DimStyleTableRecord StyleRecord
        {
            get
            {
                var s = store ?? HostApplicationServices.WorkingDatabase?.Store;
                if (s == null) return null;
                return s.Get<DimStyleTableRecord>(dimStyle == 0 ? s.Dimstyle : dimStyle);
            }
        }

        public Point3d TextPosition
        {
            get => textPositionSet ? textPosition : DefaultTextPosition();
            set { AssertWriteEnabled(); textPosition = value; textPositionSet = true; }
        }

        public bool UsingDefaultTextPosition { get => !textPositionSet; set { AssertWriteEnabled(); textPositionSet = !value; } }
        public double TextRotation { get => textRotation; set => Set(ref textRotation, value); }
        public double Dimlfac { get => dimlfac; set => Set(ref dimlfac, value); }
        public double Dimscale { get => dimscale > 0 ? dimscale : (StyleRecord?.Dimscale ?? 1); set => Set(ref dimscale, value); }
        public double Dimtxt { get => dimtxt > 0 ? dimtxt : (StyleRecord?.Dimtxt ?? 2.5); set => Set(ref dimtxt, value); }
        public double Dimasz { get => dimasz > 0 ? dimasz : (StyleRecord?.Dimasz ?? 2.5); set => Set(ref dimasz, value); }
        public int Dimdec => StyleRecord?.Dimdec ?? 2;
        public string DimensionText { get => dimensionText; set => Set(ref dimensionText, value ?? ""); }
        public string Prefix { get => prefix; set => Set(ref prefix, value ?? ""); }
        public string Suffix { get => suffix; set => Set(ref suffix, value ?? ""); }
        public Vector3d Normal { get => normal; set => Set(ref normal, value); }
        public double Elevation { get => elevation; set => Set(ref elevation, value); }

        public abstract double Measurement { get; }

        public void RecomputeDimensionBlock(bool forceUpdate) { }

        public void SetDimstyleData(DimStyleTableRecord style)
        {
            AssertWriteEnabled();
            if (style?.store != null) dimStyle = style.handle;
        }

        // The text shown: the measurement (times DIMLFAC, rounded to the style's places) in place of "<>" or an empty override.
        internal string ShownText
        {
            get
            {
                string measured = (Measurement * dimlfac).ToString("F" + Dimdec, CultureInfo.InvariantCulture);
                string t = string.IsNullOrEmpty(dimensionText) ? "<>" : dimensionText;
                return prefix + t.Replace("<>", measured) + suffix;
            }
        }

        internal double TextHeight => Dimtxt * Dimscale;

        internal abstract Point3d DefaultTextPosition();
        internal abstract List<Seg> LineSegs();
        internal virtual double TextAngle => textRotation;

        internal override List<Seg> OutlineSegs()
        {
            var r = LineSegs();
            var text = ShownText;
            double h = TextHeight, w = TextBox.Width(text, h, 1);
            r.AddRange(TextBox.Box(TextPosition, TextAngle, -w / 2, -h / 2, w, h));
            return r;
        }

        internal override List<Seg> PlotSegs() => LineSegs();

        internal override IEnumerable<Entity> ExplodeCore()
        {
            var r = new List<Entity>();
            foreach (var s in LineSegs())
            {
                if (s.P0.DistanceTo(s.P1) < 1e-12) continue;
                var l = new Line(s.P0, s.P1); l.CopyProps(this); r.Add(l);
            }
            var t = new MText { contents = ShownText, location = TextPosition, textHeight = TextHeight, attachment = AttachmentPoint.MiddleCenter, rotation = TextAngle };
            t.CopyProps(this);
            r.Add(t);
            return r;
        }

        internal void TransformText(Matrix3d m)
        {
            if (textPositionSet) textPosition = textPosition.TransformBy(m);
            double s = m.Apply(Vector3d.XAxis).Length;
            if (dimscale > 0) dimscale *= s;
        }

        internal override void RemapIds(AcStandIn.Internals.IdMap map) { if (dimStyle != 0) dimStyle = map.Handle(dimStyle); }


        /// <summary>The unit direction from one point to another, or the X axis where they coincide.</summary>
        internal static Vector3d Direction(Point3d from, Point3d to)
        {
            var d = to - from;
            return d.Length < 1e-15 ? Vector3d.XAxis : d.GetNormal();
        }

        internal static Point3d Project(Point3d p, Point3d onLine, Vector3d dir)
        {
            var d = dir.GetNormal();
            return onLine + d * (p - onLine).DotProduct(d);
        }
    }

    [Serializable]
    public class RotatedDimension : Dimension
    {
        internal Point3d xLine1, xLine2, dimLine;
        internal double rotation, oblique;

        public RotatedDimension() { }

        public RotatedDimension(double rotation, Point3d line1Point, Point3d line2Point, Point3d dimensionLinePoint, string dimensionText, ObjectId dimensionStyle)
        {
            this.rotation = rotation; xLine1 = line1Point; xLine2 = line2Point; dimLine = dimensionLinePoint;
            this.dimensionText = dimensionText ?? ""; dimStyle = dimensionStyle.HandleValue;
        }

        public Point3d XLine1Point { get => xLine1; set => Set(ref xLine1, value); }
        public Point3d XLine2Point { get => xLine2; set => Set(ref xLine2, value); }
        public Point3d DimLinePoint { get => dimLine; set => Set(ref dimLine, value); }
        public double Rotation { get => rotation; set => Set(ref rotation, value); }
        public double Oblique { get => oblique; set => Set(ref oblique, value); }

        private Vector3d Dir => new Vector3d(Math.Cos(rotation), Math.Sin(rotation), 0);

        public override double Measurement => Math.Abs((xLine2 - xLine1).DotProduct(Dir));

        internal override double TextAngle => textPositionSet ? textRotation : Geo.Norm(rotation) > Math.PI / 2 + 1e-9 && Geo.Norm(rotation) <= 3 * Math.PI / 2 + 1e-9 ? Geo.Norm(rotation + Math.PI) : rotation;

        internal override Point3d DefaultTextPosition()
        {
            var a = Project(xLine1, dimLine, Dir); var b = Project(xLine2, dimLine, Dir);
            var mid = new Point3d((a.X + b.X) / 2, (a.Y + b.Y) / 2, (a.Z + b.Z) / 2);
            var up = new Vector3d(-Dir.Y, Dir.X, 0);
            return mid + up * (TextHeight * 0.5 + Dimscale * 0.625);
        }

        internal override List<Seg> LineSegs()
        {
            var a = Project(xLine1, dimLine, Dir); var b = Project(xLine2, dimLine, Dir);
            return new List<Seg> { Seg.Line(xLine1, a), Seg.Line(xLine2, b), Seg.Line(a, b) };
        }

        internal override void TransformCore(Matrix3d m)
        {
            xLine1 = xLine1.TransformBy(m); xLine2 = xLine2.TransformBy(m); dimLine = dimLine.TransformBy(m);
            var d = m.Apply(Dir);
            rotation = Geo.Norm(Math.Atan2(d.Y, d.X));
            TransformText(m);
        }

        internal override List<Point3d> StretchPointList() => new List<Point3d> { xLine1, xLine2, dimLine, TextPosition };

        internal override void MoveStretchPoint(int index, Vector3d offset)
        {
            if (index == 0) xLine1 += offset; else if (index == 1) xLine2 += offset; else if (index == 2) dimLine += offset;
            else if (index == 3) { textPosition = TextPosition + offset; textPositionSet = true; }
        }
    }

    [Serializable]
    public class AlignedDimension : Dimension
    {
        internal Point3d xLine1, xLine2, dimLine;
        internal double oblique;

        public AlignedDimension() { }

        public AlignedDimension(Point3d line1Point, Point3d line2Point, Point3d dimensionLinePoint, string dimensionText, ObjectId dimensionStyle)
        {
            xLine1 = line1Point; xLine2 = line2Point; dimLine = dimensionLinePoint;
            this.dimensionText = dimensionText ?? ""; dimStyle = dimensionStyle.HandleValue;
        }

        public Point3d XLine1Point { get => xLine1; set => Set(ref xLine1, value); }
        public Point3d XLine2Point { get => xLine2; set => Set(ref xLine2, value); }
        public Point3d DimLinePoint { get => dimLine; set => Set(ref dimLine, value); }
        public double Oblique { get => oblique; set => Set(ref oblique, value); }

        private Vector3d Dir => Direction(xLine1, xLine2);

        public override double Measurement => xLine1.DistanceTo(xLine2);

        internal override double TextAngle
        {
            get
            {
                if (textPositionSet) return textRotation;
                double a = Geo.Norm(Math.Atan2(Dir.Y, Dir.X));
                return a > Math.PI / 2 + 1e-9 && a <= 3 * Math.PI / 2 + 1e-9 ? Geo.Norm(a + Math.PI) : a;
            }
        }

        internal override Point3d DefaultTextPosition()
        {
            var a = Project(xLine1, dimLine, Dir); var b = Project(xLine2, dimLine, Dir);
            var mid = new Point3d((a.X + b.X) / 2, (a.Y + b.Y) / 2, (a.Z + b.Z) / 2);
            var up = new Vector3d(-Math.Sin(TextAngle), Math.Cos(TextAngle), 0);
            return mid + up * (TextHeight * 0.5 + Dimscale * 0.625);
        }

        internal override List<Seg> LineSegs()
        {
            var a = Project(xLine1, dimLine, Dir); var b = Project(xLine2, dimLine, Dir);
            return new List<Seg> { Seg.Line(xLine1, a), Seg.Line(xLine2, b), Seg.Line(a, b) };
        }

        internal override void TransformCore(Matrix3d m)
        {
            xLine1 = xLine1.TransformBy(m); xLine2 = xLine2.TransformBy(m); dimLine = dimLine.TransformBy(m);
            TransformText(m);
        }

        internal override List<Point3d> StretchPointList() => new List<Point3d> { xLine1, xLine2, dimLine, TextPosition };

        internal override void MoveStretchPoint(int index, Vector3d offset)
        {
            if (index == 0) xLine1 += offset; else if (index == 1) xLine2 += offset; else if (index == 2) dimLine += offset;
            else if (index == 3) { textPosition = TextPosition + offset; textPositionSet = true; }
        }
    }

    [Serializable]
    public class RadialDimension : Dimension
    {
        internal Point3d center, chordPoint;
        internal double leaderLength;

        public RadialDimension() { prefix = "R"; }

        public RadialDimension(Point3d center, Point3d chordPoint, double leaderLength, string dimensionText, ObjectId dimensionStyle) : this()
        {
            this.center = center; this.chordPoint = chordPoint; this.leaderLength = leaderLength;
            this.dimensionText = dimensionText ?? ""; dimStyle = dimensionStyle.HandleValue;
        }

        public Point3d Center { get => center; set => Set(ref center, value); }
        public Point3d ChordPoint { get => chordPoint; set => Set(ref chordPoint, value); }
        public double LeaderLength { get => leaderLength; set => Set(ref leaderLength, value); }

        public override double Measurement => center.DistanceTo(chordPoint);

        internal override Point3d DefaultTextPosition()
        {
            return chordPoint + Direction(center, chordPoint) * (leaderLength + TextHeight);
        }

        internal override List<Seg> LineSegs()
        {
            return new List<Seg> { Seg.Line(center, chordPoint + Direction(center, chordPoint) * leaderLength) };
        }

        internal override void TransformCore(Matrix3d m)
        {
            center = center.TransformBy(m); chordPoint = chordPoint.TransformBy(m);
            leaderLength *= m.Apply(Vector3d.XAxis).Length;
            TransformText(m);
        }

        internal override List<Point3d> StretchPointList() => new List<Point3d> { center, chordPoint };
        internal override void MoveStretchPoint(int index, Vector3d offset) { if (index == 0) center += offset; else if (index == 1) chordPoint += offset; }
    }

    [Serializable]
    public class DiametricDimension : Dimension
    {
        internal Point3d chordPoint, farChordPoint;
        internal double leaderLength;

        public DiametricDimension() { prefix = "%%c"; }

        public DiametricDimension(Point3d chordPoint, Point3d farChordPoint, double leaderLength, string dimensionText, ObjectId dimensionStyle) : this()
        {
            this.chordPoint = chordPoint; this.farChordPoint = farChordPoint; this.leaderLength = leaderLength;
            this.dimensionText = dimensionText ?? ""; dimStyle = dimensionStyle.HandleValue;
        }

        public Point3d ChordPoint { get => chordPoint; set => Set(ref chordPoint, value); }
        public Point3d FarChordPoint { get => farChordPoint; set => Set(ref farChordPoint, value); }
        public double LeaderLength { get => leaderLength; set => Set(ref leaderLength, value); }

        public override double Measurement => chordPoint.DistanceTo(farChordPoint);

        internal override Point3d DefaultTextPosition()
        {
            return chordPoint + Direction(farChordPoint, chordPoint) * (leaderLength + TextHeight);
        }

        internal override List<Seg> LineSegs()
        {
            return new List<Seg> { Seg.Line(farChordPoint, chordPoint + Direction(farChordPoint, chordPoint) * leaderLength) };
        }

        internal override void TransformCore(Matrix3d m)
        {
            chordPoint = chordPoint.TransformBy(m); farChordPoint = farChordPoint.TransformBy(m);
            leaderLength *= m.Apply(Vector3d.XAxis).Length;
            TransformText(m);
        }

        internal override List<Point3d> StretchPointList() => new List<Point3d> { chordPoint, farChordPoint };
        internal override void MoveStretchPoint(int index, Vector3d offset) { if (index == 0) chordPoint += offset; else if (index == 1) farChordPoint += offset; }
    }
}

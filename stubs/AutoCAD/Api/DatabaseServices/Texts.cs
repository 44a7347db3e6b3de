// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices DBText, MText, AttributeDefinition, MLeader): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using AcStandIn.Internals;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum AttachmentPoint
    {
        TopLeft = 1, TopCenter = 2, TopRight = 3,
        MiddleLeft = 4, MiddleCenter = 5, MiddleRight = 6,
        BottomLeft = 7, BottomCenter = 8, BottomRight = 9,
        BaseLeft = 10, BaseCenter = 11, BaseRight = 12,
        BaseAlign = 13, BottomAlign = 14, MiddleAlign = 15, TopAlign = 16,
        BaseFit = 17, BottomFit = 18, MiddleFit = 19, TopFit = 20,
        BaseMid = 21, BottomMid = 22, MiddleMid = 23, TopMid = 24,
    }

    public enum TextHorizontalMode { TextLeft = 0, TextCenter = 1, TextRight = 2, TextAlign = 3, TextMid = 4, TextFit = 5 }
    public enum TextVerticalMode { TextBase = 0, TextBottom = 1, TextVerticalMid = 2, TextTop = 3 }
    public enum ContentType { NoneContent = 0, BlockContent = 1, MTextContent = 2, ToleranceContent = 3 }

    internal static class TextBox
    {
        // Approximate advance of a string: full width for CJK characters, 0.7 of the height for others.
        internal static double Width(string s, double height, double widthFactor)
        {
            double w = 0;
            foreach (char c in s ?? "") w += c >= 0x2E80 ? 1.0 : 0.7;
            return w * height * widthFactor;
        }

        // x/y ranges of a box of size w*h anchored by an attachment point (0,0 at the anchor).
        internal static void Offsets(AttachmentPoint a, double w, double h, out double x0, out double y0)
        {
            int code = (int)a;
            int col, row; // col 0 left, 1 centre, 2 right; row 0 top, 1 middle, 2 bottom, 3 base
            if (code <= 9) { col = (code - 1) % 3; row = (code - 1) / 3; }
            else if (code <= 12) { col = code - 10; row = 3; }
            else if (code >= 21) { col = 1; row = code - 21 == 0 ? 3 : code - 21 == 1 ? 2 : code - 21 == 2 ? 1 : 0; }
            else { col = 0; row = 3; }
            x0 = col == 0 ? 0 : col == 1 ? -w / 2 : -w;
            y0 = row == 0 ? -h : row == 1 ? -h / 2 : 0;
        }

        internal static List<Seg> Box(Point3d anchor, double rotation, double x0, double y0, double w, double h)
        {
            var m = Matrix3d.Rotation(rotation, Vector3d.ZAxis, anchor);
            var p = new[] {
                new Point3d(anchor.X + x0, anchor.Y + y0, anchor.Z), new Point3d(anchor.X + x0 + w, anchor.Y + y0, anchor.Z),
                new Point3d(anchor.X + x0 + w, anchor.Y + y0 + h, anchor.Z), new Point3d(anchor.X + x0, anchor.Y + y0 + h, anchor.Z) };
            var r = new List<Seg>();
            for (int i = 0; i < 4; i++) r.Add(Seg.Line(p[i].TransformBy(m), p[(i + 1) % 4].TransformBy(m)));
            return r;
        }

        internal static double Rotation(Matrix3d m, double rotation)
        {
            var d = m.Apply(new Vector3d(Math.Cos(rotation), Math.Sin(rotation), 0));
            return Geo.Norm(Math.Atan2(d.Y, d.X));
        }
    }

    [Serializable]
    public class DBText : Entity
    {
        internal Point3d position, alignmentPoint;
        internal double height = 2.5, rotation, oblique, widthFactor = 1, thickness;
        internal string textString = "";
        internal AttachmentPoint justify = AttachmentPoint.BaseLeft;
        internal long textStyle;
        internal Vector3d normal = Vector3d.ZAxis;

        public DBText() { }

        public Point3d Position
        {
            get
            {
                if (justify == AttachmentPoint.BaseLeft || justify == AttachmentPoint.BaseAlign || justify == AttachmentPoint.BaseFit) return position;
                // the left end of the baseline, from the alignment point
                TextBox.Offsets(justify, Width, height, out double x0, out double y0);
                var local = new Point3d(alignmentPoint.X + x0, alignmentPoint.Y + (y0 == 0 && (int)justify >= 7 && (int)justify <= 9 ? 0 : y0 < 0 ? y0 : 0), alignmentPoint.Z);
                return local.TransformBy(Matrix3d.Rotation(rotation, Vector3d.ZAxis, alignmentPoint));
            }
            set => Set(ref position, value);
        }

        public Point3d AlignmentPoint { get => alignmentPoint; set => Set(ref alignmentPoint, value); }
        public double Height { get => height; set => Set(ref height, value); }
        public double Rotation { get => rotation; set => Set(ref rotation, value); }
        public double Oblique { get => oblique; set => Set(ref oblique, value); }
        public double WidthFactor { get => widthFactor; set => Set(ref widthFactor, value); }
        public double Thickness { get => thickness; set => Set(ref thickness, value); }
        public string TextString { get => textString; set => Set(ref textString, value ?? ""); }
        public Vector3d Normal { get => normal; set => Set(ref normal, value); }

        public AttachmentPoint Justify { get => justify; set => Set(ref justify, value); }

        public TextHorizontalMode HorizontalMode
        {
            get
            {
                int c = (int)justify;
                if (c == 13) return TextHorizontalMode.TextAlign;
                if (c == 17) return TextHorizontalMode.TextFit;
                if (c == 21 || c == 23) return TextHorizontalMode.TextMid;
                int col = c <= 9 ? (c - 1) % 3 : c <= 12 ? c - 10 : 0;
                return (TextHorizontalMode)col;
            }
            set { AssertWriteEnabled(); justify = Compose(value, VerticalMode); }
        }

        public TextVerticalMode VerticalMode
        {
            get
            {
                int c = (int)justify;
                if (c <= 3) return TextVerticalMode.TextTop;
                if (c <= 6) return TextVerticalMode.TextVerticalMid;
                if (c <= 9) return TextVerticalMode.TextBottom;
                return TextVerticalMode.TextBase;
            }
            set { AssertWriteEnabled(); justify = Compose(HorizontalMode, value); }
        }

        private static AttachmentPoint Compose(TextHorizontalMode h, TextVerticalMode v)
        {
            if (h == TextHorizontalMode.TextAlign) return AttachmentPoint.BaseAlign;
            if (h == TextHorizontalMode.TextFit) return AttachmentPoint.BaseFit;
            if (h == TextHorizontalMode.TextMid) return AttachmentPoint.MiddleMid;
            int col = (int)h;
            switch (v)
            {
                case TextVerticalMode.TextTop: return (AttachmentPoint)(1 + col);
                case TextVerticalMode.TextVerticalMid: return (AttachmentPoint)(4 + col);
                case TextVerticalMode.TextBottom: return (AttachmentPoint)(7 + col);
                default: return (AttachmentPoint)(10 + col);
            }
        }

        public ObjectId TextStyleId
        {
            get => store == null ? ObjectId.Null : store.Id(textStyle == 0 ? store.Textstyle : textStyle);
            set { AssertWriteEnabled(); textStyle = value.HandleValue; }
        }

        public string TextStyleName => (TextStyleId.Resolve() as TextStyleTableRecord)?.Name ?? "Standard";

        internal double Width => TextBox.Width(textString, height, widthFactor);

        internal override List<Seg> PlotSegs() => new List<Seg>();

        internal override List<Seg> OutlineSegs()
        {
            bool left = justify == AttachmentPoint.BaseLeft || justify == AttachmentPoint.BaseAlign || justify == AttachmentPoint.BaseFit;
            var anchor = left ? position : alignmentPoint;
            double w = Width;
            TextBox.Offsets(justify, w, height, out double x0, out double y0);
            if (string.IsNullOrEmpty(textString)) w = 0;
            return TextBox.Box(anchor, rotation, x0, y0, w, height);
        }

        public override Extents3d GeometricExtents
        {
            get
            {
                if (string.IsNullOrEmpty(textString)) throw new Runtime.Exception(ErrorStatus.InvalidExtents);
                return base.GeometricExtents;
            }
        }

        internal override void TransformCore(Matrix3d m)
        {
            position = position.TransformBy(m);
            alignmentPoint = alignmentPoint.TransformBy(m);
            rotation = TextBox.Rotation(m, rotation);
            height *= Math.Abs(m.Apply(Vector3d.YAxis).Length);
        }

        internal override IEnumerable<Entity> ExplodeCore() => throw new Runtime.Exception(ErrorStatus.NotApplicable);

        internal override List<Point3d> StretchPointList() => new List<Point3d> { justify == AttachmentPoint.BaseLeft ? position : alignmentPoint };

        internal override void MoveStretchPoint(int index, Vector3d offset)
        {
            if (index != 0) return;
            position += offset; alignmentPoint += offset;
        }

        internal override void RemapIds(AcStandIn.Internals.IdMap map) { if (textStyle != 0) textStyle = map.Handle(textStyle); }

    }

    [Serializable]
    public class AttributeDefinition : DBText
    {
        internal string tag = "", prompt = "";
        internal bool invisible, constant, preset, verifiable;

        public AttributeDefinition() { }

        public AttributeDefinition(Point3d position, string text, string tag, string prompt, ObjectId style)
        {
            this.position = position; textString = text ?? ""; this.tag = tag ?? ""; this.prompt = prompt ?? "";
            if (!style.IsNull) textStyle = style.HandleValue;
        }

        public string Tag { get => tag; set => Set(ref tag, value); }
        public string Prompt { get => prompt; set => Set(ref prompt, value); }
        public bool Invisible { get => invisible; set => Set(ref invisible, value); }
        public bool Constant { get => constant; set => Set(ref constant, value); }
        public bool Preset { get => preset; set => Set(ref preset, value); }
        public bool Verifiable { get => verifiable; set => Set(ref verifiable, value); }

    }

    [Serializable]
    public class MText : Entity
    {
        internal Point3d location;
        internal double textHeight = 2.5, width, rotation, lineSpacingFactor = 1;
        internal string contents = "";
        internal AttachmentPoint attachment = AttachmentPoint.TopLeft;
        internal long textStyle;
        internal Vector3d normal = Vector3d.ZAxis;

        public MText() { }

        public Point3d Location { get => location; set => Set(ref location, value); }
        public double TextHeight { get => textHeight; set => Set(ref textHeight, value); }
        public double Height { get => textHeight; set => Set(ref textHeight, value); }
        public double Width { get => width; set => Set(ref width, value); }
        public double Rotation { get => rotation; set => Set(ref rotation, value); }
        public double LineSpacingFactor { get => lineSpacingFactor; set => Set(ref lineSpacingFactor, value); }
        public string Contents { get => contents; set => Set(ref contents, value ?? ""); }
        public AttachmentPoint Attachment { get => attachment; set => Set(ref attachment, value); }
        public Vector3d Normal { get => normal; set => Set(ref normal, value); }
        public Vector3d Direction => new Vector3d(Math.Cos(rotation), Math.Sin(rotation), 0);

        public ObjectId TextStyleId
        {
            get => store == null ? ObjectId.Null : store.Id(textStyle == 0 ? store.Textstyle : textStyle);
            set { AssertWriteEnabled(); textStyle = value.HandleValue; }
        }

        // The contents without format codes; paragraphs become new lines.
        public string Text
        {
            get
            {
                var s = contents.Replace("\\P", "\n").Replace("\\p", "\n");
                s = Regex.Replace(s, @"\\[A-Za-z][^;\\{}]*;", "");
                s = s.Replace("{", "").Replace("}", "");
                return s;
            }
        }

        private string[] Lines => Text.Split('\n');

        public double ActualWidth
        {
            get
            {
                double w = 0;
                foreach (var l in Lines) w = Math.Max(w, TextBox.Width(l, textHeight, 1));
                return w;
            }
        }

        public double ActualHeight => textHeight + (Lines.Length - 1) * textHeight * 1.6667 * lineSpacingFactor;

        internal override List<Seg> PlotSegs() => new List<Seg>();

        internal override List<Seg> OutlineSegs()
        {
            double w = ActualWidth, h = ActualHeight;
            TextBox.Offsets(attachment, w, h, out double x0, out double y0);
            if ((int)attachment >= 7) y0 = 0; // bottom rows sit on the location
            return TextBox.Box(location, rotation, x0, y0, w, h);
        }

        public override Extents3d GeometricExtents
        {
            get
            {
                if (string.IsNullOrEmpty(contents)) throw new Runtime.Exception(ErrorStatus.InvalidExtents);
                return base.GeometricExtents;
            }
        }

        internal override void TransformCore(Matrix3d m)
        {
            location = location.TransformBy(m);
            rotation = TextBox.Rotation(m, rotation);
            double s = m.Apply(Vector3d.YAxis).Length;
            textHeight *= s; width *= s;
        }

        internal override IEnumerable<Entity> ExplodeCore()
        {
            var r = new List<Entity>();
            var lines = Lines;
            var ext = OutlineSegs();
            for (int i = 0; i < lines.Length; i++)
            {
                var t = new DBText { textString = lines[i], height = textHeight, rotation = rotation };
                t.CopyProps(this);
                var top = ext[3].P0;
                var dir = new Vector3d(Math.Sin(rotation), -Math.Cos(rotation), 0);
                t.position = top + dir * (textHeight + i * textHeight * 1.6667 * lineSpacingFactor);
                r.Add(t);
            }
            return r;
        }

        internal override List<Point3d> StretchPointList() => new List<Point3d> { location };
        internal override void MoveStretchPoint(int index, Vector3d offset) { if (index == 0) location += offset; }

        internal override void RemapIds(AcStandIn.Internals.IdMap map) { if (textStyle != 0) textStyle = map.Handle(textStyle); }

    }

    [Serializable]
    public class MLeader : Entity
    {
        internal List<List<Point3d>> leaderLines = new List<List<Point3d>>();
        internal List<int> leaderOfLine = new List<int>();
        internal int leaders;
        internal ContentType contentType = ContentType.MTextContent;
        internal bool enableDogleg = true, enableLanding = true;
        internal double arrowSize = 2.5, doglegLength = 2.5, landingGap;
        internal MText mtext;

        public MLeader() { }

        public ContentType ContentType { get => contentType; set => Set(ref contentType, value); }
        public bool EnableDogleg { get => enableDogleg; set => Set(ref enableDogleg, value); }
        public bool EnableLanding { get => enableLanding; set => Set(ref enableLanding, value); }
        public double ArrowSize { get => arrowSize; set => Set(ref arrowSize, value); }
        public double DoglegLength { get => doglegLength; set => Set(ref doglegLength, value); }
        public double LandingGap { get => landingGap; set => Set(ref landingGap, value); }

        public MText MText
        {
            get => mtext == null ? null : (MText)mtext.Clone();
            set { AssertWriteEnabled(); mtext = value == null ? null : (MText)value.Clone(); if (value != null) contentType = ContentType.MTextContent; }
        }

        public int AddLeader() { AssertWriteEnabled(); return leaders++; }

        public int AddLeaderLine(int leaderIndex)
        {
            AssertWriteEnabled();
            if (leaderIndex < 0 || leaderIndex >= leaders) throw new Runtime.Exception(ErrorStatus.InvalidIndex);
            leaderLines.Add(new List<Point3d>());
            leaderOfLine.Add(leaderIndex);
            return leaderLines.Count - 1;
        }

        public int AddLeaderLine(Point3d point)
        {
            if (leaders == 0) AddLeader();
            int i = AddLeaderLine(0);
            leaderLines[i].Add(point);
            return i;
        }

        private List<Point3d> LineAt(int i)
        {
            if (i < 0 || i >= leaderLines.Count) throw new Runtime.Exception(ErrorStatus.InvalidIndex);
            return leaderLines[i];
        }

        public void AddFirstVertex(int leaderLineIndex, Point3d point) { AssertWriteEnabled(); LineAt(leaderLineIndex).Insert(0, point); }
        public void AddLastVertex(int leaderLineIndex, Point3d point) { AssertWriteEnabled(); LineAt(leaderLineIndex).Add(point); }
        public int VerticesCount(int leaderLineIndex) => LineAt(leaderLineIndex).Count;
        public Point3d GetVertex(int leaderLineIndex, int index) => LineAt(leaderLineIndex)[index];

        internal override List<Seg> OutlineSegs()
        {
            var r = new List<Seg>();
            foreach (var l in leaderLines)
            {
                for (int i = 0; i + 1 < l.Count; i++) r.Add(Seg.Line(l[i], l[i + 1]));
                if (l.Count == 1) r.Add(Seg.Line(l[0], l[0]));
            }
            if (mtext != null && contentType == ContentType.MTextContent && !string.IsNullOrEmpty(mtext.contents)) r.AddRange(mtext.OutlineSegs());
            return r;
        }

        internal override List<Seg> PlotSegs()
        {
            var r = new List<Seg>();
            foreach (var l in leaderLines) for (int i = 0; i + 1 < l.Count; i++) r.Add(Seg.Line(l[i], l[i + 1]));
            return r;
        }

        internal override void TransformCore(Matrix3d m)
        {
            foreach (var l in leaderLines) for (int i = 0; i < l.Count; i++) l[i] = l[i].TransformBy(m);
            if (mtext != null) mtext.TransformCore(m);
        }

        internal override IEnumerable<Entity> ExplodeCore()
        {
            var r = new List<Entity>();
            foreach (var l in leaderLines)
            {
                if (l.Count < 2) continue;
                var pl = new Polyline();
                for (int i = 0; i < l.Count; i++) pl.AddVertexAt(i, new Point2d(l[i].X, l[i].Y), 0, 0, 0);
                pl.CopyProps(this);
                r.Add(pl);
            }
            if (mtext != null && contentType == ContentType.MTextContent) { var t = (MText)mtext.Clone(); t.CopyProps(this); r.Add(t); }
            return r;
        }

    }
}

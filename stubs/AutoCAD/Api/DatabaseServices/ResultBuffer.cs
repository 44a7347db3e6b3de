// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices TypedValue, ResultBuffer, DxfCode): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    [Serializable]
    public struct TypedValue : IEquatable<TypedValue>
    {
        private readonly short _typeCode;
        private readonly object _value;

        public TypedValue(int typeCode) { _typeCode = (short)typeCode; _value = null; }
        public TypedValue(int typeCode, object value) { _typeCode = (short)typeCode; _value = value; }

        public short TypeCode => _typeCode;
        public object Value => _value;

        public bool Equals(TypedValue other) => _typeCode == other._typeCode && Equals(_value, other._value);
        public override bool Equals(object obj) => obj is TypedValue t && Equals(t);
        public override int GetHashCode() => _typeCode ^ (_value?.GetHashCode() ?? 0);
        public static bool operator ==(TypedValue a, TypedValue b) => a.Equals(b);
        public static bool operator !=(TypedValue a, TypedValue b) => !a.Equals(b);
        public override string ToString() => "(" + _typeCode.ToString(CultureInfo.InvariantCulture) + "," + Convert.ToString(_value, CultureInfo.InvariantCulture) + ")";
    }

    [Serializable]
    public sealed class ResultBuffer : DisposableWrapper, IEnumerable<TypedValue>
    {
        internal readonly List<TypedValue> Values = new List<TypedValue>();

        public ResultBuffer() { }
        public ResultBuffer(params TypedValue[] values) { if (values != null) Values.AddRange(values); }

        public void Add(TypedValue value) => Values.Add(value);
        public TypedValue[] AsArray() => Values.ToArray();
        public List<TypedValue>.Enumerator GetEnumerator() => Values.GetEnumerator();
        IEnumerator<TypedValue> IEnumerable<TypedValue>.GetEnumerator() => Values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => Values.GetEnumerator();

        public override bool Equals(object obj)
        {
            if (!(obj is ResultBuffer rb) || rb.Values.Count != Values.Count) return false;
            for (int i = 0; i < Values.Count; i++) if (!Values[i].Equals(rb.Values[i])) return false;
            return true;
        }
        public override int GetHashCode() => Values.Count;
        public override string ToString() => "(" + string.Join("", Values) + ")";
    }

    public enum DxfCode
    {
        Invalid = -9999,
        XDictionary = -6,
        PReactors = -5,
        Operator = -4,
        XDataStart = -3,
        FirstEntityId = -2,
        HeaderId = -2,
        End = -1,
        Start = 0,
        Text = 1,
        XRefPath = 1,
        ShapeName = 2,
        BlockName = 2,
        AttributeTag = 2,
        SymbolTableName = 2,
        MstyleName = 2,
        SymbolTableRecordName = 2,
        AttributePrompt = 3,
        DimStyleName = 3,
        LinetypeProse = 3,
        TextFontFile = 3,
        Description = 3,
        DimPostString = 3,
        TextBigFontFile = 4,
        DimensionAlternativePrefixSuffix = 4,
        CLShapeName = 4,
        SymbolTableRecordComments = 4,
        Handle = 5,
        DimensionBlock = 5,
        LinetypeName = 6,
        DimBlk1 = 6,
        TextStyleName = 7,
        DimBlk2 = 7,
        LayerName = 8,
        CLShapeText = 9,
        XCoordinate = 10,
        YCoordinate = 20,
        ZCoordinate = 30,
        Elevation = 38,
        Thickness = 39,
        Real = 40,
        TxtSize = 40,
        TxtStyleXScale = 41,
        ViewWidth = 41,
        ViewportAspect = 41,
        TxtStylePSize = 42,
        ViewLensLength = 42,
        ViewFrontClip = 43,
        ViewBackClip = 44,
        ShapeXOffset = 44,
        ShapeYOffset = 45,
        ViewHeight = 45,
        ShapeScale = 46,
        PixelScale = 47,
        LinetypeScale = 48,
        DashLength = 49,
        MlineOffset = 49,
        LinetypeElement = 49,
        Angle = 50,
        ViewportSnapAngle = 50,
        ViewportTwist = 51,
        Visibility = 60,
        LayerLinetype = 61,
        Color = 62,
        HasSubentities = 66,
        ViewportVisibility = 67,
        ViewportActive = 68,
        ViewportNumber = 69,
        Int16 = 70,
        ViewMode = 71,
        TxtStyleFlags = 71,
        RegAppFlags = 71,
        ViewportCircleSides = 72,
        LinetypeAlign = 72,
        ViewportSnap = 73,
        LinetypePdc = 73,
        ViewportSnapStyle = 74,
        ViewportGrid = 76,
        ViewportSnapPair = 78,
        Int32 = 90,
        Subclass = 100,
        EmbeddedObjectStart = 101,
        ControlString = 102,
        DimVarHandle = 105,
        UcsOrg = 110,
        UcsOrientationX = 111,
        UcsOrientationY = 112,
        XReal = 140,
        ViewBrightness = 141,
        ViewContrast = 142,
        Int64 = 160,
        XInt16 = 170,
        NormalX = 210,
        NormalY = 220,
        NormalZ = 230,
        XXInt16 = 270,
        Int8 = 280,
        RenderMode = 281,
        Bool = 290,
        XTextString = 300,
        BinaryChunk = 310,
        ArbitraryHandle = 320,
        SoftPointerId = 330,
        HardPointerId = 340,
        SoftOwnershipId = 350,
        HardOwnershipId = 360,
        LineWeight = 370,
        PlotStyleNameType = 380,
        PlotStyleNameId = 390,
        ExtendedInt16 = 400,
        LayoutName = 410,
        ColorRgb = 420,
        ColorName = 430,
        Alpha = 440,
        GradientObjType = 450,
        GradientPatType = 451,
        GradientTintType = 452,
        GradientColCount = 453,
        GradientAngle = 460,
        GradientShift = 461,
        GradientTintVal = 462,
        GradientColVal = 463,
        GradientName = 470,
        Comment = 999,
        ExtendedDataAsciiString = 1000,
        ExtendedDataRegAppName = 1001,
        ExtendedDataControlString = 1002,
        ExtendedDataLayerName = 1003,
        ExtendedDataBinaryChunk = 1004,
        ExtendedDataHandle = 1005,
        ExtendedDataXCoordinate = 1010,
        ExtendedDataYCoordinate = 1020,
        ExtendedDataZCoordinate = 1030,
        ExtendedDataWorldXCoordinate = 1011,
        ExtendedDataWorldYCoordinate = 1021,
        ExtendedDataWorldZCoordinate = 1031,
        ExtendedDataWorldXDisp = 1012,
        ExtendedDataWorldYDisp = 1022,
        ExtendedDataWorldZDisp = 1032,
        ExtendedDataWorldXDir = 1013,
        ExtendedDataWorldYDir = 1023,
        ExtendedDataWorldZDir = 1033,
        ExtendedDataReal = 1040,
        ExtendedDataDist = 1041,
        ExtendedDataScale = 1042,
        ExtendedDataInteger16 = 1070,
        ExtendedDataInteger32 = 1071,
    }
}

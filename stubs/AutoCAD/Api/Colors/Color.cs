// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Colors): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.Colors
{
    public enum ColorMethod
    {
        ByLayer = 192,
        ByBlock = 193,
        ByColor = 194,
        ByAci = 195,
        ByPen = 196,
        Foreground = 197,
        LayerOff = 198,
        LayerFrozen = 199,
        None = 200,
    }

    // Immutable colour value: an ACI index (1..255), ByLayer (256), ByBlock (0), or a true colour.
    [Serializable]
    public sealed class Color : RXObject
    {
        private readonly ColorMethod _method;
        private readonly short _index;
        private readonly byte _r, _g, _b;

        private Color(ColorMethod method, short index, byte r, byte g, byte b) { _method = method; _index = index; _r = r; _g = g; _b = b; }

        public static Color FromColorIndex(ColorMethod colorMethod, short colorIndex)
        {
            if (colorMethod == ColorMethod.ByLayer || colorIndex == 256) return new Color(ColorMethod.ByLayer, 256, 0, 0, 0);
            if (colorMethod == ColorMethod.ByBlock || colorIndex == 0) return new Color(ColorMethod.ByBlock, 0, 0, 0, 0);
            if (colorIndex < 0 || colorIndex > 256) throw new Runtime.Exception(ErrorStatus.InvalidInput);
            return new Color(ColorMethod.ByAci, colorIndex, 0, 0, 0);
        }

        public static Color FromRgb(byte red, byte green, byte blue) => new Color(ColorMethod.ByColor, -1, red, green, blue);

        public ColorMethod ColorMethod => _method;
        public short ColorIndex => _method == ColorMethod.ByColor ? (short)7 : _index;
        public bool IsByLayer => _method == ColorMethod.ByLayer;
        public bool IsByBlock => _method == ColorMethod.ByBlock;
        public bool IsByAci => _method == ColorMethod.ByAci;
        public byte Red => _r;
        public byte Green => _g;
        public byte Blue => _b;

        public override object Clone() => this;

        public override bool Equals(object obj) =>
            obj is Color c && c._method == _method && c._index == _index && c._r == _r && c._g == _g && c._b == _b;
        public override int GetHashCode() => ((int)_method * 1000 + _index) ^ (_r << 16 | _g << 8 | _b);

        public override string ToString()
        {
            switch (_method)
            {
                case ColorMethod.ByLayer: return "BYLAYER";
                case ColorMethod.ByBlock: return "BYBLOCK";
                case ColorMethod.ByColor: return _r + "," + _g + "," + _b;
                default: return _index.ToString();
            }
        }
    }
}

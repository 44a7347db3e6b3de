// Stand-in for the AutoCAD .NET API (internal utilities), not AutoCAD: the console host has no drawing view to focus.
namespace Autodesk.AutoCAD.Internal
{
    public static class Utils
    {
        public static void SetFocusToDwgView() { }
    }
}

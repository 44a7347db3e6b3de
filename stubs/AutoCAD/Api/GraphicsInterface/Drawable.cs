// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.GraphicsInterface.Drawable): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.GraphicsInterface
{
    [Serializable]
    public abstract class Drawable : RXObject
    {
        public virtual bool IsPersistent => false;
    }
}

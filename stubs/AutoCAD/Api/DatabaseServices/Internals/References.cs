// Stand-in for AutoCAD's .NET API (which objects of a drawing are in use, for Purge): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace AcStandIn.Internals
{
    internal static class References
    {
        internal static HashSet<long> Used(DbStore s)
        {
            var used = new HashSet<long>
            {
                s.ModelSpace, s.PaperSpace, s.Clayer, s.Dimstyle, s.Textstyle, s.Celtype, s.Continuous, s.ByLayer, s.ByBlock,
            };
            var layerNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "0", "Defpoints" };
            var linetypeNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var apps = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "ACAD" };
            foreach (var o in s.Objects.Values)
            {
                if (o.erased) continue;
                if (o.xdata != null)
                    foreach (var tv in o.xdata) if (tv.TypeCode == (short)DxfCode.ExtendedDataRegAppName) apps.Add(Convert.ToString(tv.Value));
                if (o is Layout lay) used.Add(lay.BlockTableRecordIdValue);
                if (o is LayerTableRecord lr && lr.linetype != 0) used.Add(lr.linetype);
                if (!(o is Entity e)) continue;
                if (o.ownerHandle == 0) continue;
                layerNames.Add(e.layer);
                linetypeNames.Add(e.linetype);
                if (e is BlockReference br && br.btrId.Store == s)
                {
                    used.Add(br.btrId.HandleValue);
                    var def = br.Definition;
                    if (def != null && def.dynamicSource != 0) used.Add(def.dynamicSource);
                }
                if (e is DBText t && t.textStyle != 0) used.Add(t.textStyle);
                if (e is MText m && m.textStyle != 0) used.Add(m.textStyle);
                if (e is Dimension d && d.dimStyle != 0) used.Add(d.dimStyle);
            }
            foreach (var o in s.Objects.Values)
            {
                if (o.erased) continue;
                if (o is LayerTableRecord l && layerNames.Contains(l.name)) used.Add(l.handle);
                if (o is LinetypeTableRecord lt && linetypeNames.Contains(lt.name)) used.Add(lt.handle);
                if (o is RegAppTableRecord ra && apps.Contains(ra.name)) used.Add(ra.handle);
                if (o is BlockTableRecord b && b.IsLayout) used.Add(b.handle);
            }
            return used;
        }
    }
}

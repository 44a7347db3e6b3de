// Stand-in for RhinoCommon (the Rhino API), not Rhino: Rhino.Runtime.CommonObject (JSON round trip) and Rhino.FileIO.
// Documents are saved in the stand-in's own file format (JSON text), not in the 3dm format.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.Geometry;
using RhinoStandIn;
using Dict = System.Collections.Generic.Dictionary<string, object>;

namespace Rhino.Runtime
{
    public abstract class CommonObject : IDisposable
    {
        public virtual bool IsValid => true;
        public string ToJSON(FileIO.SerializationOptions options) => Json.Write(ArchiveFormat.Write(this));
        public static CommonObject FromJSON(string json)
        {
            if (string.IsNullOrWhiteSpace(json)) return null;
            try { return ArchiveFormat.Read(Json.O(Json.Parse(json))); }
            catch (FormatException) { return null; }
        }
        public void Dispose() { }
    }
}

namespace Rhino.FileIO
{
    public class SerializationOptions
    {
        public SerializationOptions() { }
    }

    public class FileReadOptions
    {
        public FileReadOptions() { }
        public bool ImportMode { get; set; }
        public bool ImportReferenceMode { get; set; }
        public bool OpenMode { get; set; }
    }

    public class FileWriteOptions
    {
        public FileWriteOptions() { }
    }

    /// <summary>Reads the plug-in data chunks of a document file: version pairs and dictionaries, in the order written.</summary>
    public class BinaryArchiveReader
    {
        readonly List<object> m_items; int m_pos;
        internal BinaryArchiveReader(List<object> items) { m_items = items ?? new List<object>(); }
        object Next() { if (m_pos >= m_items.Count) throw new IOException("Read past the end of the plug-in data."); return m_items[m_pos++]; }
        public void Read3dmChunkVersion(out int major, out int minor)
        {
            var d = Json.O(Next()); if (d == null || (string)Json.Get(d, "t") != "version") throw new IOException("A chunk version was expected.");
            major = Json.I(d["major"]); minor = Json.I(d["minor"]);
        }
        public ArchivableDictionary ReadDictionary()
        {
            var d = Json.O(Next()); if (d == null || (string)Json.Get(d, "t") != "dict") throw new IOException("A dictionary was expected.");
            return ArchiveFormat.ReadDictionary(Json.O(d["v"]));
        }
    }

    /// <summary>Writes plug-in data chunks of a document file.</summary>
    public class BinaryArchiveWriter
    {
        internal readonly List<object> m_items = new List<object>();
        internal BinaryArchiveWriter() { }
        public void Write3dmChunkVersion(int major, int minor) => m_items.Add(new Dict { ["t"] = "version", ["major"] = major, ["minor"] = minor });
        public void WriteDictionary(ArchivableDictionary dictionary) => m_items.Add(new Dict { ["t"] = "dict", ["v"] = ArchiveFormat.WriteDictionary(dictionary) });
    }

    /// <summary>The document file of the stand-in: JSON with layers, groups, objects, plug-in data and a preview image.</summary>
    public class File3dm
    {
        internal const string FormatName = "RhinoStandIn document";

        File3dm() { }

        /// <summary>The preview image stored in the file, or null when the file has none or is not a stand-in document.</summary>
        public static Bitmap ReadPreviewImage(string path)
        {
            try
            {
                var d = Load(path);
                if (!(Json.Get(d, "preview") is string b64)) return null;
                using (var ms = new MemoryStream(Convert.FromBase64String(b64))) return new Bitmap(Image.FromStream(ms));
            }
            catch (Exception) { return null; }
        }

        static Dict Load(string path)
        {
            var d = Json.O(Json.Parse(File.ReadAllText(path)));
            if (d == null || (string)Json.Get(d, "format") != FormatName) throw new IOException($"'{path}' is not a document of the Rhino stand-in.");
            return d;
        }

        /// <summary>Writes the document (and each plug-in's data) to path.</summary>
        internal static void Write(RhinoDoc doc, string path, IEnumerable<PlugIns.PlugIn> plugins)
        {
            var d = new Dict
            {
                ["format"] = FormatName, ["version"] = 1,
                ["units"] = doc.ModelUnitSystem.ToString(), ["tolerance"] = doc.ModelAbsoluteTolerance,
                ["currentLayer"] = doc.m_currentLayer,
                ["layers"] = doc.m_layers.Select(l => (object)ArchiveFormat.Write(l)).ToList(),
                ["groups"] = doc.m_groups.Select(g => (object)g.Name).ToList(),
                ["objects"] = doc.m_objects.Select(o => (object)new Dict { ["id"] = o.Id.ToString(), ["geometry"] = ArchiveFormat.Write(o.Geometry), ["attributes"] = ArchiveFormat.Write(o.Attributes) }).ToList(),
            };
            var pdata = new Dict();
            foreach (var p in plugins)
            {
                var opts = new FileWriteOptions();
                if (!p.CallShouldWrite(opts)) continue;
                var w = new BinaryArchiveWriter();
                p.CallWriteDocument(doc, w, opts);
                pdata[p.Id.ToString()] = w.m_items;
            }
            d["plugins"] = pdata;
            var preview = Preview(doc);
            if (preview != null) d["preview"] = preview;
            File.WriteAllText(path, Json.Write(d));
        }

        /// <summary>Reads a stand-in document into doc (adding to it when importing); plug-ins read their data on open.</summary>
        internal static bool ReadInto(RhinoDoc doc, string path, bool import, IEnumerable<PlugIns.PlugIn> plugins = null)
        {
            var d = Load(path);
            var layerMap = new Dictionary<int, int>();
            var layers = Json.L(d["layers"]).Select(x => (Layer)ArchiveFormat.Read(Json.O(x))).ToList();
            var idMap = new Dictionary<Guid, Guid>();
            for (int i = 0; i < layers.Count; i++)
            {
                var l = layers[i];
                // parents are written before their children
                if (l.ParentLayerId != Guid.Empty && idMap.TryGetValue(l.ParentLayerId, out var np)) l.ParentLayerId = np;
                l.m_doc = doc;
                int existing = doc.Layers.FindByFullPath(l.FullPath, -1);
                if (existing < 0) existing = doc.Layers.Add(l);
                if (existing < 0) existing = doc.m_currentLayer;
                idMap[layers[i].Id] = doc.Layers[existing].Id;
                layerMap[i] = existing;
            }
            var groupMap = new Dictionary<int, int>(); var gnames = Json.L(Json.Get(d, "groups"));
            for (int i = 0; i < gnames.Count; i++)
            {
                string n = (string)gnames[i]; int gi = doc.Groups.FindName(n)?.Index ?? doc.Groups.Add(import ? null : n);
                groupMap[i] = gi;
            }
            foreach (var o in Json.L(d["objects"]))
            {
                var od = Json.O(o);
                var g = ArchiveFormat.Read(Json.O(od["geometry"])) as GeometryBase;
                var a = ArchiveFormat.Read(Json.O(od["attributes"])) as ObjectAttributes ?? new ObjectAttributes();
                if (g == null) continue;
                a.LayerIndex = layerMap.TryGetValue(a.LayerIndex, out int li) ? li : doc.m_currentLayer;
                a.m_groups = a.m_groups.Select(x => groupMap.TryGetValue(x, out int y) ? y : -1).Where(x => x >= 0).ToList();
                Guid.TryParse(Json.Get(od, "id") as string, out Guid id);
                doc.Objects.AddObject(g, a, false, id);
            }
            if (!import)
            {
                if (Json.Get(d, "units") is string u && Enum.TryParse(u, out UnitSystem us)) doc.ModelUnitSystem = us;
                if (Json.Get(d, "tolerance") != null) doc.ModelAbsoluteTolerance = Json.D(d["tolerance"]);
                if (Json.Get(d, "currentLayer") != null && doc.Layers[layerMap.TryGetValue(Json.I(d["currentLayer"]), out int cl) ? cl : 0] != null) doc.m_currentLayer = cl;
                if (plugins != null && Json.Get(d, "plugins") is Dict pdata)
                    foreach (var p in plugins)
                        if (pdata.TryGetValue(p.Id.ToString(), out var items))
                            p.CallReadDocument(doc, new BinaryArchiveReader(Json.L(items)), new FileReadOptions { OpenMode = true });
            }
            return true;
        }

        /// <summary>A small top view of the objects (their sampled points), as a PNG in base 64.</summary>
        static string Preview(RhinoDoc doc)
        {
            try
            {
                var pts = doc.m_objects.Where(o => !o.IsHidden).Select(o => o.Geometry.BoxPoints().ToList()).ToList();
                var box = new BoundingBox(pts.SelectMany(p => p));
                using (var bmp = new Bitmap(160, 120))
                using (var g = Graphics.FromImage(bmp))
                {
                    g.Clear(Color.White);
                    if (box.IsValid)
                    {
                        double w = Math.Max(box.Max.X - box.Min.X, 1e-9), h = Math.Max(box.Max.Y - box.Min.Y, 1e-9), s = Math.Min(150 / w, 110 / h);
                        foreach (var list in pts)
                        {
                            var ps = list.Select(p => new PointF((float)(5 + (p.X - box.Min.X) * s), (float)(115 - (p.Y - box.Min.Y) * s))).ToArray();
                            if (ps.Length > 1) g.DrawLines(Pens.Black, ps); else if (ps.Length == 1) g.FillRectangle(Brushes.Black, ps[0].X - 1, ps[0].Y - 1, 3, 3);
                        }
                    }
                    using (var ms = new MemoryStream()) { bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png); return Convert.ToBase64String(ms.ToArray()); }
                }
            }
            catch (Exception) { return null; }
        }
    }
}

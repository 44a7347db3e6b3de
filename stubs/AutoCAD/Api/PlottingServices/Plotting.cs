// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.PlottingServices): not AutoCAD; in-memory, for running the suite under Mono.
// Plotting to a file writes one PDF per document through PDFsharp: the lines of the plotted entities, in black.
using System;
using System.Collections.Generic;
using System.IO;
using AcStandIn.Internals;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using PdfSharp.Drawing;
using PdfSharp.Pdf;

namespace Autodesk.AutoCAD.PlottingServices
{
    public enum MatchingPolicy { MatchDisabled = 1, MatchEnabled = 2, MatchEnabledCustom = 3, MatchEnabledTmpCustom = 4 }
    public enum ProcessPlotState { NotPlotting = 0, ForegroundPlotting = 1, BackgroundPlotting = 2 }

    public class PlotInfo : RXObject
    {
        public PlotInfo() { }

        public ObjectId Layout { get; set; }
        public PlotSettings OverrideSettings { get; set; }
        public PlotSettings ValidatedSettings { get; internal set; }
        public bool IsValidated { get; internal set; }
        public string DeviceOverride { get; set; }

        internal PlotSettings Effective => ValidatedSettings ?? OverrideSettings ?? Layout.Resolve() as PlotSettings;
    }

    public class PlotInfoValidator : RXObject
    {
        public PlotInfoValidator() { }

        public MatchingPolicy MediaMatchingPolicy { get; set; } = MatchingPolicy.MatchDisabled;

        public void Validate(PlotInfo info)
        {
            if (info == null) throw new ArgumentNullException(nameof(info));
            if (info.Layout.IsNull || !(info.Layout.Resolve() is Layout)) throw new Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput: layout");
            var ps = info.OverrideSettings ?? (PlotSettings)info.Layout.Resolve();
            if (!Media.Has(ps.CanonicalMediaName) && MediaMatchingPolicy == MatchingPolicy.MatchDisabled)
                throw new Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput: media");
            info.ValidatedSettings = ps;
            info.IsValidated = true;
        }
    }

    public class PlotPageInfo : RXObject
    {
        public PlotPageInfo() { }
        public int EntityCount { get; internal set; }
    }

    public class PlotProgressDialog : RXObject
    {
        public PlotProgressDialog(bool isPreview, int numberOfSheets, bool showCancelSheetButton) { }
    }

    public static class PlotFactory
    {
        public static ProcessPlotState ProcessPlotState => PlotEngine.Active ? ProcessPlotState.ForegroundPlotting : ProcessPlotState.NotPlotting;
        public static PlotEngine CreatePublishEngine() => new PlotEngine();
        public static PlotEngine CreatePreviewEngine(int flags) => new PlotEngine();
    }

    public class PlotEngine : DisposableWrapper
    {
        internal static bool Active;

        private PdfDocument _pdf;
        private string _fileName;
        private bool _toFile;
        private PlotInfo _info;
        private PdfPage _page;
        private PlotPageInfo _pageInfo;

        internal PlotEngine() { }

        public bool IsBackgroundPackaging => false;

        public void BeginPlot(PlotProgressDialog plotProgress, object parameters) { Active = true; }

        public void BeginDocument(PlotInfo plotInfo, string documentName, object parameters, int copies, bool plotToFile, string fileName)
        {
            _info = plotInfo ?? throw new ArgumentNullException(nameof(plotInfo));
            _toFile = plotToFile;
            _fileName = fileName;
            _pdf = new PdfDocument();
            _pdf.Info.Title = Path.GetFileNameWithoutExtension(documentName ?? "Drawing");
            _pdf.Info.Creator = "AcStandIn plot";
        }

        public void BeginPage(PlotPageInfo pageInfo, PlotInfo plotInfo, bool lastPage, object parameters)
        {
            if (_pdf == null) throw new Runtime.Exception(ErrorStatus.NotApplicable, "BeginDocument first");
            _info = plotInfo ?? _info;
            _pageInfo = pageInfo;
            var ps = _info.Effective ?? throw new Runtime.Exception(ErrorStatus.InvalidInput, "no plot settings");
            var size = Media.SizeMm(ps.CanonicalMediaName);
            _page = _pdf.AddPage();
            _page.Width = XUnit.FromMillimeter(size.Item1);
            _page.Height = XUnit.FromMillimeter(size.Item2);
        }

        public void BeginGenerateGraphics(object parameters)
        {
            if (_page == null) throw new Runtime.Exception(ErrorStatus.NotApplicable, "BeginPage first");
            var ps = _info.Effective;
            var layout = _info.Layout.Resolve() as Layout;
            var btr = layout?.BlockTableRecordId.Resolve() as BlockTableRecord;
            if (btr == null) return;
            var entities = DrawOrder(btr);
            int drawn = PlotPage.Draw(_page, ps, entities);
            if (_pageInfo != null) _pageInfo.EntityCount = drawn;
        }

        private static List<Entity> DrawOrder(BlockTableRecord btr)
        {
            var r = new List<Entity>();
            var layers = btr.store.Get<LayerTable>(btr.store.LayerTable);
            var order = ((DrawOrderTable)btr.DrawOrderTableId.Resolve()).GetFullDrawOrder(0);
            foreach (ObjectId id in order)
            {
                if (!(id.Resolve() is Entity e) || e.erased || !e.visible) continue;
                var layer = layers?.Find(e.layer);
                if (layer != null && (layer.isOff || layer.isFrozen || !layer.isPlottable)) continue;
                r.Add(e);
            }
            return r;
        }

        public void EndGenerateGraphics(object parameters) { }
        public void EndPage(object parameters) { _page = null; }

        public void EndDocument(object parameters)
        {
            if (_pdf != null && _toFile && !string.IsNullOrEmpty(_fileName))
            {
                var dir = Path.GetDirectoryName(Path.GetFullPath(_fileName));
                if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
                if (_pdf.PageCount == 0) _pdf.AddPage();
                _pdf.Save(_fileName);
            }
            _pdf = null;
        }

        public void EndPlot(object parameters) { Active = false; }

        protected override void Dispose(bool disposing) { _pdf = null; Active = false; }
    }

    // Maps the plotted area of model space onto the paper and draws the entities' outlines.
    internal static class PlotPage
    {
        internal static int Draw(PdfPage page, PlotSettings ps, List<Entity> entities)
        {
            double pw = page.Width.Millimeter, ph = page.Height.Millimeter;
            Extents3d? window = null;
            if (ps.PlotType == PlotType.Window)
            {
                var w = ps.PlotWindowArea;
                window = new Extents3d(new Point3d(Math.Min(w.MinPoint.X, w.MaxPoint.X), Math.Min(w.MinPoint.Y, w.MaxPoint.Y), 0),
                                       new Point3d(Math.Max(w.MinPoint.X, w.MaxPoint.X), Math.Max(w.MinPoint.Y, w.MaxPoint.Y), 0));
            }
            var plotted = new List<Entity>();
            Extents3d all = default;
            bool any = false;
            foreach (var e in entities)
            {
                Extents3d x;
                try { x = e.GeometricExtents; } catch (Runtime.Exception) { continue; }
                if (window.HasValue && (x.MaxPoint.X < window.Value.MinPoint.X || x.MinPoint.X > window.Value.MaxPoint.X ||
                                        x.MaxPoint.Y < window.Value.MinPoint.Y || x.MinPoint.Y > window.Value.MaxPoint.Y)) continue;
                plotted.Add(e);
                if (!any) { all = x; any = true; } else all.AddExtents(x);
            }
            var area = window ?? (any ? all : new Extents3d(Point3d.Origin, new Point3d(1, 1, 0)));
            bool turn = ps.PlotRotation == PlotRotation.Degrees090 || ps.PlotRotation == PlotRotation.Degrees270;
            double aw = Math.Max(1e-9, area.MaxPoint.X - area.MinPoint.X), ah = Math.Max(1e-9, area.MaxPoint.Y - area.MinPoint.Y);
            double rw = turn ? ah : aw, rh = turn ? aw : ah;
            double scale = ps.UseStandardScale && ps.StdScaleType == StdScaleType.ScaleToFit || !ps.UseStandardScale ? Math.Min(pw / rw, ph / rh) : 1.0;
            double ox = ps.PlotCentered ? (pw - rw * scale) / 2 : ps.PlotOrigin.X;
            double oy = ps.PlotCentered ? (ph - rh * scale) / 2 : ps.PlotOrigin.Y;

            // model -> paper millimetres (origin lower left), then to PDF points (origin upper left)
            Func<Point3d, XPoint> toPage = p =>
            {
                double x = p.X - area.MinPoint.X, y = p.Y - area.MinPoint.Y;
                double u, v;
                switch (ps.PlotRotation)
                {
                    case PlotRotation.Degrees090: u = ah - y; v = x; break;
                    case PlotRotation.Degrees180: u = aw - x; v = ah - y; break;
                    case PlotRotation.Degrees270: u = y; v = aw - x; break;
                    default: u = x; v = y; break;
                }
                double mx = ox + u * scale, my = oy + v * scale;
                return new XPoint(XUnit.FromMillimeter(mx).Point, XUnit.FromMillimeter(ph - my).Point);
            };

            using (var gfx = XGraphics.FromPdfPage(page))
            {
                var pen = new XPen(XColors.Black, 0.5);
                foreach (var e in plotted)
                {
                    foreach (var s in e.PlotSegs())
                    {
                        var pts = Geo.Sample(new[] { s });
                        for (int i = 0; i + 1 < pts.Count; i++) gfx.DrawLine(pen, toPage(pts[i]), toPage(pts[i + 1]));
                    }
                }
            }
            return plotted.Count;
        }
    }
}

// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices layouts and plot settings): not AutoCAD; in-memory, for running the suite under Mono.
using System;
using System.Collections.Specialized;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum PlotType { Display = 0, Extents = 1, Limits = 2, View = 3, Window = 4, Layout = 5 }
    public enum PlotRotation { Degrees000 = 0, Degrees090 = 1, Degrees180 = 2, Degrees270 = 3 }

    public enum StdScaleType
    {
        ScaleToFit = 0,
        StdScale1To128 = 1, StdScale1To64 = 2, StdScale1To32 = 3, StdScale1To16 = 4, StdScale3To32 = 5, StdScale1To8 = 6,
        StdScale3To16 = 7, StdScale1To4 = 8, StdScale3To8 = 9, StdScale1To2 = 10, StdScale3To4 = 11, StdScale1To1 = 12,
        StdScale3To1 = 13, StdScale6To1 = 14, StdScale12To1 = 15, StdScale1And1To2 = 16, StdScale1To1Metric = 16,
    }

    [Serializable]
    public class PlotSettings : DBObject
    {
        internal bool modelType;
        internal string plotSettingsName = "";
        internal string plotConfigurationName = "None";
        internal string canonicalMediaName = "ISO_A4_(210.00_x_297.00_MM)";
        internal string styleSheet = "";
        internal PlotType plotType = PlotType.Extents;
        internal PlotRotation plotRotation = PlotRotation.Degrees000;
        internal Extents2d plotWindowArea;
        internal bool useStandardScale = true, plotCentered;
        internal StdScaleType stdScaleType = StdScaleType.ScaleToFit;
        internal Point2d plotOrigin;

        public PlotSettings(bool modelType) { this.modelType = modelType; }

        public bool ModelType => modelType;
        public string PlotSettingsName { get => plotSettingsName; set => Set(ref plotSettingsName, value); }
        public string PlotConfigurationName => plotConfigurationName;
        public string CanonicalMediaName => canonicalMediaName;
        public string CurrentStyleSheet => styleSheet;
        public PlotType PlotType => plotType;
        public PlotRotation PlotRotation => plotRotation;
        public Extents2d PlotWindowArea => plotWindowArea;
        public bool UseStandardScale => useStandardScale;
        public StdScaleType StdScaleType => stdScaleType;
        public bool PlotCentered => plotCentered;
        public Point2d PlotOrigin => plotOrigin;

        public void CopyFrom(RXObject other)
        {
            if (!(other is PlotSettings o)) throw new Runtime.Exception(ErrorStatus.InvalidInput);
            AssertWriteEnabled();
            plotSettingsName = o.plotSettingsName;
            plotConfigurationName = o.plotConfigurationName;
            canonicalMediaName = o.canonicalMediaName;
            styleSheet = o.styleSheet;
            plotType = o.plotType;
            plotRotation = o.plotRotation;
            plotWindowArea = o.plotWindowArea;
            useStandardScale = o.useStandardScale;
            plotCentered = o.plotCentered;
            stdScaleType = o.stdScaleType;
            plotOrigin = o.plotOrigin;
        }
    }

    [Serializable]
    public class Layout : PlotSettings
    {
        internal string layoutName = "";
        internal int tabOrder;
        internal long BlockTableRecordIdValue;

        public Layout() : base(false) { }

        internal void SetModelType(bool model) { modelType = model; }

        public string LayoutName { get => layoutName; set => Set(ref layoutName, value); }
        public int TabOrder { get => tabOrder; set => Set(ref tabOrder, value); }
        public ObjectId BlockTableRecordId => store == null ? ObjectId.Null : store.Id(BlockTableRecordIdValue);

        internal override void RemapIds(AcStandIn.Internals.IdMap map)
        {
            if (BlockTableRecordIdValue != 0) BlockTableRecordIdValue = map.Handle(BlockTableRecordIdValue);
        }
    }

    public class LayoutManager : RXObject
    {
        private static readonly LayoutManager _current = new LayoutManager();

        public static LayoutManager Current => _current;

        private static Database Db => HostApplicationServices.WorkingDatabase ?? throw new Runtime.Exception(ErrorStatus.NoInputFiles, "no working database");

        public string CurrentLayout
        {
            get => Db.Store.CurrentLayout ?? "Model";
            set
            {
                GetLayoutId(value);
                Db.Store.CurrentLayout = value;
                Db.TileMode = string.Equals(value, "Model", StringComparison.OrdinalIgnoreCase);
            }
        }

        public ObjectId GetLayoutId(string name)
        {
            var db = Db;
            var dict = db.Store.Get<DBDictionary>(db.Store.LayoutDictionary);
            if (dict != null && dict.Contains(name)) return dict.GetAt(name);
            throw new Runtime.Exception(ErrorStatus.KeyNotFound, "eKeyNotFound");
        }
    }

    public class PlotSettingsValidator : RXObject
    {
        private static readonly PlotSettingsValidator _current = new PlotSettingsValidator();

        public static PlotSettingsValidator Current => _current;

        public StringCollection GetCanonicalMediaNameList(PlotSettings plotSet)
        {
            var r = new StringCollection();
            r.AddRange(AcStandIn.Internals.Media.CanonicalNames);
            return r;
        }

        public string GetLocaleMediaName(PlotSettings plotSet, string canonicalName) => AcStandIn.Internals.Media.LocaleName(canonicalName);

        public void RefreshLists(PlotSettings plotSet) { }

        public void SetCurrentStyleSheet(PlotSettings plotSet, string styleSheetName) => With(plotSet, () => plotSet.styleSheet = styleSheetName);

        public void SetPlotCentered(PlotSettings plotSet, bool isCentered) => With(plotSet, () => plotSet.plotCentered = isCentered);

        public void SetPlotConfigurationName(PlotSettings plotSet, string plotDeviceName, string mediaName)
        {
            With(plotSet, () =>
            {
                plotSet.plotConfigurationName = plotDeviceName ?? "None";
                if (mediaName != null)
                {
                    if (!AcStandIn.Internals.Media.Has(mediaName)) throw new Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput");
                    plotSet.canonicalMediaName = mediaName;
                }
            });
        }

        public void SetPlotOrigin(PlotSettings plotSet, Point2d origin) => With(plotSet, () => plotSet.plotOrigin = origin);
        public void SetPlotRotation(PlotSettings plotSet, PlotRotation rotationType) => With(plotSet, () => plotSet.plotRotation = rotationType);

        public void SetPlotType(PlotSettings plotSet, PlotType plotType) => With(plotSet, () => plotSet.plotType = plotType);

        public void SetPlotWindowArea(PlotSettings plotSet, Extents2d window) => With(plotSet, () => plotSet.plotWindowArea = window);
        public void SetStdScaleType(PlotSettings plotSet, StdScaleType scaleType) => With(plotSet, () => plotSet.stdScaleType = scaleType);
        public void SetUseStandardScale(PlotSettings plotSet, bool useStandard) => With(plotSet, () => plotSet.useStandardScale = useStandard);

        private static void With(PlotSettings ps, Action change)
        {
            if (ps == null) throw new ArgumentNullException(nameof(ps));
            ps.AssertWriteEnabled();
            change();
        }
    }
}

namespace AcStandIn.Internals
{
    // Paper sizes the stand-in's plot devices offer (ISO A sizes, portrait and full bleed).
    internal static class Media
    {
        private static readonly (string Key, double W, double H)[] Sizes =
        {
            ("A4", 210, 297), ("A3", 297, 420), ("A2", 420, 594), ("A1", 594, 841), ("A0", 841, 1189),
        };

        internal static string[] CanonicalNames
        {
            get
            {
                var r = new System.Collections.Generic.List<string>();
                foreach (var s in Sizes)
                {
                    r.Add(FormattableString.Invariant($"ISO_full_bleed_{s.Key}_({s.H:0.00}_x_{s.W:0.00}_MM)"));
                    r.Add(FormattableString.Invariant($"ISO_full_bleed_{s.Key}_({s.W:0.00}_x_{s.H:0.00}_MM)"));
                    r.Add(FormattableString.Invariant($"ISO_{s.Key}_({s.H:0.00}_x_{s.W:0.00}_MM)"));
                    r.Add(FormattableString.Invariant($"ISO_{s.Key}_({s.W:0.00}_x_{s.H:0.00}_MM)"));
                }
                return r.ToArray();
            }
        }

        internal static bool Has(string name) => Array.Exists(CanonicalNames, n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));

        internal static string LocaleName(string canonical) => (canonical ?? "").Replace("_", " ");

        // Paper width and height in millimetres, as the name gives them.
        internal static Tuple<double, double> SizeMm(string canonical)
        {
            var m = System.Text.RegularExpressions.Regex.Match(canonical ?? "", @"\(([\d.]+)_x_([\d.]+)_MM\)");
            if (m.Success)
                return Tuple.Create(double.Parse(m.Groups[1].Value, System.Globalization.CultureInfo.InvariantCulture),
                                    double.Parse(m.Groups[2].Value, System.Globalization.CultureInfo.InvariantCulture));
            return Tuple.Create(210.0, 297.0);
        }
    }
}

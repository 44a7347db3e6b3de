// Stand-in for RhinoCommon (the Rhino API), not Rhino: command-line input, answered from the console host's lines
// (points "x,y[,z]", numbers, option names with "=value", "#<guid>" ids, "all", "w"/"c" windows, "" for Enter,
// "*cancel*" for Escape).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using RhinoStandIn;

namespace Rhino.Input
{
    public enum GetResult
    {
        NoResult = 0, Cancel = 1, Nothing = 2, Option = 3, Number = 4, Color = 5, Undo = 6, Miss = 7, Point = 8, Point2d = 9,
        Line2d = 10, Rectangle2d = 11, Object = 12, String = 13, CustomMessage = 14, Timeout = 15, Circle = 16, Plane = 17,
        Cylinder = 18, Sphere = 19, Angle = 20, Distance = 21, Direction = 22, Frame = 23, ExitRhino = 0x0FFFFFFF
    }
}

namespace Rhino.Input.Custom
{
    public delegate bool GetObjectGeometryFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex);

    public class OptionDouble
    {
        public OptionDouble(double initialValue) : this(initialValue, double.MinValue, double.MaxValue) { }
        public OptionDouble(double initialValue, double lowerLimit, double upperLimit) { CurrentValue = initialValue; LowerLimit = lowerLimit; UpperLimit = upperLimit; }
        public double CurrentValue { get; set; }
        public double InitialValue => CurrentValue;
        internal double LowerLimit, UpperLimit;
    }

    public class OptionInteger
    {
        public OptionInteger(int initialValue) : this(initialValue, int.MinValue, int.MaxValue) { }
        public OptionInteger(int initialValue, int lowerLimit, int upperLimit) { CurrentValue = initialValue; LowerLimit = lowerLimit; UpperLimit = upperLimit; }
        public int CurrentValue { get; set; }
        internal int LowerLimit, UpperLimit;
    }

    public class OptionToggle
    {
        public OptionToggle(bool initialValue, LocalizeStringPair offValue, LocalizeStringPair onValue) { CurrentValue = initialValue; Off = offValue; On = onValue; }
        public bool CurrentValue { get; set; }
        internal LocalizeStringPair Off, On;
    }

    public class CommandLineOption
    {
        internal enum Kind { Plain, Double, Integer, Toggle, List }
        internal Kind m_kind; internal OptionDouble m_double; internal OptionInteger m_int; internal OptionToggle m_toggle; internal LocalizeStringPair[] m_list;
        internal CommandLineOption(int index, LocalizeStringPair name) { Index = index; m_name = name; }
        readonly LocalizeStringPair m_name;
        public int Index { get; }
        public string EnglishName => m_name.English;
        public string LocalName => m_name.Local;
        public int CurrentListOptionIndex { get; internal set; }
        public string StringOptionValue => m_kind == Kind.List && CurrentListOptionIndex >= 0 && CurrentListOptionIndex < m_list.Length ? m_list[CurrentListOptionIndex].English : null;

        internal string Display()
        {
            switch (m_kind)
            {
                case Kind.Double: return $"{EnglishName}={m_double.CurrentValue.ToString(CultureInfo.InvariantCulture)}";
                case Kind.Integer: return $"{EnglishName}={m_int.CurrentValue}";
                case Kind.Toggle: return $"{EnglishName}={(m_toggle.CurrentValue ? m_toggle.On.English : m_toggle.Off.English)}";
                case Kind.List: return $"{EnglishName}={StringOptionValue}";
                default: return EnglishName;
            }
        }
    }

    public abstract class GetBaseClass : IDisposable
    {
        internal string m_prompt = "";
        internal bool m_acceptNothing, m_acceptNumber, m_acceptZero = true, m_acceptString;
        internal readonly List<CommandLineOption> m_options = new List<CommandLineOption>();
        internal double m_number = RhinoMath.UnsetValue;
        internal Point3d m_point = Point3d.Unset;
        internal CommandLineOption m_option;
        internal string m_string;
        internal GetResult m_result = GetResult.NoResult;

        public void SetCommandPrompt(string prompt) => m_prompt = prompt ?? "";
        public void SetCommandPromptDefault(string defaultValue) => m_prompt = $"{m_prompt} <{defaultValue}>";
        public void AcceptNothing(bool enable) => m_acceptNothing = enable;
        public void AcceptNumber(bool enable, bool acceptZero) { m_acceptNumber = enable; m_acceptZero = acceptZero; }
        public void AcceptString(bool enable) => m_acceptString = enable;
        public void EnableTransparentCommands(bool enable) { }
        public void ClearCommandOptions() => m_options.Clear();

        CommandLineOption NewOption(LocalizeStringPair name)
        {
            var o = new CommandLineOption(m_options.Count + 1, name); m_options.Add(o); return o;
        }
        public int AddOption(LocalizeStringPair optionName) => NewOption(optionName).Index;
        public int AddOption(string englishOption) => AddOption(new LocalizeStringPair(englishOption, englishOption));
        public int AddOptionDouble(LocalizeStringPair optionName, ref OptionDouble numberValue)
        {
            var o = NewOption(optionName); o.m_kind = CommandLineOption.Kind.Double; o.m_double = numberValue; return o.Index;
        }
        public int AddOptionInteger(LocalizeStringPair optionName, ref OptionInteger intValue)
        {
            var o = NewOption(optionName); o.m_kind = CommandLineOption.Kind.Integer; o.m_int = intValue; return o.Index;
        }
        public int AddOptionToggle(LocalizeStringPair optionName, ref OptionToggle toggleValue)
        {
            var o = NewOption(optionName); o.m_kind = CommandLineOption.Kind.Toggle; o.m_toggle = toggleValue; return o.Index;
        }
        public int AddOptionList(LocalizeStringPair optionName, IEnumerable<LocalizeStringPair> listValues, int listCurrentIndex)
        {
            var o = NewOption(optionName); o.m_kind = CommandLineOption.Kind.List; o.m_list = listValues.ToArray(); o.CurrentListOptionIndex = listCurrentIndex; return o.Index;
        }

        public double Number() => m_number;
        public Point3d Point() => m_point;
        public CommandLineOption Option() => m_option;
        public int OptionIndex() => m_option?.Index ?? -1;
        public string StringResult() => m_string;
        public GetResult Result() => m_result;
        public virtual void Dispose() { }

        internal string PromptText()
        {
            string p = m_prompt;
            if (m_options.Count > 0) p += " ( " + string.Join(" ", m_options.Select(o => o.Display())) + " )";
            return p;
        }

        /// <summary>Handles the answers every get shares: escape, enter, options, numbers. Null when the line is something else.</summary>
        internal GetResult? Common(string line)
        {
            if (line == null || HostIO.IsCancel(line)) return m_result = GetResult.Cancel;
            string t = line.Trim();
            if (t.Length == 0) return null;
            if (TryOption(t)) return m_result = GetResult.Option;
            if (m_acceptNumber && double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out double x))
            {
                if (x == 0 && !m_acceptZero) { HostIO.WriteLine("Number must be non-zero."); return GetResult.NoResult; }
                m_number = x; return m_result = GetResult.Number;
            }
            return null;
        }

        bool TryOption(string text)
        {
            string name = text, value = null;
            int eq = text.IndexOf('='), sp = text.IndexOf(' ');
            if (eq > 0) { name = text.Substring(0, eq); value = text.Substring(eq + 1); }
            else if (sp > 0) { name = text.Substring(0, sp); value = text.Substring(sp + 1); }
            name = name.Trim().TrimStart('-').TrimStart('_');
            var o = m_options.FirstOrDefault(x => string.Equals(x.EnglishName, name, StringComparison.OrdinalIgnoreCase) || string.Equals(x.LocalName, name, StringComparison.OrdinalIgnoreCase));
            if (o == null) return false;
            value = value?.Trim().Trim('"');
            switch (o.m_kind)
            {
                case CommandLineOption.Kind.Double:
                    while (true)
                    {
                        if (value == null) { value = HostIO.Ask($"{o.EnglishName} <{o.m_double.CurrentValue.ToString(CultureInfo.InvariantCulture)}>"); if (value == null || HostIO.IsCancel(value)) return true; }
                        if (value.Trim().Length == 0) break;
                        if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out double d) && d >= o.m_double.LowerLimit && d <= o.m_double.UpperLimit) { o.m_double.CurrentValue = d; break; }
                        HostIO.WriteLine($"A number between {o.m_double.LowerLimit} and {o.m_double.UpperLimit} is needed."); value = null;
                    }
                    break;
                case CommandLineOption.Kind.Integer:
                    while (true)
                    {
                        if (value == null) { value = HostIO.Ask($"{o.EnglishName} <{o.m_int.CurrentValue}>"); if (value == null || HostIO.IsCancel(value)) return true; }
                        if (value.Trim().Length == 0) break;
                        if (int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out int n) && n >= o.m_int.LowerLimit && n <= o.m_int.UpperLimit) { o.m_int.CurrentValue = n; break; }
                        HostIO.WriteLine($"An integer between {o.m_int.LowerLimit} and {o.m_int.UpperLimit} is needed."); value = null;
                    }
                    break;
                case CommandLineOption.Kind.Toggle:
                    {
                        var v = value?.TrimStart('_');
                        if (string.IsNullOrEmpty(v)) o.m_toggle.CurrentValue = !o.m_toggle.CurrentValue;
                        else if (Same(v, o.m_toggle.On) || v.Equals("true", StringComparison.OrdinalIgnoreCase) || v.Equals("yes", StringComparison.OrdinalIgnoreCase)) o.m_toggle.CurrentValue = true;
                        else if (Same(v, o.m_toggle.Off) || v.Equals("false", StringComparison.OrdinalIgnoreCase) || v.Equals("no", StringComparison.OrdinalIgnoreCase)) o.m_toggle.CurrentValue = false;
                        else o.m_toggle.CurrentValue = !o.m_toggle.CurrentValue;
                    }
                    break;
                case CommandLineOption.Kind.List:
                    while (true)
                    {
                        if (value == null)
                        {
                            value = HostIO.Ask($"{o.EnglishName} <{o.StringOptionValue}> ( {string.Join(" ", o.m_list.Select(x => x.English))} )");
                            if (value == null || HostIO.IsCancel(value)) return true;
                        }
                        var v = value.Trim().TrimStart('_');
                        if (v.Length == 0) break;
                        int k = Array.FindIndex(o.m_list, x => Same(v, x));
                        if (k < 0 && int.TryParse(v, out int ki) && ki >= 0 && ki < o.m_list.Length) k = ki;
                        if (k >= 0) { o.CurrentListOptionIndex = k; break; }
                        HostIO.WriteLine("Unknown option value: " + v); value = null;
                    }
                    break;
            }
            m_option = o;
            return true;
        }

        static bool Same(string v, LocalizeStringPair p) => string.Equals(v, p.English, StringComparison.OrdinalIgnoreCase) || string.Equals(v, p.Local, StringComparison.OrdinalIgnoreCase);

        internal static bool TryParsePoint(string t, out Point3d p)
        {
            p = Point3d.Unset;
            var parts = t.Split(',');
            if (parts.Length < 2 || parts.Length > 3) return false;
            var v = new double[3];
            for (int i = 0; i < parts.Length; i++) if (!double.TryParse(parts[i].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out v[i])) return false;
            p = new Point3d(v[0], v[1], v[2]);
            return true;
        }
    }

    public class GetOption : GetBaseClass
    {
        public GetOption() { }
        public GetResult Get()
        {
            m_option = null;
            while (true)
            {
                var line = HostIO.Ask(PromptText());
                var r = Common(line);
                if (r == GetResult.NoResult) continue;
                if (r.HasValue) return r.Value;
                if (line.Trim().Length == 0) return m_result = m_acceptNothing ? GetResult.Nothing : GetResult.Cancel;
                if (m_acceptString) { m_string = line.Trim(); return m_result = GetResult.String; }
                HostIO.WriteLine("Unknown command option: " + line.Trim());
            }
        }
    }

    public class GetPointDrawEventArgs : Rhino.Display.DrawEventArgs
    {
        internal GetPointDrawEventArgs(GetPoint source, Point3d point, Rhino.Display.DisplayPipeline dp)
            : base(RhinoDoc.ActiveDoc, RhinoDoc.ActiveDoc?.Views.ActiveView.ActiveViewport, dp) { Source = source; CurrentPoint = point; }
        public GetPoint Source { get; }
        public Point3d CurrentPoint { get; }
    }

    public class GetPoint : GetBaseClass
    {
        internal Point3d m_base = Point3d.Unset;
        public GetPoint() { }
        public void SetBasePoint(Point3d basePoint, bool showDistanceInStatusBar) => m_base = basePoint;
        /// <summary>Called with each point typed, as Rhino calls it while the mouse moves.</summary>
        protected virtual void OnDynamicDraw(GetPointDrawEventArgs e) { }
        public GetResult Get()
        {
            m_option = null;
            while (true)
            {
                var line = HostIO.Ask(PromptText());
                var r = Common(line);
                if (r == GetResult.NoResult) continue;
                if (r.HasValue) return r.Value;
                string t = line.Trim();
                if (t.Length == 0) return m_result = m_acceptNothing ? GetResult.Nothing : GetResult.Cancel;
                if (TryParsePoint(t, out Point3d p))
                {
                    var dp = new Rhino.Display.DisplayPipeline();
                    OnDynamicDraw(new GetPointDrawEventArgs(this, p, dp));
                    if (m_base.IsValid) HostIO.WriteLine($"Distance from base point: {m_base.DistanceTo(p).ToString("0.######", CultureInfo.InvariantCulture)}");
                    m_point = p; return m_result = GetResult.Point;
                }
                HostIO.WriteLine("Point expected (x,y[,z]): " + t);
            }
        }
    }

    public class GetObject : GetBaseClass
    {
        GetObjectGeometryFilter m_filter;
        readonly List<RhinoObject> m_picked = new List<RhinoObject>();
        bool m_clearOnEntry = true, m_unselectOnExit = true, m_preSelect = true;

        public GetObject() { }
        public ObjectType GeometryFilter { get; set; } = ObjectType.AnyObject;
        public bool SubObjectSelect { get; set; } = true;
        public bool GroupSelect { get; set; }
        public bool DeselectAllBeforePostSelect { get; set; } = true;
        public bool OneByOnePostSelect { get; set; }
        public int ObjectCount => m_picked.Count;

        public void SetCustomGeometryFilter(GetObjectGeometryFilter filter) => m_filter = filter;
        public void EnableClearObjectsOnEntry(bool enable) => m_clearOnEntry = enable;
        public void EnableUnselectObjectsOnExit(bool enable) => m_unselectOnExit = enable;
        public void EnablePreSelect(bool enable, bool ignoreUnacceptablePreselectedObjects) => m_preSelect = enable;
        public ObjRef Object(int index) => index >= 0 && index < m_picked.Count ? new ObjRef(m_picked[index]) : null;
        public ObjRef[] Objects() => m_picked.Select(o => new ObjRef(o)).ToArray();

        bool Accepts(RhinoObject o)
        {
            if (o == null || !o.IsSelectable()) return false;
            if ((o.ObjectType & GeometryFilter) == 0) return false;
            try { return m_filter == null || m_filter(o, o.Geometry, ComponentIndex.Unset); }
            catch (Exception ex) { HostIO.WriteLine("Selection filter failed: " + ex.Message); return false; }
        }

        public GetResult Get() => GetMultiple(1, 1);

        public GetResult GetMultiple(int minimumNumber, int maximumNumber)
        {
            var doc = RhinoDoc.ActiveDoc;
            m_option = null;
            if (m_clearOnEntry) m_picked.Clear();
            bool single = maximumNumber == 1;
            // objects selected before the command are used when they all pass the filter
            if (m_preSelect && doc != null)
            {
                var pre = doc.Objects.GetSelectedObjects(false, false).ToList();
                if (pre.Count > 0 && pre.All(Accepts) && pre.Count >= Math.Max(1, minimumNumber) && (maximumNumber <= 0 || pre.Count <= maximumNumber))
                {
                    m_picked.AddRange(pre.Where(o => !m_picked.Contains(o)));
                    return m_result = GetResult.Object;
                }
            }
            if (DeselectAllBeforePostSelect && doc != null) doc.Objects.UnselectAll();
            while (true)
            {
                var line = HostIO.Ask(PromptText() + (m_picked.Count > 0 && !single ? $" ({m_picked.Count} selected, Enter when done)" : ""));
                var r = Common(line);
                if (r == GetResult.NoResult) continue;
                if (r.HasValue) { if (r == GetResult.Cancel) m_picked.Clear(); return r.Value; }
                string t = line.Trim();
                if (t.Length == 0)
                {
                    if (m_picked.Count > 0 && m_picked.Count >= minimumNumber) return Done();
                    return m_result = m_acceptNothing ? GetResult.Nothing : GetResult.Cancel;
                }
                // SelId: the next answer is an object id (as macros select by id)
                var word = t.TrimStart('_', '-');
                if (word.StartsWith("SelId", StringComparison.OrdinalIgnoreCase))
                {
                    string rest = word.Substring(5).Trim();
                    if (rest.Length == 0) { rest = HostIO.Ask("Object ID to select"); if (rest == null || HostIO.IsCancel(rest)) { m_picked.Clear(); return m_result = GetResult.Cancel; } }
                    t = "#" + rest.Trim().TrimStart('#');
                }
                var found = Pick(doc, t, out string error);
                if (found == null) { HostIO.WriteLine(error); continue; }
                if (found.Count == 0) { HostIO.WriteLine("No object found that can be selected here."); continue; }
                foreach (var o in found)
                {
                    if (maximumNumber > 0 && m_picked.Count >= maximumNumber) break;
                    if (!m_picked.Contains(o)) m_picked.Add(o);
                    if (GroupSelect)
                        foreach (int g in o.Attributes.m_groups)
                            foreach (var m in doc.Groups.GroupMembers(g)) if (Accepts(m) && !m_picked.Contains(m) && (maximumNumber <= 0 || m_picked.Count < maximumNumber)) m_picked.Add(m);
                }
                if (maximumNumber > 0 && m_picked.Count >= maximumNumber) return Done();
            }
        }

        GetResult Done()
        {
            if (!m_unselectOnExit) foreach (var o in m_picked) o.Select(true);
            return m_result = GetResult.Object;
        }

        /// <summary>Objects an answer names: "all", "#id" ids, "w x,y x,y" window, "c x,y x,y" crossing, or a point on an object.</summary>
        List<RhinoObject> Pick(RhinoDoc doc, string t, out string error)
        {
            error = null;
            if (doc == null) { error = "No document."; return null; }
            var candidates = doc.Objects.Where(Accepts).ToList();
            if (t.Equals("all", StringComparison.OrdinalIgnoreCase)) return candidates;
            if (t.StartsWith("#"))
            {
                var res = new List<RhinoObject>();
                foreach (var part in t.Split(new[] { ' ', ',', ';' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    if (!Guid.TryParse(part.TrimStart('#'), out Guid id)) { error = "Not an object id: " + part; return null; }
                    var o = doc.Objects.FindId(id);
                    if (o == null) { error = "No object with id " + part; return null; }
                    if (!Accepts(o)) { error = $"Object {part} cannot be selected here."; return null; }
                    res.Add(o);
                }
                return res;
            }
            var words = t.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (words.Length == 3 && (words[0].Equals("w", StringComparison.OrdinalIgnoreCase) || words[0].Equals("c", StringComparison.OrdinalIgnoreCase))
                && TryParsePoint(words[1], out Point3d a) && TryParsePoint(words[2], out Point3d b))
            {
                double x0 = Math.Min(a.X, b.X), x1 = Math.Max(a.X, b.X), y0 = Math.Min(a.Y, b.Y), y1 = Math.Max(a.Y, b.Y);
                bool window = words[0].Equals("w", StringComparison.OrdinalIgnoreCase);
                return candidates.Where(o =>
                {
                    var pts = o.Geometry.BoxPoints().ToList();
                    if (window) return pts.All(p => p.X >= x0 && p.X <= x1 && p.Y >= y0 && p.Y <= y1);
                    var bb = new BoundingBox(pts);
                    return bb.Max.X >= x0 && bb.Min.X <= x1 && bb.Max.Y >= y0 && bb.Min.Y <= y1;
                }).ToList();
            }
            if (TryParsePoint(t, out Point3d p0))
            {
                var scene = new BoundingBox(doc.Objects.SelectMany(o => o.Geometry.BoxPoints()));
                double radius = Math.Max(1.0, 0.01 * (scene.IsValid ? scene.Diagonal.Length : 0));
                RhinoObject best = null; double bd = double.MaxValue;
                foreach (var o in candidates)
                {
                    double d = HostEngine.DistanceTo(o.Geometry, p0);
                    if (d < bd) { bd = d; best = o; }
                }
                return best != null && bd <= radius ? new List<RhinoObject> { best } : new List<RhinoObject>();
            }
            error = "Unknown command option or selection: " + t;
            return null;
        }
    }
}

// Stand-in for the AutoCAD .NET API (prompt options and results), not AutoCAD: what the console host's editor asks and answers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus
    {
        None = 5000,
        Modeless = 5027,
        Other = 5028,
        OK = 5100,
        Keyword = -5005,
        Error = -5001,
        Cancel = -5002,
    }

    public class Keyword
    {
        internal Keyword(string globalName, string localName, string displayName)
        {
            GlobalName = globalName;
            LocalName = localName;
            DisplayName = displayName;
        }

        public string GlobalName { get; set; }
        public string LocalName { get; set; }
        public string DisplayName { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
    }

    public class KeywordCollection : IEnumerable
    {
        private readonly List<Keyword> _items = new List<Keyword>();

        internal KeywordCollection() { }

        public string Default { get; set; }
        public int Count => _items.Count;
        public Keyword this[int index] => _items[index];

        public void Add(string globalName) => Add(globalName, globalName, globalName);

        public void Add(string globalName, string localName) => Add(globalName, localName, localName);

        public void Add(string globalName, string localName, string displayName)
            => _items.Add(new Keyword(globalName, localName, displayName));

        public void Clear() => _items.Clear();

        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        /// <summary>The keyword a typed answer names (global, local or display name, or a unique start of one), case-insensitive.</summary>
        internal Keyword Find(string input)
        {
            if (string.IsNullOrEmpty(input)) return null;
            string s = input.Trim().TrimStart('_');
            var enabled = _items.Where(k => k.Enabled).ToList();
            var exact = enabled.FirstOrDefault(k => Eq(k.GlobalName, s) || Eq(k.LocalName, s) || Eq(k.DisplayName, s));
            if (exact != null) return exact;
            var starts = enabled.Where(k => Starts(k.LocalName, s) || Starts(k.GlobalName, s) || Eq(Capitals(k.LocalName), s)).ToList();
            return starts.Count == 1 ? starts[0] : null;
        }

        /// <summary>The capital letters of a mixed-case name ("eXit" → "X"), the short form shown to the user.</summary>
        private static string Capitals(string name)
        {
            if (string.IsNullOrEmpty(name) || name.ToUpperInvariant() == name) return null;
            return new string(name.Where(char.IsUpper).ToArray());
        }

        internal string Describe()
            => _items.Count == 0 ? "" : " [" + string.Join("/", _items.Where(k => k.Visible).Select(k => k.DisplayName)) + "]";

        private static bool Eq(string a, string b) => a != null && string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        private static bool Starts(string a, string b) => a != null && a.StartsWith(b, StringComparison.OrdinalIgnoreCase);
    }

    public abstract class PromptOptions
    {
        protected PromptOptions(string message) { Message = message; }

        public string Message { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
        public bool AppendKeywordsToMessage { get; set; }
        public bool IsReadOnly => false;

        public void SetMessageAndKeywords(string messageAndKeywords, string globalKeywords)
        {
            Message = messageAndKeywords;
            foreach (var k in (globalKeywords ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)) Keywords.Add(k);
        }

        /// <summary>The prompt as printed: the message (without its closing colon), the keywords when they are appended,
        /// the default value, then ": ".</summary>
        internal string PromptText(string defaultValue = null)
        {
            string text = (Message ?? "").Trim('\n', '\r', ' ');
            if (text.EndsWith(":") || text.EndsWith("：")) text = text.Substring(0, text.Length - 1).TrimEnd();
            if (AppendKeywordsToMessage) text += Keywords.Describe();
            if (defaultValue != null) text += " <" + defaultValue + ">";
            return text + ": ";
        }
    }

    public class PromptCornerOptions : PromptOptions
    {
        public PromptCornerOptions(string message, Point3d basePoint) : base(message) { BasePoint = basePoint; }

        internal PromptCornerOptions(string message) : base(message) { }

        public Point3d BasePoint { get; set; }
        public bool AllowNone { get; set; }
        public bool AllowArbitraryInput { get; set; }
        public bool LimitsChecked { get; set; }
        public bool UseDashedLine { get; set; }
    }

    public class PromptPointOptions : PromptCornerOptions
    {
        public PromptPointOptions(string message) : base(message) { }

        public PromptPointOptions(string messageAndKeywords, string globalKeywords) : base(messageAndKeywords)
        {
            SetMessageAndKeywords(messageAndKeywords, globalKeywords);
        }

        public bool UseBasePoint { get; set; }
    }

    public class PromptEditorOptions : PromptOptions
    {
        protected PromptEditorOptions(string message) : base(message) { }
    }

    public class PromptStringOptions : PromptEditorOptions
    {
        public PromptStringOptions(string message) : base(message) { }

        public bool AllowSpaces { get; set; }
        public string DefaultValue { get; set; }
        public bool UseDefaultValue { get; set; }
    }

    public class PromptNumericalOptions : PromptEditorOptions
    {
        protected PromptNumericalOptions(string message) : base(message) { }

        public bool AllowNone { get; set; }
        public bool AllowZero { get; set; } = true;
        public bool AllowNegative { get; set; } = true;
        public bool AllowArbitraryInput { get; set; }
        public bool UseDefaultValue { get; set; }
    }

    public class PromptIntegerOptions : PromptNumericalOptions
    {
        private int _defaultValue;

        public PromptIntegerOptions(string message) : base(message) { }

        public int DefaultValue { get => _defaultValue; set { _defaultValue = value; UseDefaultValue = true; } }
        public int LowerLimit { get; set; } = int.MinValue;
        public int UpperLimit { get; set; } = int.MaxValue;
    }

    public class PromptDoubleOptions : PromptNumericalOptions
    {
        private double _defaultValue;

        public PromptDoubleOptions(string message) : base(message) { }

        public double DefaultValue { get => _defaultValue; set { _defaultValue = value; UseDefaultValue = true; } }
    }

    public class PromptDistanceOptions : PromptNumericalOptions
    {
        private double _defaultValue;

        public PromptDistanceOptions(string message) : base(message) { }

        public double DefaultValue { get => _defaultValue; set { _defaultValue = value; UseDefaultValue = true; } }
        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
        public bool UseDashedLine { get; set; }
        public bool Only2d { get; set; }
    }

    public class PromptEntityOptions : PromptEditorOptions
    {
        private readonly List<KeyValuePair<Type, bool>> _allowed = new List<KeyValuePair<Type, bool>>();

        public PromptEntityOptions(string message) : base(message) { }

        public bool AllowNone { get; set; }
        public bool AllowObjectOnLockedLayer { get; set; }
        internal string RejectMessage { get; private set; }

        public void AddAllowedClass(Type type, bool exactMatch) => _allowed.Add(new KeyValuePair<Type, bool>(type, exactMatch));

        public void RemoveAllowedClass(Type type) => _allowed.RemoveAll(p => p.Key == type);

        public void SetRejectMessage(string message) => RejectMessage = message;

        /// <summary>True when no class was named or the entity is of one of the named classes.</summary>
        internal bool Allows(Entity entity)
            => _allowed.Count == 0 || _allowed.Any(p => p.Value ? entity.GetType() == p.Key : p.Key.IsInstanceOfType(entity));
    }

    public class PromptNestedEntityOptions : PromptOptions
    {
        public PromptNestedEntityOptions(string message) : base(message) { }

        public bool AllowNone { get; set; }
        public Point3d NonInteractivePickPoint { get; set; }
        public bool UseNonInteractivePickPoint { get; set; }
    }

    public class PromptKeywordOptions : PromptOptions
    {
        /// <summary>A keyword prompt shows its keywords unless told not to.</summary>
        public PromptKeywordOptions(string message) : base(message) { AppendKeywordsToMessage = true; }

        public PromptKeywordOptions(string messageAndKeywords, string globalKeywords) : base(messageAndKeywords)
        {
            SetMessageAndKeywords(messageAndKeywords, globalKeywords);
        }

        public bool AllowNone { get; set; }
        public bool AllowArbitraryInput { get; set; }
    }

    public class PromptSelectionOptions
    {
        public PromptSelectionOptions() { }

        public bool AllowDuplicates { get; set; }
        public bool RejectObjectsOnLockedLayers { get; set; }
        public bool SingleOnly { get; set; }
        public bool SinglePickInSpace { get; set; }
        public bool SelectEverythingInAperture { get; set; }
        public string MessageForAdding { get; set; }
        public string MessageForRemoval { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
    }

    public class PromptResult
    {
        internal PromptResult(PromptStatus status, string stringResult)
        {
            Status = status;
            StringResult = stringResult;
        }

        public PromptStatus Status { get; internal set; }
        public string StringResult { get; internal set; }

        public override string ToString() => "(" + Status + "," + StringResult + ")";
    }

    public class PromptPointResult : PromptResult
    {
        internal PromptPointResult(PromptStatus status, Point3d value, string stringResult = null) : base(status, stringResult) { Value = value; }

        public Point3d Value { get; }
    }

    public class PromptEntityResult : PromptResult
    {
        internal PromptEntityResult(PromptStatus status, ObjectId objectId, Point3d pickedPoint, string stringResult = null)
            : base(status, stringResult)
        {
            ObjectId = objectId;
            PickedPoint = pickedPoint;
        }

        public ObjectId ObjectId { get; }
        public Point3d PickedPoint { get; }
    }

    public class PromptNestedEntityResult : PromptEntityResult
    {
        private readonly ObjectId[] _containers;

        internal PromptNestedEntityResult(PromptStatus status, ObjectId objectId, Point3d pickedPoint, Matrix3d transform, ObjectId[] containers, string stringResult = null)
            : base(status, objectId, pickedPoint, stringResult)
        {
            Transform = transform;
            _containers = containers ?? new ObjectId[0];
        }

        public Matrix3d Transform { get; }

        /// <summary>The block references around the picked entity, innermost first.</summary>
        public ObjectId[] GetContainers() => (ObjectId[])_containers.Clone();
    }

    public class PromptIntegerResult : PromptResult
    {
        internal PromptIntegerResult(PromptStatus status, int value, string stringResult = null) : base(status, stringResult) { Value = value; }

        public int Value { get; }
    }

    public class PromptDoubleResult : PromptResult
    {
        internal PromptDoubleResult(PromptStatus status, double value, string stringResult = null) : base(status, stringResult) { Value = value; }

        public double Value { get; }
    }

    public class PromptSelectionResult
    {
        internal PromptSelectionResult(PromptStatus status, SelectionSet value)
        {
            Status = status;
            Value = value;
        }

        public PromptStatus Status { get; }
        public SelectionSet Value { get; }
    }
}

// Stand-in for the AutoCAD .NET API (host windows and palettes), not AutoCAD: no-ops that keep what they are given.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Windows
{
    public class Window
    {
        public IntPtr Handle { get; } = IntPtr.Zero;
        public virtual bool Visible { get; set; }
        public string Text { get; set; }
        public void Focus() { }
    }

    [Flags]
    public enum DockSides
    {
        None = 0,
        Left = 0x1000,
        Right = 0x2000,
        Top = 0x4000,
        Bottom = 0x8000,
    }

    [Flags]
    public enum PaletteSetStyles
    {
        NameEditable = 1,
        ShowPropertiesMenu = 2,
        ShowAutoHideButton = 4,
        ShowCloseButton = 8,
        Snappable = 16,
        ShowTabForSingle = 64,
        UsePaletteNameAsTitleForSingle = 128,
    }

    public enum StateEventIndex
    {
        Show = 0,
        Hide = 1,
    }

    public class PaletteSetStateEventArgs : EventArgs
    {
        public PaletteSetStateEventArgs(StateEventIndex newState) { NewState = newState; }
        public StateEventIndex NewState { get; }
    }

    public delegate void PaletteSetStateEventHandler(object sender, PaletteSetStateEventArgs e);

    /// <summary>One tab of a palette set: the control or visual it was given.</summary>
    public class Palette
    {
        internal Palette(PaletteSet owner, string name, object content)
        {
            PaletteSet = owner;
            Name = name;
            Content = content;
        }

        public PaletteSet PaletteSet { get; }
        public string Name { get; set; }
        /// <summary>The WinForms control or WPF visual shown on this tab.</summary>
        public object Content { get; }
    }

    public class PaletteSet : Window
    {
        private readonly List<Palette> _palettes = new List<Palette>();
        private bool _visible;

        public PaletteSet(string name) : this(name, Guid.Empty) { }

        public PaletteSet(string name, Guid toolId)
        {
            Name = name;
            Text = name;
            ToolId = toolId;
        }

        public string Name { get; set; }
        public Guid ToolId { get; }
        public DockSides Dock { get; set; }
        public DockSides DockEnabled { get; set; }
        public PaletteSetStyles Style { get; set; }
        public System.Drawing.Size Size { get; set; }
        public System.Drawing.Size MinimumSize { get; set; }
        public bool KeepFocus { get; set; }
        public int Count => _palettes.Count;
        public Palette this[int index] => _palettes[index];

        public override bool Visible
        {
            get => _visible;
            set
            {
                if (_visible == value) return;
                _visible = value;
                StateChanged?.Invoke(this, new PaletteSetStateEventArgs(value ? StateEventIndex.Show : StateEventIndex.Hide));
            }
        }

        public event PaletteSetStateEventHandler StateChanged;

        public Palette Add(string name, System.Windows.Forms.Control control)
        {
            var palette = new Palette(this, name, control);
            _palettes.Add(palette);
            return palette;
        }

        public Palette AddVisual(string name, System.Windows.Media.Visual control)
        {
            return AddVisual(name, control, true);
        }

        public Palette AddVisual(string name, System.Windows.Media.Visual control, bool bResizeContentToPaletteSize)
        {
            var palette = new Palette(this, name, control);
            _palettes.Add(palette);
            return palette;
        }
    }
}

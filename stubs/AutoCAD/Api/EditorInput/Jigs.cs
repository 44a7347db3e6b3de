// Stand-in for the AutoCAD .NET API (jigs), not AutoCAD: Editor.Drag feeds typed points to the Sampler and draws each sample.
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;

namespace Autodesk.AutoCAD.EditorInput
{
    public enum SamplerStatus
    {
        OK = 0,
        NoChange = 1,
        Cancel = 2,
    }

    [Flags]
    public enum UserInputControls
    {
        GovernedByUCSDetect = 1,
        GovernedByOrthoMode = 2,
        NullResponseAccepted = 4,
        DontEchoCancelForCtrlC = 8,
        DontUpdateLastPoint = 16,
        NoDwgLimitsChecking = 32,
        NoZeroResponseAccepted = 64,
        NoNegativeResponseAccepted = 128,
        Accept3dCoordinates = 256,
        AcceptMouseUpAsPoint = 512,
        AnyBlankTerminatesInput = 1024,
        InitialBlankTerminatesInput = 2048,
        AcceptOtherInputString = 4096,
        NoZDirectionOrtho = 8192,
        UseBasePointElevation = 16384,
    }

    public enum CursorType
    {
        NotSet = -1,
        Crosshair = 0,
        RectangularCursor = 1,
        RubberBand = 2,
        NoRubberBand = 5,
        CrosshairNoRotate = 7,
    }

    public class JigPromptOptions : PromptOptions
    {
        protected JigPromptOptions(string message) : base(message) { }

        public CursorType Cursor { get; set; } = CursorType.NotSet;
        public UserInputControls UserInputControls { get; set; }
    }

    public class JigPromptGeometryOptions : JigPromptOptions
    {
        protected JigPromptGeometryOptions(string message) : base(message) { }

        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
    }

    public class JigPromptPointOptions : JigPromptGeometryOptions
    {
        public JigPromptPointOptions() : base("") { }

        public JigPromptPointOptions(string message) : base(message) { }
    }

    /// <summary>What a jig's Sampler asks: each call of AcquirePoint reads one typed point.</summary>
    public class JigPrompts
    {
        internal JigPrompts(Editor editor) { Editor = editor; }

        internal Editor Editor { get; }
        /// <summary>Set when an answer ended the drag: an empty line (with <see cref="LastResult"/> the last point), a cancel or a keyword.</summary>
        internal bool Finished { get; set; }
        internal PromptPointResult LastResult { get; set; }
        /// <summary>How many answers the Sampler has asked for.</summary>
        internal int Reads { get; set; }

        public virtual PromptPointResult AcquirePoint(JigPromptPointOptions options) => Editor.AcquireJigPoint(this, options);
    }

    public abstract class Jig
    {
        protected Jig() { }

        protected internal abstract SamplerStatus Sampler(JigPrompts prompts);

        /// <summary>Draws the current state of the jig once per sample.</summary>
        internal abstract void DrawSample(WorldDraw draw);
    }

    public abstract class DrawJig : Jig
    {
        protected DrawJig() { }

        protected internal abstract bool WorldDraw(WorldDraw draw);

        internal override void DrawSample(WorldDraw draw) => WorldDraw(draw);
    }

    public abstract class EntityJig : Jig
    {
        protected EntityJig(Entity entity) { Entity = entity; }

        protected Entity Entity { get; }

        internal Entity JigEntity => Entity;

        protected internal abstract bool Update();

        public Entity GetEntity() => Entity;

        internal override void DrawSample(WorldDraw draw)
        {
            Update();
            draw.Geometry.Draw(Entity);
        }
    }
}

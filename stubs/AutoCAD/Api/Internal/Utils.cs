// Stand-in for the AutoCAD .NET API (internal utilities), not AutoCAD: the console host has no drawing view to focus;
// commands added at run time go to the host's command registry.
using System;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.Internal
{
    public static class Utils
    {
        public static void SetFocusToDwgView() { }

        /// <summary>Registers a command that runs the callback; throws when the name is already a command.</summary>
        public static void AddCommand(string cmdGroupName, string cmdGlobalName, string cmdLocalName, CommandFlags cmdFlags, CommandCallback func)
        {
            if (func == null) throw new ArgumentNullException(nameof(func));
            AcStandIn.AcadHost.AddCommand(cmdGroupName, cmdGlobalName, cmdFlags, () => func());
        }

        public static void RemoveCommand(string cmdGroupName, string cmdGlobalName) => AcStandIn.AcadHost.RemoveCommand(cmdGroupName, cmdGlobalName);
    }
}

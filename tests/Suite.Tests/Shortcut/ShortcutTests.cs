using System;
using System.IO;
using System.Linq;
using AcStandIn;
using Autodesk.AutoCAD.DatabaseServices;
using GARTATRO.Module.Shortcut;
using GARTATRO.Module.Shortcut.Models;
using GARTATRO.Module.Wall.Models;
using Suite.Tests.Door;
using Xunit;

namespace Suite.Tests.Shortcut
{
    [Collection("acad")]
    public class ShortcutTests
    {
        private static ShortcutItem Item(string command)
        {
            // What the core does for every palette plugin at start.
            new ShortcutPlugin().Initialize();
            return ShortcutParams.Instance.ShortcutItems.Single(i => i.TargetCommand == command);
        }

        [Fact]
        public void An_alias_edited_in_the_grid_starts_its_command_is_saved_and_goes_when_cleared()
        {
            DrawKit.Fresh();
            DrawWallParams.Instance.DrawMode = 0;
            DrawWallParams.Instance.HatchPattern = "无";
            var qt = Item("QT");
            string saved;
            try
            {
                qt.CurrentAlias = "wq";
                AcadHost.Run("WQ\n0,0\n1000,0\n\n");
                saved = File.ReadAllText(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LS_Shortcuts.json"));
            }
            finally
            {
                qt.CurrentAlias = "";
            }

            Assert.Single(DrawKit.Each<Polyline, Polyline>(p => p));
            Assert.Contains("\"wq\"", saved);
            Assert.Contains("Unknown command \"WQ\"", AcadHost.Run("WQ\n"));
        }

        [Fact]
        public void An_alias_naming_an_existing_command_or_given_twice_is_skipped()
        {
            DrawKit.Fresh();
            var ql = Item("QL");
            var qu = Item("QU");
            var tc = Item("TC");
            try
            {
                ql.CurrentAlias = "LINE";
                qu.CurrentAlias = "UU";
                tc.CurrentAlias = "UU";

                // LINE is still the host's line; UU starts the first command that claimed it.
                AcadHost.Run("LINE\n0,0\n10,0\n\n");
                Assert.Single(DrawKit.Each<Line, Line>(l => l));
                Assert.Contains("Command: QU", AcadHost.Run("UU\n*cancel*\n"));
            }
            finally
            {
                ql.CurrentAlias = qu.CurrentAlias = tc.CurrentAlias = "";
            }
        }
    }
}

using System.IO;
using GARTATRO.Module.Door;
using GARTATRO.Module.Door.Commands;
using GARTATRO.Module.Door.Models;
using Xunit;

namespace Suite.Tests.Door
{
    /// <summary>MBS loads DoorConfig.json before its panel opens; the panel saves every change (drawers likewise).</summary>
    [Collection("acad")]
    public class ConfigManagerTests
    {
        [Fact]
        public void Door_and_drawer_settings_come_back_from_their_files()
        {
            var door = DoorParams.Instance;
            door.Gap = 4.5;
            door.HandlePos = "上";
            door.IsHingeEnabled = true;
            ConfigManager.SaveConfig();
            DrawerParams.Instance.Rows = 5;
            DrawerParams.Instance.AvoidMode = "单边";
            DrawerConfigManager.SaveConfig();

            door.Gap = 2;
            door.HandlePos = "中";
            door.IsHingeEnabled = false;
            DrawerParams.Instance.Rows = 3;
            DrawerParams.Instance.AvoidMode = "无";
            ConfigManager.LoadConfig();
            DrawerConfigManager.LoadConfig();

            Assert.Equal((4.5, "上", true), (door.Gap, door.HandlePos, door.IsHingeEnabled));
            Assert.False(door.IsLoading);
            Assert.Equal((5, "单边"), (DrawerParams.Instance.Rows, DrawerParams.Instance.AvoidMode));

            File.Delete(ConfigManager.GetConfigFilePath());
            File.Delete(DrawerConfigManager.GetConfigFilePath());
            door.Gap = 2;
            door.HandlePos = "中";
            door.IsHingeEnabled = false;
            DrawerParams.Instance.Rows = 3;
            DrawerParams.Instance.AvoidMode = "无";
        }
    }
}

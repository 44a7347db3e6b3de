using System.IO;
using System.Linq;
using GARTATRO.Module.Disc.Models;
using GARTATRO.Module.Disc.Utils;
using Xunit;

namespace Suite.Tests.Disc
{
    [Collection("acad")]
    public class DiscConfigHelperTests
    {
        [Fact]
        public void Saved_settings_and_all_48_slots_come_back_on_load()
        {
            var p = DiscParams.Instance;
            p.MenuRadius = 222;
            p.Opacity = 0.5;
            p.SelectedThemeIndex = 2;
            p.CommandItems[47].CommandName = "标注";
            p.CommandItems[47].CommandKey = "BG ";
            DiscConfigHelper.SaveConfig();

            p.MenuRadius = 150;
            p.Opacity = 0.95;
            p.SelectedThemeIndex = 0;
            p.CommandItems = new System.Collections.ObjectModel.ObservableCollection<DiscCommandItem>();
            DiscConfigHelper.LoadConfig();

            Assert.Equal(222, p.MenuRadius);
            Assert.Equal(0.5, p.Opacity);
            Assert.Equal(2, p.SelectedThemeIndex);
            Assert.Equal(48, p.CommandItems.Count);
            Assert.Equal("直线", p.CommandItems[0].CommandName);
            Assert.Equal("BG ", p.CommandItems[47].CommandKey);
            Assert.Equal(4, p.AvailableThemes.Count);

            File.Delete(DiscConfigHelper.GetConfigFilePath());
        }

        [Fact]
        public void A_corrupt_file_keeps_the_current_settings()
        {
            File.WriteAllText(DiscConfigHelper.GetConfigFilePath(), "{ not json");
            DiscParams.Instance.MenuRadius = 180;
            DiscConfigHelper.LoadConfig();
            Assert.Equal(180, DiscParams.Instance.MenuRadius);
            File.Delete(DiscConfigHelper.GetConfigFilePath());
        }
    }
}

using System.IO;
using Xunit;

namespace Suite.Tests.Modules6
{
    /// <summary>013 GestureImeControl: EN toggles the English lock and keeps it in Modules/ImeConfig.json.</summary>
    [Collection("acad")]
    public class ImeTests
    {
        public ImeTests() => Acad.Fresh();

        private static string Stored() => File.ReadAllText(Path.Combine(Acad.ModulesDir(), "ImeConfig.json")).Replace(" ", "");

        [Fact]
        public void EN_TogglesTheLockAndPersistsIt()
        {
            if (Acad.Run("EN\n").Contains("已开启")) Acad.Run("EN\n");
            Assert.Contains("\"AutoLockEnglish\":false", Stored());

            Assert.Contains("强制英文锁定已开启", Acad.Run("EN\n"));
            Assert.Contains("\"AutoLockEnglish\":true", Stored());

            Assert.Contains("强制英文锁定已关闭", Acad.Run("EN\n"));
            Assert.Contains("\"AutoLockEnglish\":false", Stored());
        }
    }
}

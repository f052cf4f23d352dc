using System.IO;
using Microsoft.Win32;
using Xunit;

namespace ADFinder.Tests
{
    public class StartTests
    {
        [Fact]
        public void CleanRegistryGetsDefaultsAndTheCustomerProfileOverridesOne()
        {
            AppReg reg = TestEnv.FreshAppReg("\"HIDE_FORM_FADING_TIMEOUT\"=\"7000\"");

            Assert.True(reg.IsFirstInstallation);
            Assert.Equal(7000, reg.HideFormFadingTimeout);
            Assert.Equal(200, reg.TextTypingStartSearchTimeout);
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\CorporateDirectory"))
                Assert.Equal("7000", key.GetValue("HIDE_FORM_FADING_TIMEOUT").ToString());

            AppReg next = TestEnv.ReloadAppReg();
            Assert.False(next.IsFirstInstallation);
            Assert.Equal(7000, next.HideFormFadingTimeout);
        }

        [Fact]
        public void ChangedProductVersionResetsTheSettings()
        {
            AppReg reg = TestEnv.FreshAppReg();
            reg.HideFormFadingTimeout = 9000;
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\CorporateDirectory\System\Internal", true))
                key.SetValue("REG_PRODUCT_VERSION", "0.9-older");

            AppReg next = TestEnv.ReloadAppReg();

            Assert.True(next.IsFirstInstallation);
            Assert.Equal(15000, next.HideFormFadingTimeout);
        }
    }
}

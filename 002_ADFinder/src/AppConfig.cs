using System.Configuration;

namespace ADFinder
{
    /// <summary>
    /// The product's web addresses, from the appSettings of App.config; the defaults are
    /// placeholders.
    /// </summary>
    public static class AppConfig
    {
        public static string urlCorpDir_buyNow
        {
            get { return Setting("urlCorpDir_buyNow", "https://www.product-portal.example/buy"); }
        }

        /// <summary>Ends so that "name=..." can follow.</summary>
        public static string urlCorpDir_trialSendInfoUrl
        {
            get { return Setting("urlCorpDir_trialSendInfoUrl", "https://www.product-portal.example/trial/userinfo?"); }
        }

        public static string urlCorpDir_portalSite
        {
            get { return Setting("urlCorpDir_portalSite", "https://www.product-portal.example/"); }
        }

        private static string Setting(string key, string defaultValue)
        {
            string value = ConfigurationManager.AppSettings[key];
            return string.IsNullOrEmpty(value) ? defaultValue : value;
        }
    }
}

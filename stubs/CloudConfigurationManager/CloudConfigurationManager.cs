// Stand-in for Microsoft.WindowsAzure.CloudConfigurationManager (package not served):
// GetSetting reads the setting from the application's configuration (appSettings).
using System.Configuration;

namespace Microsoft.WindowsAzure
{
    public static class CloudConfigurationManager
    {
        public static string GetSetting(string name)
        {
            return ConfigurationManager.AppSettings[name];
        }
    }
}

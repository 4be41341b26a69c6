// Stand-in for Microsoft.WindowsAzure.CloudConfigurationManager (the served package looks Azure's role runtime up through fusion.dll, which Mono lacks):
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

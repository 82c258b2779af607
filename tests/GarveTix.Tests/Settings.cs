using System;
using System.Configuration;
using System.IO;
using System.Reflection;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GarveTix.Tests
{
    /// <summary>
    /// Sets the appSettings the tasks read and makes a fresh
    /// folder for a test.
    /// </summary>
    public static class Settings
    {
        public static void Set(params string[] keysAndValues)
        {
            // Mono keeps the loaded configuration in ConfigurationManager and ignores
            // RefreshSection, so the loaded appSettings section is changed in place.
            object system = typeof(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            var config = (Configuration)system.GetType().GetProperty("Configuration", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(system);
            for (int i = 0; i < keysAndValues.Length; i += 2)
            {
                config.AppSettings.Settings.Remove(keysAndValues[i]);
                config.AppSettings.Settings.Add(keysAndValues[i], keysAndValues[i + 1]);
            }
        }

        public static string NewFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "GarveTixTests", Guid.NewGuid().ToString("N")) + "/";
            Directory.CreateDirectory(folder);
            return folder;
        }
    }
}

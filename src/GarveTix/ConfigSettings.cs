using System;
using System.Configuration;

namespace GarveTix
{
    public static class ConfigSettings
    {
        public static T GetSetting<T>(string key, T defaultValue = default(T)) where T : IConvertible
        {
            string setting = ConfigurationManager.AppSettings[key] ?? "";
            // Use a default value if the setting is not found
            T value = defaultValue;

            if (!string.IsNullOrEmpty(setting))
            {
                T typeSample = default(T);
                if (typeof(T) == typeof(string))
                {
                    typeSample = (T)(object)string.Empty;
                }

                // Convert the string to the desired type (like int, bool, double, etc.)
                value = (T)Convert.ChangeType(setting, typeSample.GetTypeCode());
            }

            return value;
        }
    }
}

using System;

namespace gallaLio
{
    /// <summary>gallaLio's settings under a key of the current user's registry.</summary>
    public static class Registry
    {
        public const string Key = "Software\\gallaLio";

        /// <summary>True only when the value "debug" of the key is 1 or true; false on any failure.</summary>
        public static bool getDebugEnabled()
        {
            try
            {
                using (var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Key))
                {
                    var value = Convert.ToString(key?.GetValue("debug"));
                    return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
                }
            }
            catch { return false; }
        }

        /// <summary>Records the installed version of a product under Key\{product}, value "version".</summary>
        public static void setVersion(string productName, string version)
        {
            using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Key + "\\" + productName))
                key.SetValue("version", version);
        }
    }
}

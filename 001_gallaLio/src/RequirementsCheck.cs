using System;

namespace gallaLio
{
    public static class RequirementsCheck
    {
        /// <summary>Whether the zip classes the installer uses (.NET 4.5, System.IO.Compression.FileSystem) can be loaded.</summary>
        public static bool ZipAvailable
        {
            get
            {
                try { return Type.GetType("System.IO.Compression.ZipFile, System.IO.Compression.FileSystem, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089") != null; }
                catch { return false; }
            }
        }
    }
}

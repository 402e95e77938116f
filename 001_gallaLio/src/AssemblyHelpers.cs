/*
 * Names the running library in two ways. ProductName takes the unescaped code base path without
 * its extension, so %20 becomes a space. ProductName2 returns the assembly's own name.
 */
using System;
using System.IO;
using System.Reflection;

namespace gallaLio
{
    public static class AssemblyHelpers
    {
        public static string ProductName
        {
            get
            {
                var codeBase = Assembly.GetExecutingAssembly().CodeBase;
                var uri = new UriBuilder(codeBase);
                var path = Uri.UnescapeDataString(uri.Path);
                return Path.GetFileNameWithoutExtension(path);
            }
        }

        public static string ProductName2
        {
            get
            {
                return Assembly.GetExecutingAssembly().GetName(true).Name;
            }
        }
    }
}

/*
 * Keeps the product details in static properties that any code can read or overwrite. Nothing here
 * sets them, so each holds its type's default until it is assigned.
 */
using System.Drawing;
using Grasshopper.Kernel;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("gallaLio.Tests")]

namespace gallaLio
{
    /// <summary>What the plug-in file's load learned about the product (its name, installed version and user.config).</summary>
    public static class Session
    {
        public static string Name { get; set; }
        /// <summary>
        /// Only Latest has an initializer, so it reads as an empty string rather than null before
        /// anything sets it.
        /// </summary>
        public static string Latest { get; set; } = string.Empty;
        public static Bitmap TabIcon { get; set; }
        public static Bitmap Icon { get; set; }
        public static string Path { get; set; }
        public static string Author { get; set; }
        public static string Contact { get; set; }
        public static string Description { get; set; }
        public static string Version { get; set; }
        public static GH_LibraryLicense License { get; set; }
        public static string ShortName { get; set; }
        public static char SymbolName { get; set; }
    }
}

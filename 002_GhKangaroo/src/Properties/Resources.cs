/*
 * Gives each name under which the component icons are read a 24 by 24 Bitmap with nothing drawn on
 * it, so every component still gets a valid image object of the icon size Grasshopper uses. The
 * class is internal and static, so only code in this assembly reads it.
 */
using System.Drawing;

namespace GhKangaroo.Properties
{
    /// <summary>Blank placeholder icons (the image files are not in the repository).</summary>
    internal static class Resources
    {
        /// <summary>
        /// Each getter builds a new Bitmap on every read, so two reads never return the same object
        /// and the caller holds its own disposable GDI+ image. Drawing on one returned image leaves
        /// later reads blank. The Bitmap(int, int) constructor uses 32 bits per pixel with alpha.
        /// </summary>
        internal static Bitmap broom { get { return new Bitmap(24, 24); } }
        internal static Bitmap checkerboard { get { return new Bitmap(24, 24); } }
        internal static Bitmap diagrid { get { return new Bitmap(24, 24); } }
        internal static Bitmap direction { get { return new Bitmap(24, 24); } }
        internal static Bitmap foldangle { get { return new Bitmap(24, 24); } }
        internal static Bitmap hingepoints { get { return new Bitmap(24, 24); } }
        internal static Bitmap interconnect { get { return new Bitmap(24, 24); } }
        internal static Bitmap kangicon { get { return new Bitmap(24, 24); } }
        internal static Bitmap meshmapico { get { return new Bitmap(24, 24); } }
        internal static Bitmap meshturn { get { return new Bitmap(24, 24); } }
        internal static Bitmap naked { get { return new Bitmap(24, 24); } }
        internal static Bitmap neighbours { get { return new Bitmap(24, 24); } }
        internal static Bitmap planar { get { return new Bitmap(24, 24); } }
        internal static Bitmap projected { get { return new Bitmap(24, 24); } }
        internal static Bitmap reciprocal { get { return new Bitmap(24, 24); } }
        internal static Bitmap refine { get { return new Bitmap(24, 24); } }
        internal static Bitmap remesh { get { return new Bitmap(24, 24); } }
        internal static Bitmap settings { get { return new Bitmap(24, 24); } }
        internal static Bitmap spherecollide { get { return new Bitmap(24, 24); } }
        internal static Bitmap spinningtop { get { return new Bitmap(24, 24); } }
        internal static Bitmap spring { get { return new Bitmap(24, 24); } }
        internal static Bitmap stopwatch { get { return new Bitmap(24, 24); } }
        internal static Bitmap strip { get { return new Bitmap(24, 24); } }
        internal static Bitmap stripper2 { get { return new Bitmap(24, 24); } }
        internal static Bitmap tet { get { return new Bitmap(24, 24); } }
        internal static Bitmap translock { get { return new Bitmap(24, 24); } }
        internal static Bitmap trife { get { return new Bitmap(24, 24); } }
        internal static Bitmap unroll { get { return new Bitmap(24, 24); } }
        /// <summary>
        /// All twenty-nine properties follow the same pattern, so adding an icon name means adding
        /// one more line of this form.
        /// </summary>
        internal static Bitmap warpweft { get { return new Bitmap(24, 24); } }
    }
}

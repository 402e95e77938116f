/*
 * Gives each icon name of this component set a 24 by 24 Bitmap with nothing drawn on it; every
 * read of any property creates a new Bitmap object.
 */
using System.Drawing;

namespace Kangaroo2Component.Properties
{
    /// <summary>Blank placeholder icons (the image files are not in the repository).</summary>
    internal static class Resources
    {
        /// <summary>
        /// The properties share no image, so changing a returned bitmap leaves later reads blank.
        /// </summary>
        internal static Bitmap kangicon2 { get { return new Bitmap(24, 24); } }
        internal static Bitmap kangicon { get { return new Bitmap(24, 24); } }
        internal static Bitmap bounce { get { return new Bitmap(24, 24); } }
        internal static Bitmap zombie { get { return new Bitmap(24, 24); } }
        internal static Bitmap kangframes { get { return new Bitmap(24, 24); } }
        internal static Bitmap anchorxyz { get { return new Bitmap(24, 24); } }
        internal static Bitmap bend2 { get { return new Bitmap(24, 24); } }
        internal static Bitmap anglesnap { get { return new Bitmap(24, 24); } }
        internal static Bitmap bomb2 { get { return new Bitmap(24, 24); } }
        internal static Bitmap angleclamp { get { return new Bitmap(24, 24); } }
        internal static Bitmap clamp { get { return new Bitmap(24, 24); } }
        internal static Bitmap colinear { get { return new Bitmap(24, 24); } }
        internal static Bitmap coincident { get { return new Bitmap(24, 24); } }
    }
}

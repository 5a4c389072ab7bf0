using System.Drawing;

namespace GalriLix.Drawing
{
    /// <summary>
    /// Colour helpers.
    /// </summary>
    public static class Utils
    {
        /// <summary>Returns the colour with the given alpha (0 to 255).</summary>
        public static Color FromArgb(int alpha, Color baseColor)
        {
            return Color.FromArgb(alpha, baseColor);
        }
    }
}

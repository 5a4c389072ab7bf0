/*
 * Keeps one colour and builds a new System.Drawing SolidBrush from it on each CreateBrush call;
 * GraphicsX and PenX dispose that brush after one drawing call. Clone copies the colour, so
 * setting Color on a clone leaves the original unchanged.
 */
using System.Drawing;

namespace GalriLix.Drawing
{
    /// <summary>
    /// A brush of a single colour.
    /// </summary>
    public sealed class SolidBrushX : BrushX
    {
        // Fields
        private Color color;

        // Methods
        public SolidBrushX(Color color)
        {
            this.color = color;
        }

        internal override Brush CreateBrush()
        {
            return new SolidBrush(this.color);
        }

        public override object Clone()
        {
            return new SolidBrushX(this.color);
        }

        // Properties
        public Color Color
        {
            get { return this.color; }
            set { this.color = value; }
        }
    }
}

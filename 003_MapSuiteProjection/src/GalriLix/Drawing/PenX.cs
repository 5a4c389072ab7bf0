using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace GalriLix.Drawing
{
    /// <summary>
    /// Draws lines and outlines on a GraphicsX, in a colour or with a BrushX.
    /// </summary>
    public sealed class PenX : ICloneable, IDisposable
    {
        // Fields
        private Color color;
        private BrushX brush;
        private float width;
        private LineCapX startCap = LineCapX.Flat;
        private LineCapX endCap = LineCapX.Flat;
        private LineJoinX lineJoin = LineJoinX.Miter;

        // Methods
        public PenX(Color color)
            : this(color, 1f)
        { }

        public PenX(Color color, float width)
        {
            this.color = color;
            this.width = width;
        }

        public PenX(BrushX brush, float width)
        {
            this.brush = brush;
            this.width = width;
        }

        /// <summary>
        /// Makes the System.Drawing pen for one drawing call and passes it to draw. The brush
        /// the pen fills with lives until the pen is disposed.
        /// </summary>
        internal void Use(Action<Pen> draw)
        {
            Brush fill = (this.brush != null) ? this.brush.CreateBrush() : null;
            try
            {
                using (Pen pen = (fill != null) ? new Pen(fill, this.width) : new Pen(this.color, this.width))
                {
                    pen.StartCap = (LineCap)this.startCap;
                    pen.EndCap = (LineCap)this.endCap;
                    pen.LineJoin = (LineJoin)this.lineJoin;
                    draw(pen);
                }
            }
            finally
            {
                if (fill != null) fill.Dispose();
            }
        }

        public object Clone()
        {
            return this.MemberwiseClone();
        }

        public void Dispose()
        {
            // The pen holds no native resource between drawing calls.
        }

        // Properties
        public LineCapX StartCap
        {
            get { return this.startCap; }
            set { this.startCap = value; }
        }

        public LineCapX EndCap
        {
            get { return this.endCap; }
            set { this.endCap = value; }
        }

        public LineJoinX LineJoin
        {
            get { return this.lineJoin; }
            set { this.lineJoin = value; }
        }
    }
}

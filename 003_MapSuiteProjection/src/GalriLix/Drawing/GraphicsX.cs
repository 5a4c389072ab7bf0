/*
 * Draws shapes, text and images on a bitmap through a System.Drawing Graphics that the G property
 * creates on first use. The result goes to a target Graphics with Flush, or into a new BitmapX
 * with ToBitmapX. Pens and brushes become native objects for a single call only, through PenX.Use
 * and Fill, and are freed right after it. FromImage draws into the caller's bitmap, while the
 * public constructors draw into a bitmap of this object's own. Transforms set with
 * TranslateTransform or RotateTransform belong to the current Graphics and are lost when Dispose
 * drops it.
 */
using System;
using System.Drawing;

namespace GalriLix.Drawing
{
    /// <summary>
    /// Draws on a bitmap: one of its own, or the BitmapX given to FromImage. Flush copies the
    /// surface onto a System.Drawing.Graphics (a control's paint surface).
    /// Dispose releases only the System.Drawing.Graphics; the next drawing call makes a new one
    /// over the same surface (with no transform), so the map control can keep drawing on it.
    /// </summary>
    public sealed class GraphicsX : IDisposable
    {
        // Fields
        private readonly Bitmap surface;
        /// <summary>
        /// Null until the first call through G, and null again after Dispose.
        /// </summary>
        private Graphics graphics;

        // Methods
        public GraphicsX(int width, int height)
        {
            this.surface = new Bitmap(width, height);
        }

        /// <summary>Draws on a surface of its own that starts as a copy of the bitmap.</summary>
        public GraphicsX(BitmapX bitmap)
        {
            this.surface = BitmapX.Copy(bitmap.ToBitmap());
        }

        private GraphicsX(Bitmap surface)
        {
            this.surface = surface;
        }

        /// <summary>Draws into the bitmap itself.</summary>
        public static GraphicsX FromImage(BitmapX bitmap)
        {
            return new GraphicsX(bitmap.ToBitmap());
        }

        /// <summary>
        /// Builds a new array one element at a time, so the caller's array is not changed; an empty
        /// array gives an empty result.
        /// </summary>
        internal static System.Drawing.PointF[] ToPoints(PointF[] points)
        {
            System.Drawing.PointF[] result = new System.Drawing.PointF[points.Length];
            for (int i = 0; i < points.Length; i++)
            {
                result[i] = new System.Drawing.PointF(points[i].X, points[i].Y);
            }
            return result;
        }

        /// <summary>
        /// Creates the native brush from the BrushX and runs the drawing callback with it. The
        /// using block disposes the brush whether the callback returns or throws, so each fill call
        /// makes and frees its own brush.
        /// </summary>
        private void Fill(BrushX brush, Action<Brush> fill)
        {
            using (Brush native = brush.CreateBrush())
            {
                fill(native);
            }
        }

        public void DrawLine(PenX pen, float x1, float y1, float x2, float y2)
        {
            // PenX.Use builds the native pen with this pen's caps and join and disposes it after
            // the callback; every Draw method follows this pattern.
            pen.Use(p => this.G.DrawLine(p, x1, y1, x2, y2));
        }

        public void DrawLine(PenX pen, PointF pt1, PointF pt2)
        {
            this.DrawLine(pen, pt1.X, pt1.Y, pt2.X, pt2.Y);
        }

        public void DrawLine(PenX pen, Point pt1, Point pt2)
        {
            this.DrawLine(pen, pt1.X, pt1.Y, pt2.X, pt2.Y);
        }

        public void DrawLines(PenX pen, PointF[] points)
        {
            pen.Use(p => this.G.DrawLines(p, ToPoints(points)));
        }

        public void DrawPolygon(PenX pen, PointF[] points)
        {
            pen.Use(p => this.G.DrawPolygon(p, ToPoints(points)));
        }

        public void FillPolygon(BrushX brush, PointF[] points)
        {
            this.Fill(brush, b => this.G.FillPolygon(b, ToPoints(points)));
        }

        public void DrawPath(PenX pen, GraphicsPathX path)
        {
            pen.Use(p => this.G.DrawPath(p, path.Path));
        }

        public void FillPath(BrushX brush, GraphicsPathX path)
        {
            this.Fill(brush, b => this.G.FillPath(b, path.Path));
        }

        public void DrawRectangle(PenX pen, float x, float y, float width, float height)
        {
            pen.Use(p => this.G.DrawRectangle(p, x, y, width, height));
        }

        public void DrawRectangle(PenX pen, Rectangle rect)
        {
            this.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);
        }

        public void FillRectangle(BrushX brush, int x, int y, int width, int height)
        {
            // Casting x to float makes the call resolve to the float overload instead of back to
            // this method; the other int arguments then convert implicitly.
            this.FillRectangle(brush, (float)x, y, width, height);
        }

        public void FillRectangle(BrushX brush, float x, float y, float width, float height)
        {
            this.Fill(brush, b => this.G.FillRectangle(b, x, y, width, height));
        }

        public void FillRectangle(BrushX brush, Rectangle rect)
        {
            // The cast on X sends the call straight to the float overload rather than through the
            // int one.
            this.FillRectangle(brush, (float)rect.X, rect.Y, rect.Width, rect.Height);
        }

        public void FillRectangle(BrushX brush, RectangleF rect)
        {
            this.FillRectangle(brush, rect.X, rect.Y, rect.Width, rect.Height);
        }

        public void DrawEllipse(PenX pen, float x, float y, float width, float height)
        {
            pen.Use(p => this.G.DrawEllipse(p, x, y, width, height));
        }

        public void DrawEllipse(PenX pen, Rectangle rect)
        {
            this.DrawEllipse(pen, rect.X, rect.Y, rect.Width, rect.Height);
        }

        public void DrawEllipse(PenX pen, RectangleF rect)
        {
            this.DrawEllipse(pen, rect.X, rect.Y, rect.Width, rect.Height);
        }

        public void FillEllipse(BrushX brush, float x, float y, float width, float height)
        {
            this.Fill(brush, b => this.G.FillEllipse(b, x, y, width, height));
        }

        public void FillEllipse(BrushX brush, Rectangle rect)
        {
            this.FillEllipse(brush, rect.X, rect.Y, rect.Width, rect.Height);
        }

        public void FillEllipse(BrushX brush, RectangleF rect)
        {
            this.FillEllipse(brush, rect.X, rect.Y, rect.Width, rect.Height);
        }

        /// <summary>Draws the text with its top left corner at (x, y).</summary>
        public void DrawString(string s, FontX font, BrushX brush, float x, float y)
        {
            this.Fill(brush, b => this.G.DrawString(s, font.Font, b, x, y));
        }

        /// <summary>Draws the bitmap at its own size in pixels.</summary>
        public void DrawImage(BitmapX image, Point point)
        {
            Bitmap source = image.ToBitmap();
            // Source and destination rectangles have the same size in pixels, so the bitmap is
            // copied pixel for pixel and not rescaled by its stored resolution.
            this.G.DrawImage(source, new Rectangle(point.X, point.Y, source.Width, source.Height), 0, 0, source.Width, source.Height, GraphicsUnit.Pixel);
        }

        /// <summary>The size of the text in whole pixels, rounded up.</summary>
        public Size MeasureString(string text, FontX font)
        {
            // Size.Ceiling rounds each side up; for example, a measured width of 40.2 becomes 41.
            return Size.Ceiling(this.G.MeasureString(text, font.Font));
        }

        /// <summary>The surface: (0, 0) and its width and height in pixels.</summary>
        public RectangleF GetBounds()
        {
            // Read from the bitmap itself, so it creates no Graphics and ignores any transform.
            return new RectangleF(0, 0, this.surface.Width, this.surface.Height);
        }

        public void Clear(Color color)
        {
            this.G.Clear(color);
        }

        public void TranslateTransform(float dx, float dy)
        {
            this.G.TranslateTransform(dx, dy);
        }

        public void RotateTransform(float angle)
        {
            this.G.RotateTransform(angle);
        }

        /// <summary>Copies the surface onto the target with its top left corner at (x, y).</summary>
        public void Flush(Graphics target, int x, int y)
        {
            // Flushing first makes pending drawing reach the bitmap before it is copied out.
            if (this.graphics != null) this.graphics.Flush();
            target.DrawImage(this.surface, new Rectangle(x, y, this.surface.Width, this.surface.Height), 0, 0, this.surface.Width, this.surface.Height, GraphicsUnit.Pixel);
        }

        /// <summary>A copy of the surface.</summary>
        public BitmapX ToBitmapX()
        {
            if (this.graphics != null) this.graphics.Flush();
            return BitmapX.Wrap(BitmapX.Copy(this.surface));
        }

        public void Dispose()
        {
            // The bitmap is kept. Setting the field to null lets G create a fresh Graphics on the
            // next call.
            if (this.graphics != null)
            {
                this.graphics.Dispose();
                this.graphics = null;
            }
        }

        // Properties
        private Graphics G
        {
            get
            {
                // Graphics.FromImage gives a Graphics with the identity transform and default
                // settings, so nothing from an earlier Graphics carries over.
                if (this.graphics == null) this.graphics = Graphics.FromImage(this.surface);
                return this.graphics;
            }
        }

        public float DpiX
        {
            // Reading the resolution also creates the Graphics when there is none yet.
            get { return this.G.DpiX; }
        }
    }
}

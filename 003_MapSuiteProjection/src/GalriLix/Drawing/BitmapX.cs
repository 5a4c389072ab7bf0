using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace GalriLix.Drawing
{
    /// <summary>
    /// A bitmap that a GraphicsX draws on or draws from.
    /// </summary>
    public sealed class BitmapX : ICloneable, IDisposable
    {
        // Fields
        private Bitmap bitmap;

        // Methods
        /// <summary>Loads an image file; the file is not kept open.</summary>
        public BitmapX(string fileName)
        {
            using (Image image = Image.FromFile(fileName))
            {
                this.bitmap = Copy(image);
            }
        }

        public BitmapX(int width, int height)
        {
            this.bitmap = new Bitmap(width, height);
        }

        /// <summary>Copies the image.</summary>
        public BitmapX(Image image)
        {
            this.bitmap = Copy(image);
        }

        private BitmapX()
        { }

        /// <summary>Takes the bitmap as it is, without copying it.</summary>
        internal static BitmapX Wrap(Bitmap bitmap)
        {
            BitmapX result = new BitmapX();
            result.bitmap = bitmap;
            return result;
        }

        /// <summary>A 32 bpp ARGB copy, pixel for pixel whatever the image's resolution.</summary>
        internal static Bitmap Copy(Image image)
        {
            Bitmap copy = new Bitmap(image.Width, image.Height);
            using (Graphics g = Graphics.FromImage(copy))
            {
                g.CompositingMode = CompositingMode.SourceCopy;
                g.DrawImage(image, new Rectangle(0, 0, image.Width, image.Height), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel);
            }
            return copy;
        }

        /// <summary>
        /// Loads the pixels of an HBITMAP into this bitmap, from its top left corner. The HBITMAP
        /// stays the caller's.
        /// </summary>
        public void FromHBitmap(IntPtr hBitmap)
        {
            using (Bitmap source = Image.FromHbitmap(hBitmap))
            using (Graphics g = Graphics.FromImage(this.bitmap))
            {
                g.CompositingMode = CompositingMode.SourceCopy;
                g.DrawImage(source, new Rectangle(0, 0, source.Width, source.Height), 0, 0, source.Width, source.Height, GraphicsUnit.Pixel);
            }
        }

        public object Clone()
        {
            return new BitmapX(this.bitmap);
        }

        /// <summary>The bitmap behind this one (not a copy).</summary>
        public Bitmap ToBitmap()
        {
            return this.bitmap;
        }

        public void Dispose()
        {
            this.bitmap.Dispose();
        }

        // Properties
        public int Width
        {
            get { return this.bitmap.Width; }
        }

        public int Height
        {
            get { return this.bitmap.Height; }
        }
    }
}

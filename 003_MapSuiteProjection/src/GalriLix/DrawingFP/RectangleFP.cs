namespace GalriLix.DrawingFP
{
    /// <summary>
    /// A rectangle in whole (fixed-point) units: location and size.
    /// </summary>
    public struct RectangleFP
    {
        // Fields
        public int X;
        public int Y;
        public int Width;
        public int Height;

        // Methods
        public RectangleFP(int x, int y, int width, int height)
        {
            this.X = x;
            this.Y = y;
            this.Width = width;
            this.Height = height;
        }
    }
}

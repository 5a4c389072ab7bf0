namespace GalriLix.Drawing
{
    /// <summary>
    /// An ordered pair of single-precision x- and y-coordinates.
    /// </summary>
    public struct PointF
    {
        // Fields
        public float X;
        public float Y;

        // Methods
        public PointF(float x, float y)
        {
            this.X = x;
            this.Y = y;
        }

        // Properties
        public bool IsEmpty
        {
            get { return (this.X == 0f) && (this.Y == 0f); }
        }
    }
}

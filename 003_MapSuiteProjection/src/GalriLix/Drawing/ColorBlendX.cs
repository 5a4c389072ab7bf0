/*
 * Holds paired arrays of colors and their float positions that describe a blend. Both constructors
 * give the two arrays the same length, but each property setter can replace one array with any
 * other.
 */
namespace GalriLix.Drawing
{
    public sealed class ColorBlendX
    {
        // Fields
        private float[] positions;
        private System.Drawing.Color[] colors;

        // Methods
        public ColorBlendX()
        {
            // The default size is a single slot in each array.
            this.positions = new float[1];
            this.colors = new System.Drawing.Color[1];
        }

        public ColorBlendX(int count)
        {
            this.positions = new float[count];
            this.colors = new System.Drawing.Color[count];
        }
        // Properties
        public System.Drawing.Color[] Colors
        {
            get { return this.colors; }
            set { this.colors = value; }
        }

        public float[] Positions
        {
            get { return this.positions; }
            set { this.positions = value; }
        }
    }
}

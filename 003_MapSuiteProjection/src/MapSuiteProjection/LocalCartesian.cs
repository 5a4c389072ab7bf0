namespace MapSuiteProjection
{
    /// <summary>
    /// Plain holder for coordinates in meters in the frame of a LocalCartesianProj.
    /// </summary>
    public class LocalCartesian
    {
        private double _X;
        private double _Y;
        private double _Z;

        public LocalCartesian(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public double X
        {
            get { return _X; }
            set { _X = value; }
        }

        public double Y
        {
            get { return _Y; }
            set { _Y = value; }
        }

        public double Z
        {
            get { return _Z; }
            set { _Z = value; }
        }
    }
}

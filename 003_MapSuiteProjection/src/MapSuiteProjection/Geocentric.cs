/*
 * Stores X, Y and Z through the properties without checking them. GeocentProj itself takes and
 * returns separate doubles, not this class.
 */
namespace MapSuiteProjection
{
    /// <summary>
    /// Plain holder for earth-centred, earth-fixed coordinates in meters.
    /// </summary>
    public class Geocentric
    {
        private double _X;
        private double _Y;
        private double _Z;

        public Geocentric(double x, double y, double z)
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

namespace MapSuiteProjection
{
    /// <summary>
    /// Plain holder for a geodetic position in degrees. The converters check the range, not this
    /// class.
    /// </summary>
    public class Geodetic
    {
        private double _Latitude;
        private double _Longitude;

        public Geodetic(double latitude, double longitude)
        {
            Latitude = latitude;
            Longitude = longitude;
        }

        public double Latitude
        {
            get { return _Latitude; }
            set { _Latitude = value; }
        }

        public double Longitude
        {
            get { return _Longitude; }
            set { _Longitude = value; }
        }
    }
}

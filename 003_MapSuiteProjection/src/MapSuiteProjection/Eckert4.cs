namespace MapSuiteProjection
{
    /// <summary>
    /// Plain holder for Eckert IV coordinates in meters; Eckert4Proj checks them when converting
    /// back.
    /// </summary>
    public class Eckert4
    {
        private double _Easting;
        private double _Northing;

        public Eckert4(double easting, double northing)
        {
            Easting = easting;
            Northing = northing;
        }

        public double Easting
        {
            get { return _Easting; }
            set { _Easting = value; }
        }

        public double Northing
        {
            get { return _Northing; }
            set { _Northing = value; }
        }
    }
}

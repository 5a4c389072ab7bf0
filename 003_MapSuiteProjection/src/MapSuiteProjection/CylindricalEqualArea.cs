namespace MapSuiteProjection
{
    /// <summary>
    /// This class object encapsulates the Cylindrical Equal Area Projection.
    /// This has applications for world projections.
    /// </summary>
    public class CylindricalEqualArea
    {
        private double _Northing;
        private double _Easting;
        /// <summary>
        /// Plain holder for easting and northing in meters. The constructor and setters store
        /// values without any range check, so any double, including NaN, is kept.
        /// </summary>
        public CylindricalEqualArea(double easting, double northing)
        {
            Northing = northing;
            Easting = easting;
        }

        public double Northing
        {
            get { return _Northing; }
            set { _Northing = value; }
        }

        public double Easting
        {
            get { return _Easting; }
            set { _Easting = value; }
        }

        public override string ToString()
        {
            string str = string.Format("Cyleqa: Easting {0} Northing: {1}", Easting, Northing);
            return str;
        }
    }
}

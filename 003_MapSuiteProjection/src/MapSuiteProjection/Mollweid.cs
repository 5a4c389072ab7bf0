namespace MapSuiteProjection
{
    /// <summary>
    /// The class Mollweid defines a map projection used primarily for small scale maps of the world 
    /// or continents.
    /// </summary>

    public class Mollweid
    {
        /// <summary>
        /// Plain holder for projected coordinates in meters. Nothing is checked here; MollweidProj
        /// rejects out-of-range values only when converting back to geodetic.
        /// </summary>
        private double _Northing;
        private double _Easting;
        /// <summary>
        /// This constructor takes the Easting and Northing fields as input.
        /// </summary>
        /// <param name="easting">PCS-Easting in Meters</param>
        /// <param name="northing">PCS-Northing in Meters</param>
        public Mollweid(double easting, double northing)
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
            // Output format is for display; nothing here parses it back.
            string str = string.Format("Mollweid: Easting {0} Northing: {1}", Easting, Northing);
            return str;
        }
    }
}

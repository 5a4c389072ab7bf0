/*
 * Holds an easting/northing pair as plain settable values and formats them as text for display.
 */
namespace MapSuiteProjection
{
    public class ObliqueMercator
    {
        private double _Easting;
        private double _Northing;

        public ObliqueMercator(double easting, double northing)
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

        public override string ToString()
        {
            // The label before Northing has a colon and the one before Easting does not, so output
            // reads like "ObliqueMercator: Easting 10 Northing: 20".
            string retVal = string.Format("ObliqueMercator: Easting {0} Northing: {1}", Easting, Northing);

            return retVal;
        }
    }
}

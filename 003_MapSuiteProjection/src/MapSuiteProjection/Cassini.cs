/*
 * Holds a Cassini grid coordinate as an easting and a northing, with no validation or conversion
 * logic, and formats it as text for display.
 */
namespace MapSuiteProjection
{
    public class Cassini
    {
        private double _Northing;
        private double _Easting;

        /// <summary>
        /// Stores both values through the properties without range checks, so any double, NaN
        /// included, is accepted.
        /// </summary>
        public Cassini(double easting, double northing)
        {
            this.Northing = northing;
            this.Easting = easting;
        }
        /// <summary>
        /// Gets or sets the Northing.
        /// </summary>
        public double Northing
        {
            get
            {
                return this._Northing;
            }
            set
            {
                this._Northing = value;
            }
        }
        /// <summary>
        /// Gets or sets the Easting.
        /// </summary>
        public double Easting
        {
            get
            {
                return this._Easting;
            }
            set
            {
                this._Easting = value;
            }
        }
        /// <summary>
        /// Cassini: Easting {this.Easting} Northing: {this.Northing}
        /// </summary>
        public override string ToString()
        {
            // For easting 100 and northing 200 this yields "Cassini: Easting 100 Northing: 200",
            // with numbers formatted by the current culture because no format provider is given.
            string info = string.Format("Cassini: Easting {0} Northing: {1}", this.Easting, this.Northing);
            return info;
        }
    }
}

using MapSuiteProjection;

namespace MapSuiteProjection
{
    ///<summary>
    /// Miller Cylindrical Projection
    ///</summary>
    public class MillerCylindrical
    {
        private double _Northing;
        ///<summary>
        /// Northing Value
        ///</summary>
        public double Northing
        {
            get
            {
                return _Northing;
            }
            set
            {
                _Northing = value;
            }
        }
        private double _Easting;
        ///<summary>
        /// Easting Value
        ///</summary>
        public double Easting
        {
            get
            {
                return _Easting;
            }
            set
            {
                _Easting = value;
            }
        }
        ///<summary>
        /// MillerCylindrical Constructor
        ///</summary>
        ///<param name="easting"></param>
        ///<param name="northing"></param>
        public MillerCylindrical(double easting, double northing)
        {
            // Only the two values are stored. The projection and ellipsoid that produced them are
            // not kept, so the caller must read them back with the same MillerCylindricalProj
            // settings.
            Northing = northing;
            Easting = easting;
        }
        /// <summary>
        ///Returns a human readable string
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // Values use the current culture's number format. Easting has no colon after its
            // label, while Northing has one.
            string temp = string.Format("MillerCylindrical: Easting {0} Northing: {1}", Easting, Northing);
            return temp;
        }


    }
}

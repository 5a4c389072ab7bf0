using System;
using MapSuiteProjection;

namespace MapSuiteProjection
{
    ///<summary>
    /// Miller Cylindrical Projection class. All methods are contained in this class.
    ///</summary>
    public class MillerCylindricalProj
    {

        #region Internal variables

        // Miller projection Error codes

        ///<summary>
        ///no errors
        ///</summary>
        internal const uint MILL_NO_ERROR = 0x0000;
        /// <summary>
        /// latitude error
        /// </summary>
        internal const uint MILL_LAT_ERROR = 0x0001;
        ///<summary>
        ///longitude error
        ///</summary>
        internal const uint MILL_LON_ERROR = 0x0002;
        /// <summary>
        /// easting error
        /// </summary>
        internal const uint MILL_EASTING_ERROR = 0x0004;
        /// <summary>
        /// northing error
        /// </summary>
        internal const uint MILL_NORTHING_ERROR = 0x0008;
        /// <summary>
        /// central meridian error
        /// </summary>
        internal const uint MILL_CENT_MER_ERROR = 0x0020;
        /// <summary>
        /// semi major axis error
        /// </summary>
        internal const uint MILL_A_ERROR = 0x0040;
        /// <summary>
        /// inverse flattening error
        /// </summary>
        internal const uint MILL_INV_F_ERROR = 0x0080;


        /// <summary>
        /// Literal pi is used instead of Math.PI, so the range checks compare against this exact
        /// value.
        /// </summary>
        private const double PI = 3.14159265358979323e0;
        private const double PI_OVER_2 = (PI / 2.0e0);
        private const double TWO_PI = (2.0e0 * PI);

        /// <summary>
        /// Defaults describe WGS84 with central meridian 0 and no false offsets. The values match
        /// what _Set_MillerCylindrical_Parameters would compute for that ellipsoid.
        /// </summary>
        private double Mill_Origin_Long = 0.0e0;
        private double Mill_False_Easting = 0.0e0;
        private double Mill_False_Northing = 0.0e0;
        private double Mill_a = 6378137.0e0;
        private double Mill_f = 0.0033528106647474805;

        /// <summary>
        /// es2 is the eccentricity squared, 2f - f^2. es4 and es6 are its square and cube, used
        /// only for Ra.
        /// </summary>
        private double es2 = 0.00669437999014138;
        private double es4 = 0.000044814723452405;
        private double es6 = 0.0000003000067879435;

        /// <summary>
        /// Ra is the radius of a sphere with the same area as the ellipsoid. Both directions of the
        /// projection work on this sphere.
        /// </summary>
        private double Ra = 6371007.1810824e0;
        /// <summary>
        /// Northing limit at either pole: (Ra/1.6)*ln((1+sin 72 deg)/(1-sin 72 deg)), about 14.68
        /// million metres.
        /// </summary>
        private double Mill_Delta_Northing = 14675058.0e0;
        /// <summary>
        /// Half the equator on the sphere: Ra*pi, about 20.02 million metres. The setter narrows
        /// one side when the central meridian is not zero.
        /// </summary>
        private double Mill_Max_Easting = 20015110.0e0;
        private double Mill_Min_Easting = -20015110.0e0;

        #endregion

        #region Constructor 


        ///<summary>
        ///constructor
        ///</summary>
        public MillerCylindricalProj() { }

        ///<summary>
        /// Constructor that sets the standard parameters to the class
        ///</summary>
        ///<param name="centralMeridian"></param>
        ///<param name="falseEasting"></param>
        ///<param name="falseNorthing"></param>
        public MillerCylindricalProj(double centralMeridian, double falseEasting, double falseNorthing)
        {
            // A rejected parameter set throws here, so a constructed object always holds accepted
            // values.
            var status = Set_MillerCylindrical_Parameters(centralMeridian, falseEasting, falseNorthing);
            if (!status)
                throw new System.Exception("Create MillerCylindrical Projection Object Failure");
        }

        #endregion


        #region Main Define
        ///<summary>
        /// Sets initial values to Miller class.
        ///</summary>
        ///<param name="Central_Meridian"></param>
        ///<param name="False_Easting"></param>
        ///<param name="False_Northing"></param>
        ///<returns>Returns true if parameters were processed correctly</returns>
        public bool Set_MillerCylindrical_Parameters(double Central_Meridian, double False_Easting, double False_Northing)
        {
            bool status = false;
            double a = Mill_a;
            double f = Mill_f;
            // The input is in degrees, and the internal setter expects radians.
            double cm = HelpFunc.Degree2Radian(Central_Meridian);
            // a and f are passed back unchanged, so only the meridian and offsets change here.
            long alg_status = _Set_MillerCylindrical_Parameters(a, f, cm, False_Easting, False_Northing);
            if (alg_status == MILL_NO_ERROR) status = true;
            return status;
        }

        ///<summary>
        /// Sets initial values to Miller class.
        ///</summary>
        ///<param name="Central_Meridian"></param>
        ///<param name="False_Easting"></param>
        ///<param name="False_Northing"></param>
        ///<param name="a"></param>
        ///<param name="f"></param>
        /// <returns></returns>
        internal long _Set_MillerCylindrical_Parameters(double a, double f, double Central_Meridian, double False_Easting, double False_Northing)
        {


            // f = 0 gives an infinite inv_f, which fails the 250..350 range check.
            double inv_f = 1.0 / f;
            // Each failed check ORs in its own bit, so one call can report several errors.
            long ret_val = (Int32)MILL_NO_ERROR;
            if (a <= 0.0) ret_val |= (Int32)MILL_A_ERROR;
            if ((inv_f < 250.0) || (inv_f > 350.0)) ret_val |= (Int32)MILL_INV_F_ERROR;
            // Meridians from -pi up to 2*pi are accepted. Values above pi are shifted into the
            // -pi..pi range further down.
            if ((Central_Meridian < -PI) || (Central_Meridian > TWO_PI)) ret_val |= (Int32)MILL_CENT_MER_ERROR;
            // State is only changed when every check passes, so a rejected call leaves the old
            // settings in place.
            if (ret_val == (Int32)MILL_NO_ERROR)
            {
                Mill_a = a;
                Mill_f = f;
                es2 = 2.0 * Mill_f - Mill_f * Mill_f;
                es4 = es2 * es2;
                es6 = es4 * es2;
                // Series for the radius of the sphere with the same area as the ellipsoid. For
                // WGS84 it gives about 6371007.18 m.
                Ra = Mill_a * (1.0 - (es2 / 6.0) - (17.0 * es4 / 360.0) - (67.0 * es6 / 3024.0));

                // For example, a 270 degree meridian is stored as -90 degrees.
                if (Central_Meridian > PI)
                    Central_Meridian -= TWO_PI;

                Mill_Origin_Long = Central_Meridian;
                Mill_False_Easting = False_Easting;
                Mill_False_Northing = False_Northing;

                // A meridian east of zero lowers the maximum easting. A meridian west of zero
                // raises the minimum easting instead. At zero the range is symmetric, plus or
                // minus 20015110.
                if (Mill_Origin_Long > 0.0)
                    Mill_Max_Easting = 19903915.0;
                else if (Mill_Origin_Long < 0.0)
                    Mill_Max_Easting = 20015110.0;
                else
                    Mill_Max_Easting = 20015110.0;

                if (Mill_Origin_Long > 0.0)
                    Mill_Min_Easting = -20015110.0;
                else if (Mill_Origin_Long < 0.0)
                    Mill_Min_Easting = -19903915.0;
                else
                    Mill_Min_Easting = -20015110.0;
            }



            return ret_val;
        }

        ///<summary>
        /// public Function to return user set parameters
        ///</summary>
        ///<param name="Central_Meridian"></param>
        ///<param name="False_Easting"></param>
        ///<param name="False_Northing"></param>
        public void Get_MillerCylindrical_Parameters(out double Central_Meridian, out double False_Easting, out double False_Northing)
        {
            double a, f, cm;
            // a and f are discarded, so only the meridian and offsets are returned.
            _Get_MillerCylindrical_Parameters(out a, out f, out cm, out False_Easting, out False_Northing);
            Central_Meridian = HelpFunc.Radian2Degree(cm);
        }

        ///<summary>
        /// Returns initial values that were used to create the Miller class.
        ///</summary>
        ///<param name="Central_Meridian"></param>
        ///<param name="False_Easting"></param>
        ///<param name="False_Northing"></param>
        ///<param name="a"></param>
        ///<param name="f"></param>
        /// <returns></returns>
        internal void _Get_MillerCylindrical_Parameters(out double a, out double f, out double Central_Meridian, out double False_Easting, out double False_Northing)
        {
            a = Mill_a;
            f = Mill_f;
            Central_Meridian = Mill_Origin_Long;
            False_Easting = Mill_False_Easting;
            False_Northing = Mill_False_Northing;
        }
        #endregion

        #region Geodetic to MillerCylindrical
        ///<summary>
        /// Projects Geodetic Location to MillerCylindrical Projection
        ///</summary>
        ///<param name="geo"></param>
        ///<param name="datum"></param>
        ///<param name="index"></param>
        ///<returns>Returns a MillerCylindrical object from Geodetic inputs</returns>
        public MillerCylindrical GeodeticToMillerCylindrical(Geodetic geo, ref Datum datum, Datum_Index index)
        {
            MillerCylindrical miller = null;
            // Ellipsoid_Parameters writes straight into Mill_a and Mill_f before they are
            // validated.
            if (datum.Ellipsoid_Parameters(index, out Mill_a, out Mill_f))
            {

                // Meridian and offsets are reapplied unchanged, so Ra and es2 are recomputed for
                // the chosen ellipsoid.
                _Set_MillerCylindrical_Parameters(Mill_a, Mill_f, Mill_Origin_Long, Mill_False_Easting, Mill_False_Northing);
                miller = GeodeticToMillerCylindrical(geo);
            }
            // This runs whether or not the lookup succeeded. It puts the object back on WGS84, so
            // later plain calls use WGS84 rather than the chosen ellipsoid.
            datum.WGS84_Parameters(out Mill_a, out Mill_f);
            _Set_MillerCylindrical_Parameters(Mill_a, Mill_f, Mill_Origin_Long, Mill_False_Easting, Mill_False_Northing);

            // Null means either the ellipsoid lookup failed or the conversion failed.
            return miller;
        }
        ///<summary>
        /// Projects Geodetic Location to MillerCylindrical Projection using WGS Datum
        ///</summary>
        ///<param name="geo"></param>
        ///<returns>Returns a MillerCylindrical object from Geodetic inputs</returns>
        public MillerCylindrical GeodeticToMillerCylindrical(Geodetic geo)
        {
            MillerCylindrical miller = null;
            if (geo == null)
            {
                return miller;
            }
            double easting = 0;
            double northing = 0;

            // This converts with whatever ellipsoid is currently set on the instance.
            bool status = ConvertGeodeticToMillerCylindrical(geo, out easting, out northing);
            if (status)
            {
                miller = new MillerCylindrical(easting, northing);
            }

            return miller;
        }
        ///<summary>
        /// Converts a Geodetic location to MillerCylindrical easting and northing
        ///</summary>
        ///<param name="geo"></param>
        ///<param name="easting"></param>
        ///<param name="northing"></param>
        ///<returns></returns>
        public bool ConvertGeodeticToMillerCylindrical(Geodetic geo, out double easting, out double northing)
        {
            easting = 0;
            northing = 0;
            if (geo == null)
            {
                return false;
            }
            return this.ConvertGeodeticToMillerCylindrical(geo.Latitude, geo.Longitude, out easting, out northing);
        }
        ///<summary>
        /// Converts latitude and longitude in degrees to MillerCylindrical easting and northing
        ///</summary>
        ///<param name="easting"></param>
        ///<param name="northing"></param>
        ///<param name="Latitude"></param>
        ///<param name="Longitude"></param>
        ///<returns></returns>
        public bool ConvertGeodeticToMillerCylindrical(double Latitude, double Longitude, out double easting, out double northing)
        {
            bool status = false;
            // Latitude and longitude are taken in degrees here, and the algorithm works in
            // radians.
            double lat = HelpFunc.Degree2Radian(Latitude);
            double lon = HelpFunc.Degree2Radian(Longitude);
            long alg_status = _Convert_Geodetic_To_MillerCylindrical(lat, lon, out easting, out northing);
            if (alg_status == MILL_NO_ERROR) status = true;
            return status;
        }
        ///<summary>
        /// Converts Geodetic values to MillerCylindrical Values.
        ///</summary>
        ///<param name="Latitude"></param>
        ///<param name="Longitude"></param>
        ///<param name="Easting"></param>
        ///<param name="Northing"></param>
        ///<returns></returns>
        internal long _Convert_Geodetic_To_MillerCylindrical(double Latitude, double Longitude, out double Easting, out double Northing)
        {
            Easting = 0.0;
            Northing = 0.0;
            // Miller's formula scales latitude by 0.8 before taking the sine, so the poles still
            // map to finite northings.
            double sin_temp = System.Math.Sin(0.8 * Latitude);
            double dLon;
            long ret_val = (int)MILL_NO_ERROR;
            if ((Latitude < -PI_OVER_2) || (Latitude > PI_OVER_2))
                ret_val |= (int)MILL_LAT_ERROR;
            // Longitude is accepted from -pi up to 2*pi, the same range as the central meridian.
            if ((Longitude < -PI) || (Longitude > TWO_PI))
                ret_val |= (int)MILL_LON_ERROR;
            if (ret_val != (int)MILL_NO_ERROR)
                return ret_val;

            // The offset from the meridian is wrapped into -pi..pi. For example, 350 degrees
            // against a 0 meridian gives -10 degrees.
            dLon = Longitude - Mill_Origin_Long;
            if (dLon > PI)
                dLon -= TWO_PI;
            if (dLon < -PI)
                dLon += TWO_PI;

            Easting = (Ra * dLon) + Mill_False_Easting;
            // The formula is northing = (Ra/1.6)*ln((1+sin 0.8phi)/(1-sin 0.8phi)). At the equator
            // this is 0. At 45 deg it is about Ra*0.8175, or 5.21 million metres.
            Northing = (Ra / 1.6) * System.Math.Log((1.0 + sin_temp) / (1.0 - sin_temp)) + Mill_False_Northing;
            return ret_val;
        }
        #endregion

        #region MillerCylindrical to Geodetic

        ///<summary>
        /// Converts MillerCylindrical inputs to Geodetic using user supplied datum parameters.
        ///</summary>
        ///<param name="miller"></param>
        ///<param name="datum"></param>
        ///<param name="index"></param>
        ///<returns></returns>
        public Geodetic MillerCylindricalToGeodetic(MillerCylindrical miller, ref Datum datum, Datum_Index index)
        {
            Geodetic geodetic = null;
            // This follows the same pattern as the forward overload. The chosen ellipsoid is used
            // only for this call, and WGS84 is restored afterwards.
            if (datum.Ellipsoid_Parameters(index, out Mill_a, out Mill_f))
            {
                _Set_MillerCylindrical_Parameters(Mill_a, Mill_f, Mill_Origin_Long, Mill_False_Easting, Mill_False_Northing);
                geodetic = MillerCylindricalToGeodetic(miller);
            }
            datum.WGS84_Parameters(out Mill_a, out Mill_f);
            _Set_MillerCylindrical_Parameters(Mill_a, Mill_f, Mill_Origin_Long, Mill_False_Easting, Mill_False_Northing);
            return geodetic;
        }
        ///<summary>
        /// Converts MillerCylindrical inputs to Geodetic using WGS84 datum
        ///</summary>
        ///<param name="miller"></param>
        ///<returns></returns>
        public Geodetic MillerCylindricalToGeodetic(MillerCylindrical miller)
        {
            Geodetic geodetic = null;
            double lattitude = 0;
            double longitude = 0;
            // A null miller returns false, so the result is null.
            bool status = ConvertMillerCylindricalToGeodetic(miller, out lattitude, out longitude);
            if (status) geodetic = new Geodetic(lattitude, longitude);
            return geodetic;
        }

        ///<summary>
        /// Converts a MillerCylindrical object to latitude and longitude in degrees
        ///</summary>
        ///<param name="miller"></param>
        ///<param name="Latitude"></param>
        ///<param name="Longitude"></param>
        ///<returns></returns>
        public bool ConvertMillerCylindricalToGeodetic(MillerCylindrical miller, out double Latitude, out double Longitude)
        {
            Latitude = 0.0;
            Longitude = 0.0;
            if (miller == null)
            {
                return false;
            }
            return this.ConvertMillerCylindricalToGeodetic(miller.Easting, miller.Northing, out Latitude, out Longitude);
        }
        ///<summary>
        /// Converts MillerCylindrical easting and northing to latitude and longitude in degrees
        ///</summary>
        ///<param name="Easting"></param>
        ///<param name="Northing"></param>
        ///<param name="Latitude"></param>
        ///<param name="Longitude"></param>
        ///<returns></returns>
        public bool ConvertMillerCylindricalToGeodetic(double Easting, double Northing, out double Latitude, out double Longitude)
        {
            Latitude = 0.0;
            Longitude = 0.0;
            double lattitude, longitude;
            bool status = false;
            long alg_status = _Convert_MillerCylindrical_To_Geodetic(Easting, Northing, out lattitude, out longitude);
            if (alg_status == 0)
            {
                status = true;
            }
            if (status)
            {
                Latitude = HelpFunc.Radian2Degree(lattitude);//convert to decimal degrees
                Longitude = HelpFunc.Radian2Degree(longitude);//convert to decimal degrees
            }
            return status;
        }
        ///<summary>
        /// Converts from MillerCylindrical to Geodetic
        ///</summary>
        ///<param name="Easting"></param>
        ///<param name="Northing"></param>
        ///<param name="Latitude"></param>
        ///<param name="Longitude"></param>
        ///<returns></returns>
        internal long _Convert_MillerCylindrical_To_Geodetic(double Easting, double Northing, out double Latitude, out double Longitude)
        {
            Latitude = 0.0;
            Longitude = 0.0;
            double dx, dy;
            long ret_val = (int)MILL_NO_ERROR;
            // Bounds are the false easting and northing plus the limits set in the setter. Points
            // outside them are rejected rather than clamped.
            if ((Easting < (Mill_False_Easting + Mill_Min_Easting)) ||
                (Easting > (Mill_False_Easting + Mill_Max_Easting)))
                ret_val |= (int)MILL_EASTING_ERROR;
            if ((Northing < (Mill_False_Northing - Mill_Delta_Northing)) ||
                (Northing > (Mill_False_Northing + Mill_Delta_Northing)))
                ret_val |= (int)MILL_NORTHING_ERROR;
            if (ret_val != (int)MILL_NO_ERROR)
                return ret_val;

            dy = Northing - Mill_False_Northing;
            dx = Easting - Mill_False_Easting;
            // This is the inverse of the forward northing: atan(sinh(0.8*dy/Ra))/0.8.
            Latitude = System.Math.Atan(System.Math.Sinh(0.8 * dy / Ra)) / 0.8;
            Longitude = Mill_Origin_Long + (dx / Ra);
            // Clamping removes rounding past the poles at the northing limit.
            if (Latitude > PI_OVER_2)
                Latitude = PI_OVER_2;
            else if (Latitude < -PI_OVER_2)
                Latitude = -PI_OVER_2;
            // A single wrap brings the longitude back into range. The clamp that follows covers
            // any leftover beyond plus or minus pi.
            if (Longitude > PI)
                Longitude = Longitude - TWO_PI;
            if (Longitude < (-PI))
                Longitude = Longitude + TWO_PI;
            if (Longitude > PI)
                Longitude = PI;
            else if (Longitude < -PI)
                Longitude = -PI;
            return ret_val;
        }
        #endregion
    }
}

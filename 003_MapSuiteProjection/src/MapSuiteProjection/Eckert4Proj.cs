/*
 * Converts between geodetic latitude and longitude in degrees and Eckert IV easting and northing
 * on an ellipsoid. Set_Eckert4_Parameters validates the ellipsoid and central meridian, then
 * derives the radius factors Ra0 and Ra1 and the easting limits that both conversions read. The
 * forward path solves for an auxiliary angle by Newton iteration, and the inverse computes that
 * angle in closed form from northing. Public methods work in degrees and return bools; the
 * internal underscore methods work in radians and return OR-ed ECK4_* error bits, with zero
 * meaning success. The datum overloads swap in another ellipsoid for one conversion, then reset to
 * the datum's WGS84 values.
 */
using System;
using System.Runtime.CompilerServices;

namespace MapSuiteProjection
{
    public class Eckert4Proj
    {
        /// <summary>
        /// Error bits combine with OR: a nonpositive a together with an inverse flattening of 400
        /// yields 0x0040 | 0x0080 = 0x00C0.
        /// </summary>
        internal const uint ECK4_NO_ERROR = 0x00000;
        internal const uint ECK4_LAT_ERROR = 0x0001;
        internal const uint ECK4_LON_ERROR = 0x0002;
        internal const uint ECK4_EASTING_ERROR = 0x0004;
        internal const uint ECK4_NORTHING_ERROR = 0x0008;
        internal const uint ECK4_CENT_MER_ERROR = 0x0020;
        internal const uint ECK4_A_ERROR = 0x0040;
        internal const uint ECK4_INV_F_ERROR = 0x0080;

        private const double PI = 3.14159265358979323;
        private const double PI_OVER_2 = (PI / 2.0);
        private const double TWO_PI = (2.0 * PI);
        private const double two_PLUS_PI_OVER_2 = ((2.0 + PI / 2.0));

        private double Eck4_Origin_Long;
        private double Eck4_False_Easting;
        private double Eck4_False_Northing;

        /// <summary>
        /// NUM(theta) = theta + sin*cos + 2*sin. It rises from -(2+PI/2) at -PI/2 to 2+PI/2 at
        /// PI/2, so dividing it by two_PLUS_PI_OVER_2 maps it into [-1, 1].
        /// </summary>
        private double NUM(double Theta, double SinTheta, double CosTheta)
        {
            double value = Theta + (SinTheta * CosTheta) + (2.0 * SinTheta);
            return value;
        }

        /// <summary>
        /// The parameterless constructor relies on these initial values until
        /// Set_Eckert4_Parameters recomputes them; the origin longitude and false offsets start at
        /// 0.
        /// </summary>
        private double Eck4_a = 6378137.0;
        private double Eck4_f = 1.0 / 298.257223563;
        private double es2 = 6.69437999014138e-3;
        private double es4 = 44.814723452405e-6;
        private double es6 = 0.3000067879435e-6;
        private double Ra0 = 2690082.6043273;
        private double Ra1 = 8451143.5741087;
        private double Eck4_Delta_Northing = 8451144.0;
        private double Eck4_Max_Easting = 16902288.0;
        private double Eck4_Min_Easting = -16902288.0;

        public Eckert4Proj()
        { }

        /// <summary>
        /// The central meridian is in degrees; the constructor throws if any parameter is rejected.
        /// </summary>
        public Eckert4Proj(double centralMeridian, double falseEasting, double falseNorthing)
        {
            bool ret = Set_Eckert4_Parameters(centralMeridian, falseEasting, falseNorthing);
            if (!ret)
            {
                throw new Exception("Create Eckert4 Projection Object Failure");
            }
        }

        /// <summary>
        /// Reuses the current a and f and converts the meridian from degrees, so only the meridian
        /// and offsets change.
        /// </summary>
        public bool Set_Eckert4_Parameters(double Central_Meridian, double False_Easting, double False_Northing)
        {
            double a = Eck4_a;
            double f = Eck4_f;
            double cm = HelpFunc.Degree2Radian(Central_Meridian);
            long ret = _Set_Eckert4_Parameters(a, f, cm, False_Easting, False_Northing);
            bool result = (ret == (long)ECK4_NO_ERROR);
            return result;
        }

        /// <summary>
        /// Takes radians. Nothing is stored unless every check passes, so a rejected call leaves
        /// the previous setup in place.
        /// </summary>
        internal long _Set_Eckert4_Parameters(double a, double f, double Central_Meridian, double False_Easting, double False_Northing)
        {
            double Rad;
            double inv_f = 1 / f;
            long Error_Code = ECK4_NO_ERROR;

            if (a <= 0.0)
            {						        /* Semi-major axis must be greater than zero */
                Error_Code |= ECK4_A_ERROR;
            }
            if ((inv_f < 250.0) || (inv_f > 350.0))
            {							/* Flattening must be between 250 and 350 */
                Error_Code |= ECK4_INV_F_ERROR;
            }
            if ((Central_Meridian < -PI) || (Central_Meridian > TWO_PI))
            { /* Origin Longitude out of range */
                Error_Code |= ECK4_CENT_MER_ERROR;
            }

            if (Error_Code == (long)ECK4_NO_ERROR)
            { /* no errors */
                Eck4_a = a;
                Eck4_f = f;
                // es2 is the squared eccentricity derived from f. Rad is a series in es2 that
                // gives one sphere radius, scaled into Ra0 for easting and Ra1 for northing.
                es2 = 2.0 * Eck4_f - Eck4_f * Eck4_f;
                es4 = es2 * es2;
                es6 = es4 * es2;
                Rad = Eck4_a * (1.0 - es2 / 6.0 - 17.0 * es4 / 360.0 - 67.0 * es6 / 3024.0);

                Ra0 = 0.4222382 * Rad;
                Ra1 = 1.3265004 * Rad;

                // Meridians from -PI to 2PI are accepted, and those above PI are shifted down:
                // 3PI/2 (270 degrees) becomes -PI/2.
                if (Central_Meridian > PI)
                    Central_Meridian -= TWO_PI;

                Eck4_Origin_Long = Central_Meridian;
                Eck4_False_Easting = False_Easting;
                Eck4_False_Northing = False_Northing;

                // The easting limits the inverse checks depend on which side of zero the central
                // meridian lies.
                if (Eck4_Origin_Long > 0.0)
                { 								/* Central Meridian is East of zero  */
                    Eck4_Max_Easting = 16808386.0;
                    Eck4_Min_Easting = -16902288.0;
                }
                else if (Eck4_Origin_Long < 0.0)
                { 							/* Central Meridian is West of zero  */
                    Eck4_Max_Easting = 16902288.0;
                    Eck4_Min_Easting = -16808386.0;
                }
                else
                {															/* Central Meridian is the Prime Meridian */
                    Eck4_Max_Easting = 16902288.0;
                    Eck4_Min_Easting = -16902288.0;
                }
            }
            return (Error_Code);
        }

        public void Get_Eckert4_Parameters(out double Central_Meridian, out double False_Easting, out double False_Northing)
        {
            double a;
            double f;
            _Get_Eckert4_Parameters(out a, out f, out Central_Meridian, out False_Easting, out False_Northing);
            Central_Meridian = HelpFunc.Radian2Degree(Central_Meridian);
        }  

        /// <summary>
        /// Returns the stored values unchanged, with the meridian in radians.
        /// </summary>
        internal void _Get_Eckert4_Parameters(out double a, out double f, out double Central_Meridian, out double False_Easting, out double False_Northing)
        {
            a = Eck4_a;
            f = Eck4_f;
            Central_Meridian = Eck4_Origin_Long;
            False_Easting = Eck4_False_Easting;
            False_Northing = Eck4_False_Northing;
        }

        /* CONVERT Geodetic TO Eckert4 GRID COORDINATES */
        public Eckert4 GeodeticToEckert4(Geodetic geo, ref Datum datum, Datum_Index index)
        {
            // Ellipsoid_Parameters writes straight into Eck4_a and Eck4_f, and the conversion runs
            // only when that lookup succeeds. In every case the fields are then reset from
            // WGS84_Parameters and re-applied, keeping the stored meridian and offsets. Returns
            // null when the lookup fails.
            Eckert4 eckert4 = null;

            if (datum.Ellipsoid_Parameters(index, out Eck4_a, out Eck4_f) == true)
            {
                _Set_Eckert4_Parameters(Eck4_a, Eck4_f, Eck4_Origin_Long, Eck4_False_Easting, Eck4_False_Northing);
                eckert4 = GeodeticToEckert4(geo);
            }
            datum.WGS84_Parameters(out Eck4_a, out Eck4_f);
            _Set_Eckert4_Parameters(Eck4_a, Eck4_f, Eck4_Origin_Long, Eck4_False_Easting, Eck4_False_Northing);

            return eckert4;
        }

        public Eckert4 GeodeticToEckert4(Geodetic geo)
        {
            Eckert4 eckert4 = null;

            // A null point gives null rather than an exception; so does a coordinate the range
            // check rejects.
            if (geo == null)
                return eckert4;

            double Easting, Northing;
            bool ret = ConvertGeodeticToEckert4(geo, out Easting, out Northing);
            if (ret)
            {
                eckert4 = new Eckert4(Easting, Northing);
            }
            return eckert4;
        }

        public bool ConvertGeodeticToEckert4(Geodetic geo, out double Easting, out double Northing)
        {
            Easting = 0;
            Northing = 0;

            if (geo == null)
                return false;

            return ConvertGeodeticToEckert4(geo.Latitude, geo.Longitude, out Easting, out Northing);
        }

        /// <summary>
        /// Takes degrees. Easting and Northing stay 0 when the range check fails.
        /// </summary>
        public bool ConvertGeodeticToEckert4(double Latitude, double Longitude, out double Easting, out double Northing)
        {
            bool result = false;
            double lon = HelpFunc.Degree2Radian(Longitude);
            double lat = HelpFunc.Degree2Radian(Latitude);

            long ret = _Convert_Geodetic_To_Eckert4(lat, lon, out Easting, out Northing);
            if ( ret == ((long)ECK4_NO_ERROR) )
            {
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Takes radians. Latitude must lie in [-PI/2, PI/2] and longitude in [-PI, 2PI].
        /// </summary>
        internal long _Convert_Geodetic_To_Eckert4(double Latitude,
                                            double Longitude,
                                            out double Easting,
                                            out double Northing)
        {
            Easting = 0;
            Northing = 0;

            double SinLat = Math.Sin(Latitude);
            double Theta, SinTheta, CosTheta, f, Step;
            double Delta_Theta = Latitude / 2.0;
            double Delta = 1.0;
            double ConvergenceCriterion = .000000000485;
            double Lambda;

            long Error_Code = ECK4_NO_ERROR;

            /* Check for Valid coordinate range */
            if ((Latitude < -PI_OVER_2) || (Latitude > (PI_OVER_2)))
            {
                Error_Code |= ECK4_LAT_ERROR;
            }
            if ((Longitude < -PI) || (Longitude > (TWO_PI)))
            {
                Error_Code |= ECK4_LON_ERROR;
            }
            if (Error_Code == ECK4_NO_ERROR)
            {
                /* no errors */
                Lambda = Longitude - Eck4_Origin_Long;
                // Lambda, the offset from the central meridian, is wrapped into [-PI, PI]:
                // longitude 3.5 with origin 0 becomes 3.5 - 2PI, about -2.78.
                if (Lambda > PI)
                {
                    Lambda -= TWO_PI;
                }
                if (Lambda < -PI)
                {
                    Lambda += TWO_PI;
                }
                // Newton iteration on NUM(theta) - (2+PI/2)*sin(lat), starting at lat/2. The
                // divisor 2*cos(theta)*(1+cos(theta)) is the derivative of NUM. The loop has no
                // iteration cap and stops once a step is at most 4.85e-10 rad or no longer shrinks.
                while (Math.Abs(Delta) > ConvergenceCriterion)
                {
                    SinTheta = Math.Sin(Delta_Theta);
                    CosTheta = Math.Cos(Delta_Theta);
                    f = NUM(Delta_Theta, SinTheta, CosTheta);
                    Step = -(f - two_PLUS_PI_OVER_2 * SinLat) / (2.0 * CosTheta * (1.0 + CosTheta));
                    if (Math.Abs(Step) >= Math.Abs(Delta))
                        break;
                    Delta = Step;
                    Delta_Theta += Delta;
                }
                // At latitude 0, SinLat is 0 and the first step is 0, so theta stays 0. Northing
                // is then the false northing, and Easting is 2*Ra0*Lambda plus the false easting.
                Easting = Ra0 * Lambda * (1.0 + Math.Cos(Delta_Theta)) + Eck4_False_Easting;
                Northing = Ra1 * Math.Sin(Delta_Theta) + Eck4_False_Northing;
            }
            return (Error_Code);
        }

        /* CONVERT Eckert4 GRID COORDINATES TO Geodetic */
        public Geodetic Eckert4ToGeodetic(Eckert4 eckert4, ref Datum datum, Datum_Index index)
        {
            // Mirrors the datum overload of GeodeticToEckert4: the ellipsoid comes from the datum,
            // the conversion runs only on a successful lookup, and the fields are always reset
            // from WGS84_Parameters afterwards.
            Geodetic geo = null;

            if (datum.Ellipsoid_Parameters(index, out Eck4_a, out Eck4_f) == true)
            {
                _Set_Eckert4_Parameters(Eck4_a, Eck4_f, Eck4_Origin_Long, Eck4_False_Easting, Eck4_False_Northing);
                geo = Eckert4ToGeodetic(eckert4);
            }
            datum.WGS84_Parameters(out Eck4_a, out Eck4_f);
            _Set_Eckert4_Parameters(Eck4_a, Eck4_f, Eck4_Origin_Long, Eck4_False_Easting, Eck4_False_Northing);

            return geo;
        }

        public Geodetic Eckert4ToGeodetic(Eckert4 eckert4)
        {
            Geodetic geo = null;
            double Latitude;
            double Longitude;
            // A null or out-of-range point gives null.
            bool ret = ConvertEckert4ToGeodetic(eckert4, out Latitude, out Longitude);
            if ( ret)
            {
                geo = new Geodetic(Latitude, Longitude);
            }
            return geo;
        }

        public bool ConvertEckert4ToGeodetic(Eckert4 eckert4, out double Latitude, out double Longitude)
        {
            Latitude = 0;
            Longitude = 0;

            if (eckert4 == null)
                return false;

            return ConvertEckert4ToGeodetic(eckert4.Easting, eckert4.Northing, out Latitude, out Longitude);
        }

        /// <summary>
        /// Outputs degrees; both values stay 0 when the range check fails.
        /// </summary>
        public bool ConvertEckert4ToGeodetic(double Easting, double Northing, out double Latitude, out double Longitude)
        {
            Latitude = 0;
            Longitude = 0;
            double radlat, radlon;
            long ret = _Convert_Eckert4_To_Geodetic(Easting, Northing, out radlat, out radlon);
            bool result = (ret == ((long)ECK4_NO_ERROR));
            if (result)
            {
                Latitude = HelpFunc.Radian2Degree(radlat);
                Longitude = HelpFunc.Radian2Degree(radlon);
            }
            return result;
        }

        internal long _Convert_Eckert4_To_Geodetic(double Easting,
                                              double Northing,
                                              out double Latitude,
                                              out double Longitude)
        {
            Latitude = 0;
            Longitude = 0;

            double Theta_Prime;
            double Sin_Theta1, Cos_Theta1;
            double Sin_BigTheta, Cos_BigTheta;
            double Big_Theta;
            double DX, DY;
            double Temp_Ratio;

            long Error_Code = ECK4_NO_ERROR;
            // Valid input lies in a window around the false origin: easting within the
            // meridian-dependent limits, and northing within Eck4_Delta_Northing of the false
            // northing.
            if ((Easting < (Eck4_False_Easting + Eck4_Min_Easting)) ||
                (Easting > (Eck4_False_Easting + Eck4_Max_Easting)))
            {
                Error_Code |= ECK4_EASTING_ERROR;
            }
            if ((Northing < (Eck4_False_Northing - Eck4_Delta_Northing)) ||
                (Northing > (Eck4_False_Northing + Eck4_Delta_Northing)))
            {
                Error_Code |= ECK4_NORTHING_ERROR;
            }
            if (Error_Code == ECK4_NO_ERROR)
            {
                /* no errors */
                DY = Northing - Eck4_False_Northing;
                DX = Easting - Eck4_False_Easting;
                // Eck4_Delta_Northing is slightly larger than the default Ra1, so DY/Ra1 can
                // exceed 1 in magnitude; clamping it keeps Asin from returning NaN.
                Temp_Ratio = DY / Ra1;
                if (Temp_Ratio > 1.0)
                    Temp_Ratio = 1.0;
                else if (Temp_Ratio < -1.0)
                    Temp_Ratio = -1.0;
                Theta_Prime = System.Math.Asin(Temp_Ratio);
                Sin_Theta1 = Math.Sin(Theta_Prime);
                Cos_Theta1 = Math.Cos(Theta_Prime);

                // NUM(theta) divided by 2+PI/2 is the sine of latitude, which undoes the forward
                // equation; at theta = PI/2 the ratio is exactly 1.
                Big_Theta = NUM(Theta_Prime, Sin_Theta1, Cos_Theta1);
                Latitude = Math.Asin(Big_Theta / two_PLUS_PI_OVER_2);
                // Inverts Easting = Ra0*Lambda*(1+cos theta). With DY = 0, theta is 0, latitude is
                // 0, and longitude is the origin plus DX/(2*Ra0).
                Longitude = Eck4_Origin_Long + DX / (Ra0 * (1.0 + Cos_Theta1));

                if (Latitude > PI_OVER_2)
                    Latitude = PI_OVER_2;
                else if (Latitude < -PI_OVER_2)
                    Latitude = -PI_OVER_2;

                // One 2PI wrap brings the longitude back toward [-PI, PI]; anything still outside
                // is clamped to the nearest edge.
                if (Longitude > PI)
                    Longitude = (Longitude - TWO_PI);
                if (Longitude < -PI)
                    Longitude = (Longitude + TWO_PI);

                if (Longitude > PI)
                    Longitude = (PI);
                else if (Longitude < -PI)
                    Longitude = -PI;
            }
            return (Error_Code);
        }
    }
}

using System;

namespace MapSuiteProjection
{
    /// <summary>
    /// Conversions read the instance fields, and the datum overloads overwrite them during a call,
    /// so calls sharing one instance must not overlap.
    /// </summary>
    public class MollweidProj
    {
        /// <summary>
        /// Error codes are bit flags combined with |, so one call can report several problems at
        /// once; zero alone means success.
        /// </summary>
        internal const uint MOLL_NO_ERROR = 0x0000;
        internal const uint MOLL_LAT_ERROR = 0x0001;
        internal const uint MOLL_LON_ERROR = 0x0002;
        internal const uint MOLL_EASTING_ERROR = 0x0004;
        internal const uint MOLL_NORTHING_ERROR = 0x0008;
        internal const uint MOLL_CENT_MER_ERROR = 0x0020;
        internal const uint MOLL_A_ERROR = 0x0040;
        internal const uint MOLL_INV_F_ERROR = 0x0080;

        const double PI = 3.14159265358979323e0;
        const double PI_OVER_2 = (PI / 2.0);
        const double MAX_LAT = (PI / 2.0);
        const double TWO_PI = (2.0 * PI);

        double Moll_Origin_Long;
        double Moll_False_Easting;
        double Moll_False_Northing;
        /// <summary>
        /// Defaults are the WGS84 ellipsoid with its derived terms precomputed, so a
        /// default-constructed object converts with origin longitude 0 and no false offsets without
        /// calling Set_Mollweide_Parameters.
        /// </summary>
        double Moll_a = 6378137.0;
        double Moll_f = 0.0033528106647474805;

        double es2 = 0.00669437999014138;
        double es4 = 0.00004481472345239804;
        double es6 = 0.0000003000678794349959;
        double Sqrt2_Ra =     9009964.7614632;
        double Sqrt8_Ra =    18019929.52292608;
        /// <summary>
        /// These bounds are rounded just above Sqrt2_Ra (northing at a pole) and Sqrt8_Ra (easting
        /// at ±180° on the equator), so edge points pass the inverse range checks.
        /// </summary>
        double Moll_Delta_Northing = 9009965.000000;
        double Moll_Max_Easting = 18019930.000000;
        double Moll_Min_Easting = -18019930.000000;

        /// <summary>
        /// Default constructor
        /// </summary>
        public MollweidProj() { }

        /// <summary>
        /// Unlike Set_Mollweide_Parameters, this reports bad input by throwing; the central
        /// meridian is in degrees.
        /// </summary>
        public MollweidProj(double centralMeridian, double falseEasting, double falseNorthing)
        {
            bool f = Set_Mollweide_Parameters(centralMeridian, falseEasting, falseNorthing);
            if (f == false)
            {
                throw new Exception("Create Mollweide Projection Object Failure");
            }
        }
        /// <summary>
        /// The function Set_Mollweide_Parameters receives the Mollweide projection parameters 
        /// as defined by the user to be used in the conversion routines.
        /// Specifically, Central_Meridian is set to the Central_Meridian passed in.
        /// False_Easting and False_Northing are set to the values passed in.
        /// </summary>
        /// <param name="Central_Meridian">Degree</param>
        /// <param name="False_Easting">Meter</param>
        /// <param name="False_Northing">Meter</param>
        public bool Set_Mollweide_Parameters(double Central_Meridian, double False_Easting,
            double False_Northing)
        {
            bool f = false;
            double a = Moll_a;
            double flattening = Moll_f;
            double centralMeridian = HelpFunc.Degree2Radian(Central_Meridian);
            long error_Code = _Set_Mollweide_Parameters(a, flattening, centralMeridian, False_Easting, False_Northing);
            if (error_Code == MOLL_NO_ERROR)
            {
                f = true;
            }
            return f;
        }

        /// <param name="a">Equatorial Radius in meters(input)</param>
        /// <param name="f">Flattening (input)</param>
        /// <param name="Central_Meridian">central meridian in radians (input)</param>
        /// <param name="False_Easting">false easting in meters (input)</param>
        /// <param name="False_Northing">false northing in meters (input)</param>
        internal long _Set_Mollweide_Parameters(double a, double f, double
             Central_Meridian, double False_Easting, double False_Northing)
        {
            double temp;
            // An f of zero gives an infinite inverse, which fails the 250–350 check below; WGS84
            // (about 298.26) passes.
            double inv_f = 1 / f;
            long Error_Code = MOLL_NO_ERROR;

            if (a <= 0.0)
            { /* Semi-major axis must be greater than zero */
                Error_Code |= MOLL_A_ERROR;
            }
            if ((inv_f < 250) || (inv_f > 350))
            { /* Inverse flattening must be between 250 and 350 */
                Error_Code |= MOLL_INV_F_ERROR;
            }
            // Accepts -π to 2π so meridians given as 0–360° east are allowed; values above π are
            // folded into range further down.
            if ((Central_Meridian < -PI) || (Central_Meridian > TWO_PI))
            { /* Origin Longitude out of range */
                Error_Code |= MOLL_CENT_MER_ERROR;
            }

            // Fields change only when every check passes, so a rejected call keeps the previous
            // parameters.
            if (Error_Code == MOLL_NO_ERROR)
            { /* no errors */
                Moll_a = a;
                Moll_f = f;
                // es2 is the squared eccentricity 2f − f²; es4 and es6 are its powers for the
                // series below.
                es2 = 2 * Moll_f - Moll_f * Moll_f;
                es4 = es2 * es2;
                es6 = es4 * es2;

                // Series for the authalic radius. For WGS84 it gives about 6371007.2 m, hence
                // Sqrt2_Ra ≈ 9009964.8 and Sqrt8_Ra ≈ 18019929.5, matching the field defaults.
                temp = Moll_a * (1.0 - es2 / 6.0 - 17.0 * es4 / 360.0 -
                   67.0 * es6 / 3024.0);
                Sqrt2_Ra = Math.Sqrt(2.0) * temp;
                Sqrt8_Ra = Math.Sqrt(8.0) * temp;

                if (Central_Meridian > PI)
                    Central_Meridian -= TWO_PI;
                Moll_Origin_Long = Central_Meridian;

                Moll_False_Easting = False_Easting;
                Moll_False_Northing = False_Northing;

                // The easting window shrinks on one side to 17919819 m depending on the sign of
                // the central meridian; the inverse conversion rejects eastings outside it.
                if (Moll_Origin_Long > 0)
                {
                    Moll_Max_Easting = 17919819.0;
                    Moll_Min_Easting = -18019930.0;
                }
                else if (Moll_Origin_Long < 0)
                {
                    Moll_Max_Easting = 18019930.0;
                    Moll_Min_Easting = -17919819.0;
                }
                else
                {
                    Moll_Max_Easting = 18019930.0;
                    Moll_Min_Easting = -18019930.0;
                }
            }
            return (Error_Code);
        }

        /// <summary>
        /// The function Get_Mollweide_Parameters returns the current values for 
        /// the Mollweide projection parameters.
        /// </summary>
        /// <param name="Central_Meridian">central meridian of the projection</param>
        /// <param name="False_Easting">Easting (X) at center of projection </param>
        /// <param name="False_Northing">Northing (Y) at center of projection </param>
        public void Get_Mollweide_Parameters(out double Central_Meridian, out double False_Easting, out double False_Northing)
        {
            double Equatorial_Radius;
            double Flattening;
            _Get_Mollweide_Parameters(out Equatorial_Radius, out Flattening, out Central_Meridian, out False_Easting, out False_Northing);
            // Only the meridian is converted back to degrees; the false offsets stay in meters.
            Central_Meridian = HelpFunc.Radian2Degree(Central_Meridian);
        }

        /// <summary>
        /// The function _Get_Mollweide_Parameters returns the current values for 
        /// the Mollweide projection parameters.
        /// </summary>
        /// <param name="a"> Equatorial Radius in meters(output)</param>
        /// <param name="f"> Flattening (output)</param>
        /// <param name="Central_Meridian">central meridian in radians (output)</param>
        /// <param name="False_Easting">false easting in meters (output)</param>
        /// <param name="False_Northing">false northing in meters (output)</param>
        internal void _Get_Mollweide_Parameters(out double a, out double f, out double Central_Meridian, out double False_Easting, out double False_Northing
        )
        {
            a = Moll_a;
            f = Moll_f;
            Central_Meridian = Moll_Origin_Long;
            False_Easting = Moll_False_Easting;
            False_Northing = Moll_False_Northing;
        }

        /// <summary>
        /// The function Geodetic_To_Mollweide converts Geodetic (latitude and longitude) coordinates 
        /// to Mollweide projection (easting and northing) coordinates, according to the current ellipsoid 
        /// and Mollweide projection parameters. If any errors occur, the error code(s) are returned
        /// by the function, otherwise Mollweide_Easting and Mollweide_Northing are returned.
        /// </summary>
        /// <param name="geo">Geodetic object</param>
        /// <param name="datum">Datum object</param>
        /// <param name="index">Datum index</param>
        public Mollweid GeodeticToMollweide(Geodetic geo, ref Datum datum, Datum_Index index)
        {
            Mollweid moll = null;
            // Ellipsoid_Parameters writes straight into Moll_a and Moll_f, and the stored origin
            // and offsets are fed back in, so only the ellipsoid changes for this conversion.
            // Returns null if the lookup or the conversion fails.
            bool f = datum.Ellipsoid_Parameters(index, out Moll_a, out Moll_f);
            if (f == true)
            {
                _Set_Mollweide_Parameters(Moll_a, Moll_f,
                Moll_Origin_Long, Moll_False_Easting, Moll_False_Northing);
                moll = GeodeticToMollweide(geo);
            }
            // WGS84 is always restored afterwards, even when the lookup failed, because the out
            // parameters may already have overwritten Moll_a and Moll_f. Any other ellipsoid set
            // earlier is not kept.
            datum.WGS84_Parameters(out Moll_a, out Moll_f);
            _Set_Mollweide_Parameters(Moll_a, Moll_f,
                Moll_Origin_Long, Moll_False_Easting, Moll_False_Northing);
            return moll;
        }

        /// <param name="geo">geodetic object</param>
        public Mollweid GeodeticToMollweide(Geodetic geo)
        {
            Mollweid moll = null;
            // Null input gives null rather than an exception, as does out-of-range input.
            if (geo == null)
            {
                return moll;
            }
            double Easting, Northing;
            bool f = ConvertGeodeticToMollweide(geo, out Easting, out Northing);
            if (f)
            {
                moll = new Mollweid(Easting, Northing);
            }
            return moll;
        }

        /// <param name="geo">geodetic</param>
        public bool ConvertGeodeticToMollweide(Geodetic geo, out double Easting, out double Northing)
        {
            Easting = 0;
            Northing = 0;
            if (geo == null)
            {
                return false;
            }
            return ConvertGeodeticToMollweide(geo.Latitude, geo.Longitude, out Easting, out Northing);
        }

        /// <param name="Latitude">Latitude in degree</param>
        /// <param name="Longitude">Longitude in degree</param>
        public bool ConvertGeodeticToMollweide(double Latitude, double Longitude, out double Easting, out double Northing)
        {
            bool f = false;
            double latitude_Radian = HelpFunc.Degree2Radian(Latitude);
            double longitude_Radian = HelpFunc.Degree2Radian(Longitude);
            long ret = _Convert_Geodetic_To_Mollweide(latitude_Radian, longitude_Radian, out Easting, out Northing);
            if (ret == MOLL_NO_ERROR)
            {
                f = true;
            }
            return f;
        }

        /// <param name="Latitude">Latitude in radian (input)</param>
        /// <param name="Longitude">Longitude in radian (input)</param>
        /// <param name="Easting">Easting (X) in meters (output)</param>
        /// <param name="Northing">Northing (Y) in meters (output)</param>
        internal long _Convert_Geodetic_To_Mollweide(double Latitude,
                                           double Longitude,
                                           out double Easting,
                                           out double Northing)
        {
            Easting = 0;
            Northing = 0;
            // The forward projection solves 2θ + sin 2θ = π sin φ by Newton iteration. Phi is the
            // right-hand side, and Delta_Phi starts at the latitude and converges to 2θ. Epsilon
            // starts above Tolerance and above any first step so the loop runs at least once.
            double Phi = PI * Math.Sin(Latitude);
            double Delta_Long;
            double Theta;
            double Delta_Phi = Latitude;
            double Epsilon = 1.0;
            double Step;
            double Tolerance = .000000000485E0;
            long Error_Code = MOLL_NO_ERROR;
            /*  Check for errors  */
            if ((Latitude < -PI_OVER_2) || (Latitude > PI_OVER_2))
            { /* Latitude out of range */
                Error_Code |= MOLL_LAT_ERROR;
            }
            // Same accepted range as the central meridian, so longitudes given as 0–360° work.
            if ((Longitude < -PI) || (Longitude > TWO_PI))
            { /* Longitude out of range */
                Error_Code |= MOLL_LON_ERROR;
            }

            if (Error_Code == MOLL_NO_ERROR)
            { /* No errors */

                Delta_Long = Longitude - Moll_Origin_Long;

                // Wrapping keeps the offset within ±π; e.g. longitude 350° with origin 0° gives
                // -10°.
                if (Delta_Long > PI)
                {
                    Delta_Long -= TWO_PI;
                }
                if (Delta_Long < -PI)
                {
                    Delta_Long += TWO_PI;
                }
                // Newton step for x + sin x − π sin φ, with derivative 1 + cos x. There is no
                // iteration cap; the loop ends once a step falls below Tolerance or no longer shrinks.
                while (Math.Abs(Epsilon) > Tolerance)
                {
                    Step = -(Delta_Phi + Math.Sin(Delta_Phi) - Phi) / (1.0 + Math.Cos(Delta_Phi));
                    if (Math.Abs(Step) >= Math.Abs(Epsilon))
                        break;
                    Epsilon = Step;
                    Delta_Phi += Epsilon;
                }
                Theta = Delta_Phi / 2.0;

                // x = (2√2 R/π)·Δλ·cos θ and y = √2 R·sin θ. Example: the equator at Δλ = π gives
                // Sqrt8_Ra ≈ 18019929.5 m; a pole gives y = Sqrt2_Ra.
                Easting = (Sqrt8_Ra / PI) * Delta_Long * Math.Cos(Theta) + Moll_False_Easting;
                Northing = Sqrt2_Ra * Math.Sin(Theta) + Moll_False_Northing;
            }
            return (Error_Code);
        }

        /* The function Mollweide_To_Geodetic converts Mollweide projection 
        (easting and northing) coordinates to Geodetic (latitude 
        and longitude) coordinates, according to the current ellipsoid
        and Mollweide projection coordinates.  If any errors occur, the 
        error code(s) are returned by the function, otherwise Latitude
        and Longitude are returned.

        Easting                   : Easting/X in meters                  (input)
        Northing                  : Northing/Y in meters                  (input)
        Latitude                  : Latitude in radians                  (output)
        Longitude                 : Longitude in radians                 (output)
      */

        /// <param name="mollweid">mollweid object</param>
        /// <param name="datum">datum object</param>
        /// <param name="index">datum index</param>
        public Geodetic MollweideToGeodetic(Mollweid mollweid, ref Datum datum, Datum_Index index)
        {
            Geodetic geo = null;
            bool f = datum.Ellipsoid_Parameters(index, out Moll_a, out Moll_f);
            if (f == true)
            {
                _Set_Mollweide_Parameters(Moll_a, Moll_f,
                Moll_Origin_Long, Moll_False_Easting, Moll_False_Northing);
                geo = MollweideToGeodetic(mollweid);
            }
            datum.WGS84_Parameters(out Moll_a, out Moll_f);
            _Set_Mollweide_Parameters(Moll_a, Moll_f,
             Moll_Origin_Long, Moll_False_Easting, Moll_False_Northing);
            return geo;
        }

        public Geodetic MollweideToGeodetic(Mollweid mollweid)
        {
            Geodetic geo = null;
            double latitude;
            double longitude;
            bool f = ConvertMollweideToGeodetic(mollweid, out latitude, out longitude);
            if (f)
            {
                geo = new Geodetic(latitude, longitude);
            }
            return geo;
        }

        public bool ConvertMollweideToGeodetic(Mollweid mollweid, out double Latitude, out double Longitude)
        {
            Latitude = 0;
            Longitude = 0;
            if (mollweid == null)
            {
                return false;
            }
            return ConvertMollweideToGeodetic(mollweid.Easting, mollweid.Northing, out Latitude, out Longitude);
        }

        public bool ConvertMollweideToGeodetic(double Easting, double Northing, out double Latitude, out double Longitude)
        {
            Latitude = 0;
            Longitude = 0;
            double latitdute_Radian, longitude_Radian;
            bool f = false;
            long ret = _Convert_Mollweide_To_Geodetic(Easting, Northing, out latitdute_Radian, out longitude_Radian);
            if (ret == MOLL_NO_ERROR)
            {
                f = true;
            }
            if (f)
            {
                Latitude = HelpFunc.Radian2Degree(latitdute_Radian);
                Longitude = HelpFunc.Radian2Degree(longitude_Radian);
            }
            return f;
        }

        internal long _Convert_Mollweide_To_Geodetic(
                double Easting,        /* Easting/X in meters-->input */
                double Northing,       /* Northing/Y in meters-->input */
                out double Latitude,        /* Latitude in radians -->output */
                out double Longitude)       /* Longitude in radians--->output */

        {
            Latitude = 0;
            Longitude = 0;
            double Delta_Northing;
            double Delta_Easting;
            double Theta = 0;
            double Phi, Phi1;
            long Error_Code = MOLL_NO_ERROR;
            /* Check for errors  */
            if ((Easting < (Moll_False_Easting + Moll_Min_Easting))
                || (Easting > (Moll_False_Easting + Moll_Max_Easting)))
            { /* Easting out of range */
                Error_Code |= MOLL_EASTING_ERROR;
            }
            if ((Northing < (Moll_False_Northing - Moll_Delta_Northing))
                || (Northing > (Moll_False_Northing + Moll_Delta_Northing)))
            { /* Northing out of range */
                Error_Code |= MOLL_NORTHING_ERROR;
            }
            if (Error_Code == MOLL_NO_ERROR)
            { /* no errors */

                Delta_Northing = Northing - Moll_False_Northing;
                Delta_Easting = Easting - Moll_False_Easting;
                // Here Phi is sin θ. It can exceed 1 only in the slack between Sqrt2_Ra and
                // Moll_Delta_Northing; such points snap to a pole instead of making Asin return
                // NaN.
                Phi = Delta_Northing / Sqrt2_Ra;
                if (Math.Abs(Phi) > 1.0)
                {
                    Latitude = PI_OVER_2;
                    if (Northing < 0)
                        Latitude = -Latitude;
                }
                else
                {
                    Theta = Math.Asin(Phi);
                    Phi1 = 2.0 * Theta;
                    Latitude = Math.Asin((Phi1 + Math.Sin(Phi1)) / PI);
                    if (Latitude > PI_OVER_2)
                        Latitude = PI_OVER_2;
                    else if (Latitude < -PI_OVER_2)
                        Latitude = -PI_OVER_2;
                }
                // At a pole cos θ is zero, so the longitude formula would divide by zero; the
                // central meridian is returned instead. In the snapped branch Theta stays 0, but
                // this test still catches it.
                if (Math.Abs((Math.Abs(Latitude) - PI_OVER_2)) < .0000000001)
                    Longitude = Moll_Origin_Long;
                else
                    Longitude = Moll_Origin_Long + PI * Delta_Easting / (Sqrt8_Ra * Math.Cos(Theta));
                // Folds the sum back into ±π; the clamp below then bounds any result still
                // outside.
                if (Longitude > PI)
                {
                    Longitude = Longitude - TWO_PI;
                }
                if (Longitude < -PI)
                {
                    Longitude = Longitude + TWO_PI;
                }
                /*correct for errors in longitude calculation */
                if (Longitude > PI)
                    Longitude = PI;
                else if (Longitude < -PI)
                    Longitude = -PI;
            }
            return (Error_Code);
        }
    }
}

/*
 * Converts between geodetic and earth-centred Cartesian coordinates on one ellipsoid held in
 * instance fields. _Set_Geocentric_Parameters checks a and f, and only if both pass does it
 * replace the fields together with the squared eccentricities that the conversions read. It must
 * therefore run before converting on any ellipsoid other than WGS 84. The forward conversion
 * checks its angles and returns error flags; the inverse checks nothing.
 */
namespace MapSuiteProjection
{
    using System;

    /// <summary>
    /// Geodetic (latitude, longitude, height) to and from geocentric (earth-centred, earth-fixed)
    /// coordinates on the ellipsoid set by _Set_Geocentric_Parameters. Angles are in radians,
    /// lengths in meters. Errors are bit flags OR-ed together.
    /// </summary>
    public class GeocentProj
    {
        internal const uint GEOCENT_NO_ERROR = 0x0000;
        internal const uint GEOCENT_LAT_ERROR = 0x0001;
        internal const uint GEOCENT_LON_ERROR = 0x0002;
        internal const uint GEOCENT_A_ERROR = 0x0004;
        internal const uint GEOCENT_INV_F_ERROR = 0x0008;

        private const double PI = 3.14159265358979323e0;
        private const double PI_OVER_2 = (PI / 2.0e0);
        private const double TWO_PI = (2.0e0 * PI);

        /* WGS 84 until set */
        private double Geocent_a = 6378137.0;
        /// <summary>
        /// These start at the values the setter derives from WGS 84, with e2 = 2f - f*f and ep2 =
        /// e2 / (1 - e2).
        /// </summary>
        private double Geocent_f = 0.0033528106647474805;
        private double Geocent_e2 = 0.00669437999014138;
        private double Geocent_ep2 = 0.0067394967422764;

        /// <summary>
        /// Nothing is stored unless a is positive and 1/f lies from 250 to 350.
        /// </summary>
        internal long _Set_Geocentric_Parameters(double a, double f)
        {
            // An f of 0 gives an infinite inv_f, which fails the range check below instead of
            // throwing. A negative f gives a negative inv_f, which fails it too.
            double inv_f = 1 / f;
            long Error_Code = GEOCENT_NO_ERROR;

            if (a <= 0.0)
                Error_Code |= GEOCENT_A_ERROR;
            // For example, the WGS 84 flattening gives an inv_f of about 298.26, which is inside
            // the range.
            if ((inv_f < 250) || (inv_f > 350))
                Error_Code |= GEOCENT_INV_F_ERROR;

            if (Error_Code == GEOCENT_NO_ERROR)
            {
                Geocent_a = a;
                Geocent_f = f;
                Geocent_e2 = 2 * f - f * f;
                Geocent_ep2 = Geocent_e2 / (1 - Geocent_e2);
            }
            return Error_Code;
        }

        internal long _Convert_Geodetic_To_Geocentric(double Latitude,
                                                      double Longitude,
                                                      double Height,
                                                      out double X,
                                                      out double Y,
                                                      out double Z)
        {
            long Error_Code = GEOCENT_NO_ERROR;
            X = Y = Z = 0;

            if ((Latitude < -PI_OVER_2) || (Latitude > PI_OVER_2))
                Error_Code |= GEOCENT_LAT_ERROR;
            // Longitudes from PI up to 2*PI are accepted as well; sine and cosine place the point
            // the same either way.
            if ((Longitude < -PI) || (Longitude > TWO_PI))
                Error_Code |= GEOCENT_LON_ERROR;

            if (Error_Code == GEOCENT_NO_ERROR)
            {
                double Sin_Lat = Math.Sin(Latitude);
                double Cos_Lat = Math.Cos(Latitude);
                /* prime vertical radius of curvature */
                double Rn = Geocent_a / Math.Sqrt(1.0 - Geocent_e2 * Sin_Lat * Sin_Lat);

                X = (Rn + Height) * Cos_Lat * Math.Cos(Longitude);
                Y = (Rn + Height) * Cos_Lat * Math.Sin(Longitude);
                // Example: on the equator Sin_Lat is 0 and Rn equals a, so Z is 0, and at
                // longitude 0 X is a + Height.
                Z = (Rn * (1 - Geocent_e2) + Height) * Sin_Lat;
            }
            return Error_Code;
        }

        /// <summary>
        /// Bowring's method, iterated twice from the parametric latitude: well below a millimetre
        /// for points near the earth's surface. Longitude comes back in -PI..PI.
        /// </summary>
        internal void _Convert_Geocentric_To_Geodetic(double X,
                                                      double Y,
                                                      double Z,
                                                      out double Latitude,
                                                      out double Longitude,
                                                      out double Height)
        {
            // b is the semi-minor axis, and p is the distance from the polar axis.
            double b = Geocent_a * (1 - Geocent_f);
            double p = Math.Sqrt(X * X + Y * Y);
            double Sin_Lat, Cos_Lat;
            // This is the starting guess for the parametric latitude. For a point on the Z axis p
            // is 0, and Atan2 gives +/-PI/2 directly.
            double Beta = Math.Atan2(Z * Geocent_a, p * b);

            // When X and Y are both 0, Atan2 returns 0, so points on the axis get longitude 0.
            Longitude = Math.Atan2(Y, X);
            Latitude = Beta;
            for (int i = 0; i < 2; i++)
            {
                double Sin_Beta = Math.Sin(Beta);
                double Cos_Beta = Math.Cos(Beta);
                Latitude = Math.Atan2(Z + Geocent_ep2 * b * Sin_Beta * Sin_Beta * Sin_Beta,
                                      p - Geocent_e2 * Geocent_a * Cos_Beta * Cos_Beta * Cos_Beta);
                // Beta is recomputed from the new latitude by tan(Beta) = (1 - f) tan(Latitude)
                // and feeds the second pass.
                Beta = Math.Atan2((1 - Geocent_f) * Math.Sin(Latitude), Math.Cos(Latitude));
            }
            Sin_Lat = Math.Sin(Latitude);
            Cos_Lat = Math.Cos(Latitude);
            // Height is measured along the normal, and the subtracted term equals a*a/Rn. Example:
            // X = a + 100 with Y = Z = 0 gives Beta 0, Latitude 0 and Height 100.
            Height = p * Cos_Lat + Z * Sin_Lat
                     - Geocent_a * Math.Sqrt(1.0 - Geocent_e2 * Sin_Lat * Sin_Lat);
        }
    }
}

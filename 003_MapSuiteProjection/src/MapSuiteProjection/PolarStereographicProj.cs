/*
 * Projects latitude and longitude onto a plane centred on one pole, and back, keeping the
 * ellipsoid and projection settings in instance fields. _Set_PolarStereographic_Parameters checks
 * its inputs, and only if all pass does it store them and precompute Polar_a_mc_tc, the factor
 * that turns Snyder's t into the radius rho. Both conversions rely on that factor and on
 * Southern_Hemisphere. For the southern case the signs are flipped, so one set of northern
 * formulas serves both poles. The inverse does no range checks and always returns POLAR_NO_ERROR.
 */
namespace MapSuiteProjection
{
    using System;

    /// <summary>
    /// Ellipsoidal polar stereographic projection with a latitude of true scale (Snyder, Map
    /// Projections - A Working Manual, 21-33 to 21-39). The sign of that latitude picks the pole.
    /// Angles are in radians, lengths in meters. Errors are bit flags OR-ed together.
    /// </summary>
    public class PolarStereographicProj
    {
        internal const uint POLAR_NO_ERROR = 0x0000;
        internal const uint POLAR_LAT_ERROR = 0x0001;
        internal const uint POLAR_LON_ERROR = 0x0002;
        internal const uint POLAR_ORIGIN_LAT_ERROR = 0x0004;
        internal const uint POLAR_ORIGIN_LON_ERROR = 0x0008;
        internal const uint POLAR_A_ERROR = 0x0040;
        internal const uint POLAR_INV_F_ERROR = 0x0080;

        private const double PI = 3.14159265358979323e0;
        private const double PI_OVER_2 = (PI / 2.0);
        private const double PI_OVER_4 = (PI / 4.0);
        private const double TWO_PI = (2.0 * PI);

        private double Polar_a = 6378137.0;
        private double Polar_f = 0.0033528106647474805;
        /// <summary>
        /// es is the first eccentricity, sqrt(2f - f*f), as the setter computes it, not the squared
        /// value that GeocentProj keeps.
        /// </summary>
        private double es = 0.081819190842621486;
        private double Polar_Origin_Lat = PI_OVER_2;
        private double Polar_Origin_Long = 0.0;
        private double Polar_False_Easting = 0.0;
        private double Polar_False_Northing = 0.0;
        /* a * mc / tc: rho = Polar_a_mc_tc * t; set with the parameters */
        private double Polar_a_mc_tc = 0.0;
        /// <summary>
        /// Southern_Hemisphere flips the signs in both conversions. Polar_a_mc_tc stays 0 until the
        /// setter succeeds, so parameters must be set before converting.
        /// </summary>
        private bool Southern_Hemisphere = false;

        /// <summary>
        /// t of Snyder 15-9 for a latitude on the northern side.
        /// </summary>
        private double T(double Latitude)
        {
            // Example: at Latitude = PI/2 the tangent term is tan(0) = 0, so t is 0 and the pole
            // maps to the false origin.
            double es_sin = es * Math.Sin(Latitude);
            return Math.Tan(PI_OVER_4 - Latitude / 2.0) /
                   Math.Pow((1.0 - es_sin) / (1.0 + es_sin), es / 2.0);
        }

        /// <summary>
        /// A negative Latitude_of_True_Scale selects the south pole; with +/-90 degrees the scale
        /// at the pole is 1.
        /// </summary>
        internal long _Set_PolarStereographic_Parameters(double a,
                                                         double f,
                                                         double Latitude_of_True_Scale,
                                                         double Longitude_Down_from_Pole,
                                                         double False_Easting,
                                                         double False_Northing)
        {
            double inv_f = 1 / f;
            long Error_Code = POLAR_NO_ERROR;

            if (a <= 0.0)
                Error_Code |= POLAR_A_ERROR;
            if ((inv_f < 250) || (inv_f > 350))
                Error_Code |= POLAR_INV_F_ERROR;
            if ((Latitude_of_True_Scale < -PI_OVER_2) || (Latitude_of_True_Scale > PI_OVER_2))
                Error_Code |= POLAR_ORIGIN_LAT_ERROR;
            if ((Longitude_Down_from_Pole < -PI) || (Longitude_Down_from_Pole > TWO_PI))
                Error_Code |= POLAR_ORIGIN_LON_ERROR;

            if (Error_Code == POLAR_NO_ERROR)
            {
                Polar_a = a;
                Polar_f = f;
                es = Math.Sqrt(2 * f - f * f);
                // Longitudes above PI are moved into -PI..PI; for example, 3*PI/2 becomes -PI/2.
                if (Longitude_Down_from_Pole > PI)
                    Longitude_Down_from_Pole -= TWO_PI;
                Polar_Origin_Lat = Latitude_of_True_Scale;
                Polar_Origin_Long = Longitude_Down_from_Pole;
                Polar_False_Easting = False_Easting;
                Polar_False_Northing = False_Northing;
                Southern_Hemisphere = (Latitude_of_True_Scale < 0);

                // Only the absolute value is used, so a southern latitude of true scale gives the
                // same factor as its northern mirror.
                double Lat_c = Math.Abs(Latitude_of_True_Scale);
                // Within 1e-10 of a pole, both mc and t tend to 0 and their ratio cannot be formed
                // reliably, so the pole formula is used instead.
                if (Math.Abs(Lat_c - PI_OVER_2) > 1.0e-10)
                {
                    double es_sin = es * Math.Sin(Lat_c);
                    double mc = Math.Cos(Lat_c) / Math.Sqrt(1.0 - es_sin * es_sin);
                    // mc is Snyder's m at the latitude of true scale. Dividing by t there makes
                    // rho = a*mc*t/tc exact in scale along that parallel.
                    Polar_a_mc_tc = Polar_a * mc / T(Lat_c);
                }
                else
                {   /* true scale at the pole (Snyder 21-33) */
                    // As es tends to 0 this tends to 2a, the sphere's factor in rho = 2a*tan(PI/4
                    // - phi/2).
                    Polar_a_mc_tc = 2.0 * Polar_a /
                        Math.Sqrt(Math.Pow(1 + es, 1 + es) * Math.Pow(1 - es, 1 - es));
                }
            }
            return Error_Code;
        }

        /// <summary>
        /// The latitude must lie on the side of the equator of the chosen pole.
        /// </summary>
        internal long _Convert_Geodetic_To_PolarStereographic(double Latitude,
                                                              double Longitude,
                                                              out double Easting,
                                                              out double Northing)
        {
            long Error_Code = POLAR_NO_ERROR;
            Easting = 0;
            Northing = 0;

            // A southern setup rejects positive latitudes and a northern one rejects negative
            // ones; latitude 0 passes in both.
            if ((Latitude < -PI_OVER_2) || (Latitude > PI_OVER_2)
                || (Southern_Hemisphere && Latitude > 0) || (!Southern_Hemisphere && Latitude < 0))
                Error_Code |= POLAR_LAT_ERROR;
            if ((Longitude < -PI) || (Longitude > TWO_PI))
                Error_Code |= POLAR_LON_ERROR;

            if (Error_Code == POLAR_NO_ERROR)
            {
                // Southern points are mirrored: T receives -Latitude, which is non-negative, and
                // the longitude difference and outputs are negated.
                double sign = Southern_Hemisphere ? -1.0 : 1.0;
                double rho = Polar_a_mc_tc * T(sign * Latitude);
                double dlam = sign * (Longitude - Polar_Origin_Long);

                Easting = sign * rho * Math.Sin(dlam) + Polar_False_Easting;
                // At dlam = 0 in the northern case, Easting is the false easting and Northing
                // drops by rho, so the origin meridian runs straight down from the pole.
                Northing = -sign * rho * Math.Cos(dlam) + Polar_False_Northing;
            }
            return Error_Code;
        }

        /// <summary>
        /// Latitude by fixed-point iteration on Snyder 7-9; longitude in -PI..PI.
        /// </summary>
        internal long _Convert_PolarStereographic_To_Geodetic(double Easting,
                                                              double Northing,
                                                              out double Latitude,
                                                              out double Longitude)
        {
            double sign = Southern_Hemisphere ? -1.0 : 1.0;
            double dx = sign * (Easting - Polar_False_Easting);
            double dy = sign * (Northing - Polar_False_Northing);
            double rho = Math.Sqrt(dx * dx + dy * dy);
            // This inverts rho = Polar_a_mc_tc * t.
            double t = rho / Polar_a_mc_tc;
            // The starting value is the spherical latitude for t; the loop then adds the ellipsoid
            // correction of Snyder 7-9.
            double phi = PI_OVER_2 - 2.0 * Math.Atan(t);
            // -10 is far from any latitude in radians, so the loop body runs at least once.
            double previous = -10.0;

            // The loop stops once successive values differ by at most 1e-12 radians, or after 30
            // passes.
            for (int i = 0; i < 30 && Math.Abs(phi - previous) > 1.0e-12; i++)
            {
                double es_sin = es * Math.Sin(phi);
                previous = phi;
                phi = PI_OVER_2 - 2.0 * Math.Atan(t * Math.Pow((1.0 - es_sin) / (1.0 + es_sin), es / 2.0));
            }
            Latitude = sign * phi;
            Longitude = Polar_Origin_Long;
            // At the pole rho is 0 and the direction is undefined, so the longitude stays at the
            // origin longitude.
            if (rho != 0.0)
                Longitude = sign * Math.Atan2(dx, -dy) + Polar_Origin_Long;
            // The Atan2 result and the origin longitude each lie in -PI..PI, so their sum is off
            // by at most 2*PI and one wrap each way is enough.
            if (Longitude > PI)
                Longitude -= TWO_PI;
            if (Longitude < -PI)
                Longitude += TWO_PI;
            return POLAR_NO_ERROR;
        }
    }
}

/*
 * Converts between geodetic latitude and longitude in radians and UTM zone, hemisphere, easting
 * and northing, on an ellipsoid given by semi-major axis and flattening. _Set_UTM_Parameters
 * checks the ellipsoid and an optional override zone, then precomputes the series terms (es, A,
 * alpha, beta, delta) that both conversions read; the constructor runs it with the field defaults.
 * The forward conversion range-checks the input, picks a zone, maps to conformal coordinates and
 * applies the alpha series. The inverse removes the false offsets, applies the beta series, then
 * the delta series for latitude. Each returns the OR of the failed checks, and on an early return
 * the outputs keep their zero or 'N' start values.
 */
namespace MapSuiteProjection
{
    using System;

    /// <summary>
    /// Universal Transverse Mercator: 60 zones of 6 degrees, scale 0.9996 on the central meridian,
    /// false easting 500,000 m, false northing 10,000,000 m south of the equator, with the
    /// Norway and Svalbard zone exceptions. The transverse Mercator itself is Krueger's series
    /// in the third flattening n (to n^4). Angles are in radians. Errors are bit flags OR-ed
    /// together.
    /// </summary>
    public class UTMProj
    {
        /// <summary>
        /// Each flag is its own bit, so one return value can report several failures at once; zero
        /// means every check passed.
        /// </summary>
        internal const uint UTM_NO_ERROR = 0x0000;
        internal const uint UTM_LAT_ERROR = 0x0001;
        internal const uint UTM_LON_ERROR = 0x0002;
        internal const uint UTM_EASTING_ERROR = 0x0004;
        internal const uint UTM_NORTHING_ERROR = 0x0008;
        internal const uint UTM_ZONE_ERROR = 0x0010;
        internal const uint UTM_HEMISPHERE_ERROR = 0x0020;
        internal const uint UTM_ZONE_OVERRIDE_ERROR = 0x0040;
        internal const uint UTM_A_ERROR = 0x0080;
        internal const uint UTM_INV_F_ERROR = 0x0100;

        private const double PI = 3.14159265358979323e0;
        private const double TWO_PI = (2.0 * PI);
        private const double DEG_TO_RAD = (PI / 180.0);
        private const double MIN_LAT = (-80.5 * DEG_TO_RAD);
        private const double MAX_LAT = (84.5 * DEG_TO_RAD);
        private const double MIN_EASTING = 100000.0;
        private const double MAX_EASTING = 900000.0;
        private const double MIN_NORTHING = 0.0;
        private const double MAX_NORTHING = 10000000.0;
        private const double UTM_K0 = 0.9996;
        private const double UTM_FALSE_EASTING = 500000.0;

        /// <summary>
        /// These defaults and the derived terms below change only when _Set_UTM_Parameters accepts
        /// all three inputs; a rejected call keeps the previous ellipsoid.
        /// </summary>
        private double UTM_a = 6378137.0;
        private double UTM_f = 0.0033528106647474805;
        /* 0 = zone from the longitude, else the zone to use (next to the natural one) */
        private long UTM_Override = 0;

        /* terms of the series, set from a and f */
        private double es;
        private double A;
        /// <summary>
        /// Index 0 is never used: the series loops run j from 1 to 4.
        /// </summary>
        private double[] alpha = new double[5];
        private double[] beta = new double[5];
        private double[] delta = new double[5];

        public UTMProj()
        {
            _Set_UTM_Parameters(UTM_a, UTM_f, 0);
        }

        internal long _Set_UTM_Parameters(double a, double f, long override_zone)
        {
            // A flattening of 0 gives an infinite inv_f, and a negative one gives a negative
            // inv_f, so both fail the 250 to 350 check below. The default f gives inv_f of about
            // 298.26.
            double inv_f = 1 / f;
            long Error_Code = UTM_NO_ERROR;

            if (a <= 0.0)
                Error_Code |= UTM_A_ERROR;
            if ((inv_f < 250) || (inv_f > 350))
                Error_Code |= UTM_INV_F_ERROR;
            if ((override_zone < 0) || (override_zone > 60))
                Error_Code |= UTM_ZONE_OVERRIDE_ERROR;

            // Nothing is stored unless all checks pass, so the ellipsoid and its coefficients
            // always change together.
            if (Error_Code == UTM_NO_ERROR)
            {
                UTM_a = a;
                UTM_f = f;
                UTM_Override = override_zone;

                // For the default f, n = f / (2 - f) is about 0.0016792; es = sqrt(f(2 - f)) is
                // about 0.08182.
                double n = f / (2 - f);
                double n2 = n * n, n3 = n2 * n, n4 = n3 * n;
                es = Math.Sqrt(2 * f - f * f);
                /* radius of the rectifying sphere */
                A = a / (1 + n) * (1 + n2 / 4 + n4 / 64);
                // alpha is used by the forward series, beta by the inverse, and delta turns
                // conformal latitude back into geodetic latitude.
                alpha[1] = n / 2 - 2 * n2 / 3 + 5 * n3 / 16 + 41 * n4 / 180;
                alpha[2] = 13 * n2 / 48 - 3 * n3 / 5 + 557 * n4 / 1440;
                alpha[3] = 61 * n3 / 240 - 103 * n4 / 140;
                alpha[4] = 49561 * n4 / 161280;
                beta[1] = n / 2 - 2 * n2 / 3 + 37 * n3 / 96 - n4 / 360;
                beta[2] = n2 / 48 + n3 / 15 - 437 * n4 / 1440;
                beta[3] = 17 * n3 / 480 - 37 * n4 / 840;
                beta[4] = 4397 * n4 / 161280;
                delta[1] = 2 * n - 2 * n2 / 3 - 2 * n3 + 116 * n4 / 45;
                delta[2] = 7 * n2 / 3 - 8 * n3 / 5 - 227 * n4 / 45;
                delta[3] = 56 * n3 / 15 - 136 * n4 / 35;
                delta[4] = 4279 * n4 / 630;
            }
            return Error_Code;
        }

        /// <summary>
        /// Latitude from -80.5 to 84.5 degrees, longitude from -180 to 360 degrees. An override
        /// zone is taken when it is the natural zone or one next to it.
        /// </summary>
        internal long _Convert_Geodetic_To_UTM(double Latitude,
                                               double Longitude,
                                               out int Zone,
                                               out char Hemisphere,
                                               out double Easting,
                                               out double Northing)
        {
            long Error_Code = UTM_NO_ERROR;
            Zone = 0;
            Hemisphere = 'N';
            Easting = 0;
            Northing = 0;

            if ((Latitude < MIN_LAT) || (Latitude > MAX_LAT))
                Error_Code |= UTM_LAT_ERROR;
            if ((Longitude < -PI) || (Longitude > TWO_PI))
                Error_Code |= UTM_LON_ERROR;
            if (Error_Code != UTM_NO_ERROR)
                return Error_Code;

            // After this shift the longitude lies in 0 to 2π, so Long_Degrees below runs 0 to 360.
            // For example, 10° E gives (190 / 6) = 31, which is zone 32, and 10° W (350) gives 530
            // / 6 = 88, then 88 % 60 + 1 = zone 29.
            if (Longitude < 0)
                Longitude += TWO_PI;
            double Lat_Degrees = Latitude / DEG_TO_RAD;
            double Long_Degrees = Longitude / DEG_TO_RAD;

            /* zone 1 starts at 180 W; degrees here run 0..360 east */
            int temp_zone = (int)((Long_Degrees + 180.0) / 6.0) % 60 + 1;
            // Between 56° and 64° N, 3° to 12° E is forced into zone 32, which takes in 3° to 6° E
            // from zone 31.
            if (Lat_Degrees >= 56.0 && Lat_Degrees < 64.0 && Long_Degrees >= 3.0 && Long_Degrees < 12.0)
                temp_zone = 32;
            // Long_Degrees is already 0 to 360, so western longitudes never match here. North of
            // 72°, 0° to 42° E uses only zones 31, 33, 35 and 37; MAX_LAT sets the top.
            if (Lat_Degrees >= 72.0 && Long_Degrees < 42.0)
            {
                if (Long_Degrees < 9.0)
                    temp_zone = 31;
                else if (Long_Degrees < 21.0)
                    temp_zone = 33;
                else if (Long_Degrees < 33.0)
                    temp_zone = 35;
                else
                    temp_zone = 37;
            }
            if (UTM_Override != 0)
            {
                // step is the distance from the chosen zone to the override, taken mod 60, so
                // zones 60 and 1 count as neighbours. For example, natural 60 with override 1
                // gives 1, and natural 1 with override 60 gives 59; both are accepted.
                long step = (UTM_Override - temp_zone + 60) % 60;
                if (step <= 1 || step == 59)
                    temp_zone = (int)UTM_Override;
                else
                    Error_Code |= UTM_ZONE_OVERRIDE_ERROR;
            }
            if (Error_Code != UTM_NO_ERROR)
                return Error_Code;

            // The central meridian is 6z - 183 degrees, so zone 32 gives 9°. dlam is brought into
            // -π to π because Longitude runs 0 to 2π.
            double Central_Meridian = (6 * temp_zone - 183) * DEG_TO_RAD;
            double dlam = Longitude - Central_Meridian;
            if (dlam > PI)
                dlam -= TWO_PI;
            if (dlam < -PI)
                dlam += TWO_PI;

            /* conformal latitude, then the Gauss-Krueger series */
            double sin_lat = Math.Sin(Latitude);
            // t is the tangent of the conformal latitude. The latitude limits keep sin_lat away
            // from ±1, where Atanh is infinite.
            double t = Math.Sinh(Atanh(sin_lat) - es * Atanh(es * sin_lat));
            double xi1 = Math.Atan2(t, Math.Cos(dlam));
            double eta1 = Atanh(Math.Sin(dlam) / Math.Sqrt(1 + t * t));
            double xi = xi1, eta = eta1;
            for (int j = 1; j <= 4; j++)
            {
                xi += alpha[j] * Math.Sin(2 * j * xi1) * Math.Cosh(2 * j * eta1);
                eta += alpha[j] * Math.Cos(2 * j * xi1) * Math.Sinh(2 * j * eta1);
            }

            Zone = temp_zone;
            Hemisphere = (Latitude < 0) ? 'S' : 'N';
            // k0 * A turns the dimensionless eta and xi into metres. Southern points get
            // 10,000,000 m added so their northings stay positive.
            Easting = UTM_FALSE_EASTING + UTM_K0 * A * eta;
            Northing = UTM_K0 * A * xi + ((Latitude < 0) ? MAX_NORTHING : 0.0);

            // Zone and coordinates are still filled in when these range flags are set, for example
            // for an override zone far from the point.
            if ((Easting < MIN_EASTING) || (Easting > MAX_EASTING))
                Error_Code |= UTM_EASTING_ERROR;
            if ((Northing < MIN_NORTHING) || (Northing > MAX_NORTHING))
                Error_Code |= UTM_NORTHING_ERROR;
            return Error_Code;
        }

        /// <summary>
        /// Zone 1 to 60, hemisphere 'N' or 'S', easting 100,000 to 900,000 m, northing 0 to
        /// 10,000,000 m; a result outside the UTM latitudes is a northing error.
        /// </summary>
        internal long _Convert_UTM_To_Geodetic(long Zone,
                                               char Hemisphere,
                                               double Easting,
                                               double Northing,
                                               out double Latitude,
                                               out double Longitude)
        {
            long Error_Code = UTM_NO_ERROR;
            Latitude = 0;
            Longitude = 0;

            if ((Zone < 1) || (Zone > 60))
                Error_Code |= UTM_ZONE_ERROR;
            if ((Hemisphere != 'S') && (Hemisphere != 'N'))
                Error_Code |= UTM_HEMISPHERE_ERROR;
            if ((Easting < MIN_EASTING) || (Easting > MAX_EASTING))
                Error_Code |= UTM_EASTING_ERROR;
            if ((Northing < MIN_NORTHING) || (Northing > MAX_NORTHING))
                Error_Code |= UTM_NORTHING_ERROR;
            if (Error_Code != UTM_NO_ERROR)
                return Error_Code;

            double Central_Meridian = (6 * Zone - 183) * DEG_TO_RAD;
            // This undoes the forward offsets and scaling, giving back the dimensionless xi and
            // eta.
            double xi = (Northing - ((Hemisphere == 'S') ? MAX_NORTHING : 0.0)) / (UTM_K0 * A);
            double eta = (Easting - UTM_FALSE_EASTING) / (UTM_K0 * A);
            double xi1 = xi, eta1 = eta;
            for (int j = 1; j <= 4; j++)
            {
                // The correction terms use the fixed xi and eta, not the running sums, the same
                // way the forward loop uses xi1 and eta1.
                xi1 -= beta[j] * Math.Sin(2 * j * xi) * Math.Cosh(2 * j * eta);
                eta1 -= beta[j] * Math.Cos(2 * j * xi) * Math.Sinh(2 * j * eta);
            }
            // chi is the conformal latitude; the delta series below turns it into geodetic
            // latitude.
            double chi = Math.Asin(Math.Sin(xi1) / Math.Cosh(eta1));
            Latitude = chi;
            for (int j = 1; j <= 4; j++)
                Latitude += delta[j] * Math.Sin(2 * j * chi);
            Longitude = Central_Meridian + Math.Atan2(Math.Sinh(eta1), Math.Cos(xi1));
            // Unlike the forward input, which accepts up to 2π, the output longitude is wrapped
            // into -π to π.
            if (Longitude > PI)
                Longitude -= TWO_PI;
            if (Longitude < -PI)
                Longitude += TWO_PI;

            // An in-range northing can still map beyond the UTM latitudes. This is reported as a
            // northing error, and the computed values are kept.
            if ((Latitude < MIN_LAT) || (Latitude > MAX_LAT))
                Error_Code |= UTM_NORTHING_ERROR;
            return Error_Code;
        }

        private static double Atanh(double x)
        {
            // This is the log form of the inverse hyperbolic tangent; it is infinite at x = ±1.
            return 0.5 * Math.Log((1 + x) / (1 - x));
        }
    }
}

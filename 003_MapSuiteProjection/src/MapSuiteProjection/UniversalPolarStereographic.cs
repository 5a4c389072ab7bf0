/*
 * Converts geographic latitude and longitude to Universal Polar Stereographic coordinates and
 * back, near either pole. UniversalPolarStereographic is a plain holder for a hemisphere letter,
 * an easting and a northing, and UniversalPolarStereographicProj does the work. Its public methods
 * take degrees or Geodetic objects, switch to radians and call the internal radian routines. Those
 * routines validate input into a bit mask of error flags, pick the hemisphere's origin latitude,
 * and hand the projection math to a newly configured PolarStereographicProj. The ellipsoid's
 * semi-major axis and flattening are instance state; the datum overloads swap them in for one call
 * and then restore the WGS 84 values.
 */
using System;

namespace MapSuiteProjection
{
    /// <summary>
    /// The constructor and setters store values as given, with no range or hemisphere checks; those
    /// checks happen only when a value is converted back to geodetic.
    /// </summary>
    public class UniversalPolarStereographic
    {
        private char _Hemisphere;
        private double _Northing;
        private double _Easting;

        /// <summary>
        /// initialize a new instance for UniversalPolarStereographic class
        /// </summary>
        /// <param name="hemisphere"></param>
        /// <param name="easting"></param>
        /// <param name="northing"></param>
        public UniversalPolarStereographic(char hemisphere, double easting, double northing)
        {
            this.Hemisphere = hemisphere;
            this.Northing = northing;
            this.Easting = easting;
        }

        /// <summary>
        /// Gets or sets the Hemisphere.
        /// </summary>
        public char Hemisphere
        {
            get
            {
                return this._Hemisphere;
            }
            set
            {
                this._Hemisphere = value;
            }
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
        /// UniversalPolarStereographic: Hemisphere: {this.Hemisphere} Easting: {this.Easting} Northing: {this.Northing}
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // The hemisphere prints as its character, such as N or S, and the numbers use
            // current-culture formatting.
            string info = string.Format("UniversalPolarStereographic: Hemisphere: {0} Easting: {1} Northing: {2}", this.Hemisphere,this.Easting,this.Northing);
            return info;
        }
    }

    public class UniversalPolarStereographicProj
    {
        /// <summary>
        /// Each error flag is a distinct bit, so several failures can be OR-ed into one result; a
        /// bad easting together with a bad northing gives 0x8 | 0x10 = 0x18, and zero means
        /// success.
        /// </summary>
        private const uint UniversalPolarStereographic_NO_ERROR = 0x0;
        private const uint UniversalPolarStereographic_LAT_ERROR = 0x1;
        private const uint UniversalPolarStereographic_LON_ERROR = 0x2;
        private const uint UniversalPolarStereographic_HEMISPHERE_ERROR = 0x4;
        private const uint UniversalPolarStereographic_EASTING_ERROR = 0x8;
        private const uint UniversalPolarStereographic_NORTHING_ERROR = 0x10;
        private const uint UniversalPolarStereographic_A_ERROR = 0x20;
        private const uint UniversalPolarStereographic_INV_F_ERROR = 0x40;

        private const double PI = 3.14159265358979323; /* PI     */
        private const double PI_OVER = (PI / 2.0);       /* PI over 2 */
        private const double MAX_LAT = ((PI * 90.0) / 180.0); /* 90 degrees in radians */
        /// <summary>
        /// Magnitude of the origin latitude passed to the polar projection; the conversion routines
        /// choose its sign per hemisphere.
        /// </summary>
        private const double MAX_ORIGIN_LAT = 1.4157155848011311; /* latitude of origin in radians */
        /// <summary>
        /// The forward conversion accepts only latitudes at or above 83.5° north or at or below
        /// -79.5° south: 80°N is rejected and 85°N accepted, -80° is accepted and -79° rejected.
        /// The inverse applies the same bounds to its computed result.
        /// </summary>
        private const double MIN_NORTH_LAT = ((83.5 * PI) / 180.0); /* 83.5 degrees in radians */
        private const double MIN_SOUTH_LAT = ((-79.5 * PI) / 180.0); /* -79.5 degrees in radians */
        /// <summary>
        /// Inclusive bounds, in meters, for UPS easting and northing; 4,000,001 on either axis is
        /// rejected.
        /// </summary>
        private const double MIN_EAST_NORTH = 0.0;
        private const double MAX_EAST_NORTH = 4000000.0;

        /// <summary>
        /// Keeps its default of 0.0, and that is the origin longitude handed to the polar
        /// projection. false_easting and false_northing likewise stay at 0.0, and the forward
        /// conversion passes them.
        /// </summary>
        private double UniversalPolarStereographic_Origin_Longitude;
        private double false_easting;
        private double false_northing;
        /// <summary>
        /// Hold the latest forward result; each successful forward conversion writes them, and they
        /// are then copied to the out parameters.
        /// </summary>
        private double UniversalPolarStereographic_Easting;
        private double UniversalPolarStereographic_Northing;
        /// <summary>
        /// Ellipsoid parameters used by every conversion. They start at WGS 84 values and are
        /// replaced by Set_UniversalPolarStereographic_Parameters or written directly by the datum
        /// overloads.
        /// </summary>
        private double UniversalPolarStereographic_a = 6378137.0;	/* Semi-major axis of ellipsoid, in meters */
        private double UniversalPolarStereographic_f = 0.0033528106647474805; /* Flattening of ellipsoid */
        /// <summary>
        /// The forward conversion adds these to the raw polar-stereographic offsets, and the
        /// inverse hands them to the polar projection, so the pole sits at (2,000,000, 2,000,000).
        /// </summary>
        private double UniversalPolarStereographic_False_Easting = 2000000.0;	/* easting (X) at center in meters */
        private double UniversalPolarStereographic_False_Northing = 2000000.0;	/* northing (Y) at center in meters */
        /// <summary>
        /// Each conversion sets this to plus or minus MAX_ORIGIN_LAT before the polar projection
        /// reads it, so the initial value matters only until the first conversion.
        /// </summary>
        private double UniversalPolarStereographic_Origin_Latitude = MAX_ORIGIN_LAT;	/* Latitude of origin at center in radians */

        public UniversalPolarStereographicProj()
        {
        }

        /// <summary>
        /// Validates before storing. a must be positive and 1/f must lie between 250 and 350,
        /// otherwise the matching flags are OR-ed and the stored values stay unchanged. An f of 0
        /// gives an infinite inverse and sets INV_F_ERROR; the default flattening has an inverse of
        /// about 298.26 and passes.
        /// </summary>
        internal long Set_UniversalPolarStereographic_Parameters(double a, double f)
        {
            double inv_f = 1 / f;
            long error = UniversalPolarStereographic_NO_ERROR;
            if (a <= 0.0)
                error |= UniversalPolarStereographic_A_ERROR;
            if ((inv_f < 250) || (inv_f > 350))
                error |= UniversalPolarStereographic_INV_F_ERROR;
            if (error == UniversalPolarStereographic_NO_ERROR)
            {
                UniversalPolarStereographic_a = a;
                UniversalPolarStereographic_f = f;
            }
            return error;
        }

        internal void Get_UniversalPolarStereographic_Parameters(out double a, out double f)
        {
            a = UniversalPolarStereographic_a;
            f = UniversalPolarStereographic_f;
        }

        /// <summary>
        /// Convert geodetic (latitude and longitude) within datum WGS84 to Universal Polar Stereographic (UPS).
        /// </summary>
        /// <param name="geo"></param>
        /// <returns>instance of UniversalPolarStereographic class</returns>
        public UniversalPolarStereographic GeodeticToUniversalPolarStereographic(Geodetic geo)
        {
            // Returns null both for a null input and for any validation failure, so callers cannot
            // tell the two apart.
            UniversalPolarStereographic ups = null;
            if (geo == null)
                return ups;
            char Hemisphere;
            double Easting;
            double Northing;
            if (ConvertGeodeticToUniversalPolarStereographic(geo, out Hemisphere, out Easting, out Northing))
            {
                ups = new UniversalPolarStereographic(Hemisphere, Easting, Northing);
            }
            return ups;
        }

        ///<summary>
        /// Convert geodetic (latitude and longitude) to Universal Polar Stereographic (UPS) using the given datum's ellipsoid.
        ///</summary>
        ///<param name="geo"></param>
        ///<param name="datum"></param>
        ///<param name="index"></param>
        ///<returns></returns>
        public UniversalPolarStereographic GeodeticToUniversalPolarStereographic(Geodetic geo, ref Datum datum, Datum_Index index)
        {
            // Ellipsoid_Parameters writes the datum's a and f straight into this instance's fields
            // through the out arguments, and Set_UniversalPolarStereographic_Parameters then
            // validates them, so the conversion below runs on the datum's ellipsoid.
            UniversalPolarStereographic ups = null;
            //get new datum ellipsoid parameters(a,f)
            if (datum.Ellipsoid_Parameters(index, out UniversalPolarStereographic_a, out UniversalPolarStereographic_f))
            {
                //Set ellipsoid parameters(a,f)
                Set_UniversalPolarStereographic_Parameters(UniversalPolarStereographic_a, UniversalPolarStereographic_f);
                ups = GeodeticToUniversalPolarStereographic(geo);
            }
            //reset to default
            datum.WGS84_Parameters(out UniversalPolarStereographic_a, out UniversalPolarStereographic_f);
            // This runs whether or not the datum lookup succeeded, so every call leaves the
            // instance on the values WGS84_Parameters supplies. A failed lookup returns null.
            Set_UniversalPolarStereographic_Parameters(UniversalPolarStereographic_a, UniversalPolarStereographic_f);
            return ups;
        }

        /// <summary>
        /// Convert geodetic (latitude and longitude) within datum WGS84 to Universal Polar Stereographic (UPS).
        /// </summary>
        /// <param name="geo"></param>
        /// <param name="Hemisphere"></param>
        /// <param name="Easting"></param>
        /// <param name="Northing"></param>
        /// <returns></returns>
        public bool ConvertGeodeticToUniversalPolarStereographic(Geodetic geo, out char Hemisphere, out double Easting, out double Northing)
        {
            // Out parameters must be assigned before the null check can return, so a null input
            // yields 'N', 0 and 0.
            Hemisphere = 'N';
            Easting = 0.0;
            Northing = 0.0;
            if (geo == null)
                return false;

            return ConvertGeodeticToUniversalPolarStereographic(geo.Latitude, geo.Longitude, out Hemisphere, out Easting, out Northing);
        }

        /// <summary>
        /// Converts latitude and longitude coordinates (units in degrees) to Universal Polar Stereographic (UPS).
        /// </summary>
        /// <param name="Latitude"></param>
        /// <param name="Longitude"></param>
        /// <param name="Hemisphere"></param>
        /// <param name="Easting"></param>
        /// <param name="Northing"></param>
        /// <returns>true if the conversion succeeded</returns>
        public bool ConvertGeodeticToUniversalPolarStereographic(double Latitude, double Longitude, out char Hemisphere, out double Easting, out double Northing)
        {
            bool bRet = false;
            double latRadian, lonRadian;
            // The internal routine works in radians, while the easting and northing it returns are
            // already in meters and need no conversion.
            latRadian = HelpFunc.Degree2Radian(Latitude);
            lonRadian = HelpFunc.Degree2Radian(Longitude);
            /* Convert geodetic coordinates to Polar Stereographic projection (updated x, y, and z) */
            long Result = this._Convert_Geodetic_To_UniversalPolarStereographic(latRadian, lonRadian, out Hemisphere, out Easting, out Northing);
            if (Result == UniversalPolarStereographic_NO_ERROR)
            {
                bRet = true;
            }

            return bRet;
        }

        internal long _Convert_Geodetic_To_UniversalPolarStereographic(double Latitude, double Longitude, out char Hemisphere, out double Easting, out double Northing)
        {
            double easting_pr, northing_pr;
            long error_code = (UniversalPolarStereographic_NO_ERROR);
            Easting = 0.0;
            Northing = 0.0;
            Hemisphere = 'N';

            // The range checks accumulate instead of returning early, so one call can report
            // LAT_ERROR and LON_ERROR together.
            if ((Latitude < -PI_OVER) || (Latitude > PI_OVER))
                error_code |= (UniversalPolarStereographic_LAT_ERROR);
            if ((Latitude < 0) && (Latitude > MIN_SOUTH_LAT))
                error_code |= (UniversalPolarStereographic_LAT_ERROR);
            if ((Latitude >= 0) && (Latitude < MIN_NORTH_LAT))
                error_code |= (UniversalPolarStereographic_LAT_ERROR);
            // Longitude is accepted from -π to 2π radians, that is -180° to 360°; 400° sets
            // LON_ERROR.
            if ((Longitude < -PI) || (Longitude > (2 * PI)))
                error_code |= (UniversalPolarStereographic_LON_ERROR);

            if (error_code == UniversalPolarStereographic_NO_ERROR)
            {
                // A latitude of exactly 0 never reaches this point because it fails the northern
                // bound, so the sign test splits cleanly into the two polar caps.
                if (Latitude < 0)
                {
                    UniversalPolarStereographic_Origin_Latitude = -MAX_ORIGIN_LAT;
                    Hemisphere = 'S';
                }
                else
                {
                    UniversalPolarStereographic_Origin_Latitude = MAX_ORIGIN_LAT;
                    Hemisphere = 'N';
                }
                // A fresh PolarStereographicProj is built for each call, configured with the
                // current a and f, the hemisphere's origin latitude and zero false offsets, so its
                // output is measured from the pole.
                PolarStereographicProj polar = new PolarStereographicProj();
                polar._Set_PolarStereographic_Parameters(UniversalPolarStereographic_a, UniversalPolarStereographic_f,
                    UniversalPolarStereographic_Origin_Latitude, UniversalPolarStereographic_Origin_Longitude, false_easting, false_northing);

                polar._Convert_Geodetic_To_PolarStereographic(Latitude, Longitude, out easting_pr, out northing_pr);
                // Shifts the pole to (2,000,000, 2,000,000); for example, a raw easting of
                // -150,000 m becomes 1,850,000 m.
                UniversalPolarStereographic_Easting = UniversalPolarStereographic_False_Easting + easting_pr;
                UniversalPolarStereographic_Northing = UniversalPolarStereographic_False_Northing + northing_pr;
                Easting = UniversalPolarStereographic_Easting;
                Northing = UniversalPolarStereographic_Northing;
            }
            return error_code;
        }

        /// <summary>
        /// Convert Universal Polar Stereographic to geodetic (latitude and longitude).
        /// </summary>
        /// <param name="ups"></param>
        /// <returns></returns>
        public Geodetic UniversalPolarStereographicToGeodetic(UniversalPolarStereographic ups)
        {
            // Returns null when ups is null or when any validation flag is set.
            Geodetic geo = null;
            double Latitude;
            double Longitude;
            if (this.ConvertUniversalPolarStereographicToGeodetic(ups, out Latitude, out Longitude))
            {
                geo = new Geodetic(Latitude, Longitude);
            }
            return geo;
        }

        /// <summary>
        /// Convert Universal Polar Stereographic to geodetic (latitude and longitude).
        /// </summary>
        /// <param name="ups"></param>
        /// <param name="datum"></param>
        /// <param name="index"></param>
        /// <returns></returns>
        public Geodetic UniversalPolarStereographicToGeodetic(UniversalPolarStereographic ups, ref Datum datum, Datum_Index index)
        {
            Geodetic geo = null;
            // Mirrors the datum forward overload: the datum's ellipsoid is written into the fields
            // for this call and replaced with the WGS 84 values afterwards, whether or not the
            // lookup succeeded.
            if (datum.Ellipsoid_Parameters(index, out UniversalPolarStereographic_a, out UniversalPolarStereographic_f))
            {
                Set_UniversalPolarStereographic_Parameters(UniversalPolarStereographic_a, UniversalPolarStereographic_f);
                geo = UniversalPolarStereographicToGeodetic(ups);
            }
            datum.WGS84_Parameters(out UniversalPolarStereographic_a, out UniversalPolarStereographic_f);
            Set_UniversalPolarStereographic_Parameters(UniversalPolarStereographic_a, UniversalPolarStereographic_f);
            return geo;
        }

        /// <summary>
        /// Converts Universal Polar Stereographic (UPS) to latitude and longitude coordinates according to the current ellipsoid parameters.
        /// </summary>
        /// <param name="ups"></param>
        /// <param name="Latitude"></param>
        /// <param name="Longitude"></param>
        /// <returns></returns>
        public bool ConvertUniversalPolarStereographicToGeodetic(UniversalPolarStereographic ups, out double Latitude, out double Longitude)
        {
            Latitude = 0.0;
            Longitude = 0.0;
            // A null input returns false with zero outputs instead of throwing.
            if (ups == null)
                return false;
            return ConvertUniversalPolarStereographicToGeodetic(ups.Hemisphere, ups.Easting, ups.Northing, out Latitude, out Longitude);
        }

        /// <summary>
        /// Converts Universal Polar Stereographic (UPS) to Geodetic.
        /// </summary>
        /// <param name="Hemisphere"></param>
        /// <param name="Easting"></param>
        /// <param name="Northing"></param>
        /// <param name="Longitude"></param>
        /// <param name="Latitude"></param>
        /// <returns></returns>
        public bool ConvertUniversalPolarStereographicToGeodetic(char Hemisphere, double Easting, double Northing, out double Latitude, out double Longitude)
        {
            Latitude = 0.0;
            Longitude = 0.0;
            double latRadian;
            double lonRadian;
            bool bRet = false;
            // Degrees are produced only on success; on any error the outs stay 0.0, even if the
            // internal routine filled its radian outputs.
            long Result = this._Convert_UniversalPolarStereographic_To_Geodetic(Hemisphere, Easting, Northing, out latRadian, out lonRadian);
            if (Result == UniversalPolarStereographic_NO_ERROR)
            {
                bRet = true;
            }

            if (bRet)
            {
                Latitude = HelpFunc.Radian2Degree(latRadian);
                Longitude = HelpFunc.Radian2Degree(lonRadian);
            }

            return bRet;
        }

        internal long _Convert_UniversalPolarStereographic_To_Geodetic(char Hemisphere, double Easting, double Northing, out double Latitude, out double Longitude)
        {
            long error_code = (UniversalPolarStereographic_NO_ERROR);
            Latitude = 0.0;
            Longitude = 0.0;
            // Only uppercase 'N' and 'S' pass; any other character, lowercase included, sets
            // HEMISPHERE_ERROR.
            switch (Hemisphere)
            {
                case 'N':
                    break;
                case 'S':
                    break;
                default:
                    error_code |= UniversalPolarStereographic_HEMISPHERE_ERROR;
                    break;
            }

            if ((Easting < MIN_EAST_NORTH) || (Easting > MAX_EAST_NORTH))
                error_code |= (UniversalPolarStereographic_EASTING_ERROR);
            if ((Northing < MIN_EAST_NORTH) || (Northing > MAX_EAST_NORTH))
                error_code |= (UniversalPolarStereographic_NORTHING_ERROR);
            // With an invalid hemisphere neither branch runs and the origin latitude keeps its
            // previous value, but the error flag already keeps the projection from running.
            if (Hemisphere == 'N')
                UniversalPolarStereographic_Origin_Latitude = MAX_ORIGIN_LAT;
            if (Hemisphere == 'S')
                UniversalPolarStereographic_Origin_Latitude = -MAX_ORIGIN_LAT;

            if (error_code == UniversalPolarStereographic_NO_ERROR)
            {
                PolarStereographicProj polar = new PolarStereographicProj();
                // Unlike the forward path, the 2,000,000 m false offsets go to the polar
                // projection itself, so Easting and Northing are passed in without shifting.
                polar._Set_PolarStereographic_Parameters(UniversalPolarStereographic_a, UniversalPolarStereographic_f,
                    UniversalPolarStereographic_Origin_Latitude, UniversalPolarStereographic_Origin_Longitude,
                    UniversalPolarStereographic_False_Easting, UniversalPolarStereographic_False_Northing);
                polar._Convert_PolarStereographic_To_Geodetic(Easting, Northing, out Latitude, out Longitude);
                // A grid point whose computed latitude falls outside the caps, such as 80°N, sets
                // LAT_ERROR. Latitude and Longitude still hold the computed radians, which the
                // public wrapper discards.
                if ((Latitude < 0) && (Latitude > MIN_SOUTH_LAT))
                    error_code |= (UniversalPolarStereographic_LAT_ERROR);
                if ((Latitude >= 0) && (Latitude < MIN_NORTH_LAT))
                    error_code |= (UniversalPolarStereographic_LAT_ERROR);
            }
            return error_code;
        }
    }
}

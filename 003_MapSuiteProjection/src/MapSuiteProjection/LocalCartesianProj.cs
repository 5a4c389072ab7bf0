/*
 * Converts points between geodetic latitude/longitude, geocentric (earth-centred) u, v, w, and a
 * local Cartesian frame. That frame's origin is a chosen point on the ellipsoid, and its
 * horizontal axes may be turned by an orientation angle. _Set_Local_Cartesian_Parameters validates
 * the ellipsoid and origin, then caches sines, cosines and the origin's geocentric position u0,
 * v0, w0. Every conversion reads those cached fields, so the parameters in force when a conversion
 * runs decide its result. Geodetic steps go through a GeocentProj built with the same a and f. The
 * internal methods check ranges in radians and return masks of LOCCART_* bits; the public methods
 * pass angles through HelpFunc helpers and report failure as false or null.
 */
namespace MapSuiteProjection
{
    using System;

    public class LocalCartesianProj
    {
        /// <summary>
        /// Keeps the field initialisers, which describe an origin at latitude 0, longitude 0,
        /// height 0 with no orientation. Sines are 0, cosines 1, u0 equals a, and v0, w0 are 0, so
        /// conversions give consistent results without a Set call.
        /// </summary>
        public LocalCartesianProj()
        { }

        /// <summary>
        /// Keeps the initialised a, f and origin height and sets only the three angles. An
        /// out-of-range angle makes this throw instead of returning a flag.
        /// </summary>
        public LocalCartesianProj(double Origin_Latitude, double Origin_Longitude, double Orientation)
        {
            bool localCartOk = false;

            localCartOk = SetLocalCartesianParameters(Origin_Latitude,
                Origin_Longitude, Orientation);

            if (!localCartOk)
            {
                throw new Exception("Creat LocalCartesian Projection Object failed");
            }
        }

        #region constant

        /// <summary>
        /// Bit flags combined with OR, so one validation can report e.g. 0x0010 | 0x0040 = 0x0050
        /// for a bad origin latitude and orientation together.
        /// </summary>
        internal const uint LOCCART_NO_ERROR = 0x0000;
        internal const uint LOCCART_LAT_ERROR = 0x0001;
        internal const uint LOCCART_LON_ERROR = 0x0002;
        internal const uint LOCCART_A_ERROR = 0x0004;
        internal const uint LOCCART_INV_F_ERROR = 0x0008;
        internal const uint LOCCART_ORIGIN_LAT_ERROR = 0x0010;
        internal const uint LOCCART_ORIGIN_LON_ERROR = 0x0020;
        internal const uint LOCCART_ORIENTATION_ERROR = 0x0040;

        private const double PI = 3.14159265358979323e0;
        private const double PI_OVER_2 = (PI / 2.0e0);
        private const double TWO_PI = (2.0e0 * PI);

        #endregion

        /// <summary>
        /// v0 and w0, with u0 below, are the origin's geocentric coordinates. They are subtracted
        /// from every point going to the local frame and added back on the way out.
        /// </summary>
        private double v0;
        private double w0;
        private double LocalCart_a = 6378137.0;
        private double LocalCart_f = 0.0033528106647474805;
        private double LocalCart_Origin_Lat;
        private double LocalCart_Origin_Long;
        private double LocalCart_Origin_Height;
        private double LocalCart_Orientation;
        private double Sin_LocalCart_Origin_Lat;
        private double Sin_LocalCart_Origin_Lon;
        private double Sin_LocalCart_Orientation;
        /// <summary>
        /// Products of origin-latitude and orientation terms, computed once per parameter set.
        /// Sin_Lat_Sin_Orient and Sin_Lat_Cos_Orient feed the oriented branch of the forward
        /// rotation.
        /// </summary>
        private double Sin_Lat_Sin_Orient;
        private double Sin_Lat_Cos_Orient;
        private double Cos_Lat_Sin_Orient;
        /// <summary>
        /// Must equal 2f − f² for the current f: with f = 0.0033528106647474805 that gives
        /// 0.00669437999014138, matching this initialiser and the value the Set method recomputes.
        /// </summary>
        private double es2 = 0.00669437999014138;
        private double u0 = 6378137.0;
        private double Cos_LocalCart_Origin_Lat = 1;
        private double Cos_LocalCart_Origin_Lon = 1;
        private double Cos_LocalCart_Orientation = 1;
        private double Cos_Lat_Cos_Orient = 1;

        /// <summary>
        /// Validates every input before storing any, so a call with any error leaves all cached
        /// fields as they were. Latitude must lie in [−π/2, π/2], longitude and orientation in [−π,
        /// 2π], and 1/f in [250, 350]. An f of 0 gives 1/f = infinity and fails that test.
        /// </summary>
        internal long _Set_Local_Cartesian_Parameters(double a,
                                                      double f,
                                                      double Origin_Latitude,
                                                      double Origin_Longitude,
                                                      double Origin_Height,
                                                      double Orientation)
        {

            double nu_origin;
            double recpf;
            double z0;
            long Error_Code = LOCCART_NO_ERROR;

            recpf = 1.0 / f;

            if (a <= 0.0)          /* a must be greater than 0 */
                Error_Code |= LOCCART_A_ERROR;           /* Semimajor axis error */
            if ((recpf < 250.0) || (recpf > 350.0))
                Error_Code |= LOCCART_INV_F_ERROR;        /* Inverse flattening error */
            if ((Origin_Latitude < -PI_OVER_2) || (Origin_Latitude > PI_OVER_2))
                Error_Code |= LOCCART_ORIGIN_LAT_ERROR;  /* Origin latitude error */
            if ((Origin_Longitude < -PI) || (Origin_Longitude > TWO_PI))
                Error_Code |= LOCCART_ORIGIN_LON_ERROR;  /* Origin longitude error */
            if ((Orientation < -PI) || (Orientation > TWO_PI))
                Error_Code |= LOCCART_ORIENTATION_ERROR; /* Orientation error */

            if (Error_Code == LOCCART_NO_ERROR)
            { /* no errors */
                LocalCart_a = a;
                LocalCart_f = f;
                LocalCart_Origin_Lat = Origin_Latitude;
                // Values above π are wrapped down by 2π. An origin longitude of 3π/2 is stored as
                // −π/2, so the trigonometric terms and the getter both see the wrapped value.
                if (Origin_Longitude > PI)
                    Origin_Longitude -= TWO_PI;
                LocalCart_Origin_Long = Origin_Longitude;
                LocalCart_Origin_Height = Origin_Height;
                if (Orientation > PI)
                    Orientation -= TWO_PI;
                LocalCart_Orientation = Orientation;

                // The derived fields depend on each other in this order: es2 from f, the
                // trigonometric terms from the stored angles, then the origin position from both.
                es2 = 2.0 * LocalCart_f - LocalCart_f * LocalCart_f;

                Sin_LocalCart_Origin_Lat = System.Math.Sin(LocalCart_Origin_Lat);
                Cos_LocalCart_Origin_Lat = System.Math.Cos(LocalCart_Origin_Lat);
                Sin_LocalCart_Origin_Lon = System.Math.Sin(LocalCart_Origin_Long);
                Cos_LocalCart_Origin_Lon = System.Math.Cos(LocalCart_Origin_Long);
                Sin_LocalCart_Orientation = System.Math.Sin(LocalCart_Orientation);
                Cos_LocalCart_Orientation = System.Math.Cos(LocalCart_Orientation);
                Sin_Lat_Sin_Orient = Sin_LocalCart_Origin_Lat * Sin_LocalCart_Orientation;
                Sin_Lat_Cos_Orient = Sin_LocalCart_Origin_Lat * Cos_LocalCart_Orientation;
                Cos_Lat_Cos_Orient = Cos_LocalCart_Origin_Lat * Cos_LocalCart_Orientation;
                Cos_Lat_Sin_Orient = Cos_LocalCart_Origin_Lat * Sin_LocalCart_Orientation;

                // Prime-vertical radius of curvature at the origin latitude, a / sqrt(1 − e²
                // sin²φ). At latitude 0 it equals a.
                nu_origin = LocalCart_a / System.Math.Sqrt(1.0 - es2 * Sin_LocalCart_Origin_Lat * Sin_LocalCart_Origin_Lat);
                // Geodetic-to-geocentric formulas for the origin. z0 is the distance from the
                // polar axis, split into u0 and v0 by longitude, and w0 scales by (1 − es2). At
                // latitude 0, longitude 0, height 0 this gives u0 = a and v0 = w0 = 0.
                z0 = (nu_origin + LocalCart_Origin_Height) * Cos_LocalCart_Origin_Lat;
                u0 = z0 * Cos_LocalCart_Origin_Lon;
                v0 = z0 * Sin_LocalCart_Origin_Lon;

                w0 = (nu_origin * (1.0 - es2) + LocalCart_Origin_Height) * Sin_LocalCart_Origin_Lat;

            } /* set local cartesian */

            return Error_Code;
        }

        /// <summary>
        /// Returns the stored values unchanged: angles in radians, with longitude and orientation
        /// already wrapped to at most π.
        /// </summary>
        internal void _Get_Local_Cartesian_Parameters(out double a,
                                                      out double f,
                                                      out double Origin_Latitude,
                                                      out double Origin_Longitude,
                                                      out double Origin_Height,
                                                      out double Orientation)
        {


            a = LocalCart_a;
            f = LocalCart_f;
            Origin_Latitude = LocalCart_Origin_Lat;
            Origin_Longitude = LocalCart_Origin_Long;
            Origin_Height = LocalCart_Origin_Height;
            Orientation = LocalCart_Orientation;

        } /* Get_Local_Cartesian */

        internal void _Convert_Geocentric_To_Local_Cartesian(double u,
                                                             double v,
                                                             double w,
                                                             out double X,
                                                             out double Y,
                                                             out double Z)
        {

            /*
           * The function Convert_Geocentric_To_Local_Cartesian converts geocentric
           * coordinates (u, v, w) to local cartesian coordinates (X, Y, Z).
           *
           *    u         : Geocentric x coordinate, in meters     (input)
           *    v         : Geocentric y coordinate, in meters     (input)
           *    w         : Geocentric z coordinate, in meters     (input)
           *    X         : Local cartesian x coordinate, in meters (output)
           *    Y         : Local cartesian y coordinate, in meters (output)
           *    Z         : Local cartesian z coordinate, in meters (output)
           */

            double u_u0;
            double v_v0;
            double w_w0;
            double tmp1;
            double tmp2;

            // Shifts the point so the origin becomes (0, 0, 0). A point equal to the origin's
            // geocentric position therefore maps to X = Y = Z = 0.
            u_u0 = u - u0;
            v_v0 = v - v0;
            w_w0 = w - w0;

            // The exact comparison picks a shortcut: with orientation 0, sin is 0 and cos is 1, so
            // the oriented formulas reduce to this branch. X is the east component, Y north, and Z
            // lies along the ellipsoid normal at the origin.
            if (LocalCart_Orientation == 0)
            { /* no orientation */
                tmp1 = Cos_LocalCart_Origin_Lon * u_u0;
                tmp2 = Sin_LocalCart_Origin_Lon * v_v0;
                X = -Sin_LocalCart_Origin_Lon * u_u0 + Cos_LocalCart_Origin_Lon * v_v0;
                Y = -Sin_LocalCart_Origin_Lat * tmp1 - Sin_LocalCart_Origin_Lat * tmp2 +
                    Cos_LocalCart_Origin_Lat * w_w0;
                Z = Cos_LocalCart_Origin_Lat * tmp1 + Cos_LocalCart_Origin_Lat * tmp2 +
                    Sin_LocalCart_Origin_Lat * w_w0;
            }
            else { /* has orientation */
                // Here E and N are the X and Y the unrotated branch would give. The oriented
                // result turns that pair by θ: X = cos θ·E − sin θ·N and Y = sin θ·E + cos θ·N. Z
                // is unaffected by orientation.
                tmp1 = Cos_LocalCart_Origin_Lat * w_w0;
                X = (-Cos_LocalCart_Orientation * Sin_LocalCart_Origin_Lon + Sin_Lat_Sin_Orient * Cos_LocalCart_Origin_Lon) * u_u0
                            + (Cos_LocalCart_Orientation * Cos_LocalCart_Origin_Lon + Sin_Lat_Sin_Orient * Sin_LocalCart_Origin_Lon) * v_v0
                            - Sin_LocalCart_Orientation * tmp1;
                Y = (-Sin_LocalCart_Orientation * Sin_LocalCart_Origin_Lon - Sin_Lat_Cos_Orient * Cos_LocalCart_Origin_Lon) * u_u0
                            + (Sin_LocalCart_Orientation * Cos_LocalCart_Origin_Lon - Sin_Lat_Cos_Orient * Sin_LocalCart_Origin_Lon) * v_v0
                            + Cos_LocalCart_Orientation * tmp1;
                Z = Cos_LocalCart_Origin_Lat * Cos_LocalCart_Origin_Lon * u_u0
                            + Cos_LocalCart_Origin_Lat * Sin_LocalCart_Origin_Lon * v_v0
                            + Sin_LocalCart_Origin_Lat * w_w0;
            }

            return;
        }

        /// <summary>
        /// Range checks run before any work. On failure X, Y, Z stay 0 and the flags are returned.
        /// </summary>
        internal long _Convert_Geodetic_To_Local_Cartesian(double Latitude,
                                                           double Longitude,
                                                           double Height,
                                                           out double X,
                                                           out double Y,
                                                           out double Z)
        {


            double u;
            double v;
            double w;
            X = Y = Z = 0;
            long Error_Code = LOCCART_NO_ERROR;

            if ((Latitude < -PI_OVER_2) || (Latitude > PI_OVER_2)) /* Latitude out of range */
                Error_Code |= LOCCART_LAT_ERROR;
            if ((Longitude < -PI) || (Longitude > TWO_PI)) /* Longitude out of range */
                Error_Code |= LOCCART_LON_ERROR;
            if (Error_Code == LOCCART_NO_ERROR)
            { /* no errors */

                // A fresh GeocentProj receives this object's a and f on each call, so the geodetic
                // step uses whatever ellipsoid is currently cached here.
                GeocentProj elc = new GeocentProj();

                elc._Set_Geocentric_Parameters(LocalCart_a, LocalCart_f);
                elc._Convert_Geodetic_To_Geocentric(Latitude, Longitude, Height, out u, out v, out w);
                _Convert_Geocentric_To_Local_Cartesian(u, v, w, out X, out Y, out Z);

            } /* correct geodetic range */
            return Error_Code;
        }

        /// <summary>
        /// Inverse of _Convert_Geocentric_To_Local_Cartesian. The rotation is orthogonal, so its
        /// transpose is applied and the origin position is added back. No range checks are made on
        /// X, Y, Z.
        /// </summary>
        internal void _Convert_Local_Cartesian_To_Geocentric(double X,
                                                             double Y,
                                                             double Z,
                                                             out double u,
                                                             out double v,
                                                             out double w)
        {


            double pz;
            double pw;

            if (LocalCart_Orientation == 0)
            { /* no orientation */
                pz = Sin_LocalCart_Origin_Lat * Y;
                pw = Cos_LocalCart_Origin_Lat * Z;
                u = -Sin_LocalCart_Origin_Lon * X - pz * Cos_LocalCart_Origin_Lon + pw * Cos_LocalCart_Origin_Lon + u0;
                v = Cos_LocalCart_Origin_Lon * X - pz * Sin_LocalCart_Origin_Lon + pw * Sin_LocalCart_Origin_Lon + v0;
                w = Cos_LocalCart_Origin_Lat * Y + Sin_LocalCart_Origin_Lat * Z + w0;
            }
            else { /* has orientation */
                double px;
                double py;

                // Undoes the orientation first, so px and py recover the unrotated east and north
                // components. With θ = 90°, a local X of 1 gives px = 0 and py = −1.
                px = Cos_LocalCart_Orientation * X + Sin_LocalCart_Orientation * Y;
                py = -Sin_LocalCart_Orientation * X + Cos_LocalCart_Orientation * Y;

                pz = py * Sin_LocalCart_Origin_Lat;
                pw = Z * Cos_LocalCart_Origin_Lat;
                u = -Sin_LocalCart_Origin_Lon * px - Cos_LocalCart_Origin_Lon * pz + Cos_LocalCart_Origin_Lon * pw + u0;
                v = Cos_LocalCart_Origin_Lon * px - Sin_LocalCart_Origin_Lon * pz + Sin_LocalCart_Origin_Lon * pw + v0;
                w = Cos_LocalCart_Origin_Lat * py + Sin_LocalCart_Origin_Lat * Z + w0;
            }

            return;
        }

        /// <summary>
        /// Chains the geocentric inverse above with GeocentProj's geocentric-to-geodetic step,
        /// using the current a and f.
        /// </summary>
        internal void _Convert_Local_Cartesian_To_Geodetic(double X,
                                                           double Y,
                                                           double Z,
                                                           out double Latitude,
                                                           out double Longitude,
                                                           out double Height)
        {


            double u;
            double v;
            double w;

            _Convert_Local_Cartesian_To_Geocentric(X, Y, Z, out u, out v, out w);

            GeocentProj egc = new GeocentProj();

            egc._Set_Geocentric_Parameters(LocalCart_a, LocalCart_f);
            egc._Convert_Geocentric_To_Geodetic(u, v, w, out Latitude, out Longitude, out Height);
            // Folds the longitude into [−π, π], e.g. 3.5 rad becomes 3.5 − 2π ≈ −2.783.
            if (Longitude > PI)
                Longitude = Longitude - TWO_PI;
            if (Longitude < -PI)
                Longitude = Longitude + TWO_PI;

        }

        /// <summary>
        /// Keeps the current ellipsoid and origin height and replaces only the three angles. Any
        /// validation flag yields false, and the object keeps its previous parameters.
        /// </summary>
        public bool SetLocalCartesianParameters(double Origin_Latitude,
                                                double Origin_Longitude,
                                                double Orientation)
        {

          
            bool ret = false;

            double tempA = LocalCart_a;
            double tempF = LocalCart_f;
            double tempOriginHeight = LocalCart_Origin_Height;
            double temporigin_latitude = HelpFunc.Degree2Radian(Origin_Latitude);
            double temporigin_longitude = HelpFunc.Degree2Radian(Origin_Longitude);
            double temporientation = HelpFunc.Degree2Radian(Orientation);

            long err_code = _Set_Local_Cartesian_Parameters
                (tempA, tempF, temporigin_latitude,
                 temporigin_longitude, tempOriginHeight, temporientation);

            if (err_code == (long)LOCCART_NO_ERROR)
            {
                ret = true;
            }      

            return ret;
        }

        /// <summary>
        /// Origin height is fetched but not passed out. Angles come back in the stored radians, not
        /// converted back the way SetLocalCartesianParameters converted its inputs.
        /// </summary>
        public void GetLocalCartesianParameters(out double a, out double f,
                                                out double Origin_Latitude,
                                                out double Origin_Longitude,
                                                out double Orientation)
        {
            double Origin_Height;

            this._Get_Local_Cartesian_Parameters(out a, out f, out Origin_Latitude,
                                                     out Origin_Longitude,
                                                    out Origin_Height,
                                                     out Orientation);


        }
       
        /// <summary>
        /// Always returns a new Geocentric; x, y and z are not validated.
        /// </summary>
        public Geocentric LocalCartesianToGeocentric(double x, double y, double z)
        {
            double u;
            double v;
            double w;

            Geocentric geocentric = null;
            this.ConvertLocalCartesianToGeocentric(x, y, z,out u,out v,out w);

            geocentric = new Geocentric(u,v,w);

            return geocentric;
        }

        public Geocentric LocalCartesianToGeocentric(LocalCartesian loccart)
        {
            Geocentric geocentric = null;

            if (loccart != null)
            {
                geocentric = this.LocalCartesianToGeocentric(loccart.X, loccart.Y, loccart.Z);
            }

            return geocentric;
        }

        /// <summary>
        /// The inverse conversion's height is dropped, so the Geodetic holds only the two angles
        /// converted by HelpFunc.Radian2Degree.
        /// </summary>
        public Geodetic LocalCartesianToGeodetic(double x, double y, double z)
        {
            Geodetic geodetic = null;
            double latitude;
            double longitude;

            this.ConvertLocalCartesianToGeodetic(x, y, z,out  latitude,out  longitude);

            geodetic = new Geodetic(latitude, longitude);


            return geodetic;
        }

        /// <summary>
        /// Switches to the ellipsoid that datum reports for index, converts, then reloads the WGS84
        /// parameters from datum and rebuilds the cached fields. The out arguments write straight
        /// into LocalCart_a and LocalCart_f, so those fields change even when Ellipsoid_Parameters
        /// returns false. In that case the result is null and the WGS84 reset still runs. A null
        /// loccart also yields null.
        /// </summary>
        public Geodetic LocalCartesianToGeodetic(LocalCartesian loccart,
                                                 ref Datum datum,
                                                 Datum_Index index)
        {
            Geodetic geodetic = null;

            if (datum.Ellipsoid_Parameters(index,out LocalCart_a,out LocalCart_f))
            {
                this._Set_Local_Cartesian_Parameters(LocalCart_a, LocalCart_f,
                                                      LocalCart_Origin_Lat,
                                                      LocalCart_Origin_Long,
                                                      LocalCart_Origin_Height,
                                                      LocalCart_Orientation);

                geodetic = this.LocalCartesianToGeodetic(loccart);
            }

            // Runs on both paths, so the object ends on the ellipsoid from WGS84_Parameters rather
            // than the one it held before the call.
            datum.WGS84_Parameters(out LocalCart_a, out LocalCart_f);


            this._Set_Local_Cartesian_Parameters(LocalCart_a, LocalCart_f,
                                                      LocalCart_Origin_Lat,
                                                      LocalCart_Origin_Long,
                                                      LocalCart_Origin_Height,
                                                      LocalCart_Orientation);

            return geodetic;
        }
        
        public Geodetic LocalCartesianToGeodetic(LocalCartesian loccart)
        {
            Geodetic geodetic = null;

            if (loccart != null)
            {
                geodetic = this.LocalCartesianToGeodetic(loccart.X, loccart.Y, loccart.Z);
            }
            return geodetic;
        }

        /// <summary>
        /// Wraps ConvertGeocentricToLocalCartesian; the result is never null.
        /// </summary>
        public LocalCartesian GeocentricToLocalCartesian(double u, double v, double w)
        {
            LocalCartesian loccart = null;
            double x;
            double y;
            double z;
            this.ConvertGeocentricToLocalCartesian(u, v, w,out  x,out  y,out  z);
            loccart = new LocalCartesian(x, y, z);

            return loccart;
        }
        
        public LocalCartesian GeocentricToLocalCartesian(Geocentric geo)
        {
            LocalCartesian loccart = null;

            if (geo != null)
            {
                loccart = this.GeocentricToLocalCartesian(geo.X, geo.Y, geo.Z);
            }

            return loccart;
        }

        /// <summary>
        /// No height is passed in, so the point's height is taken as the origin height. Returns
        /// false, with zeroed outputs, when the converted latitude or longitude fails the internal
        /// range checks.
        /// </summary>
        public bool ConvertGeodeticToLocalCartesian(double Latitude,
                                            double Longitude,
                                            out double x,
                                            out double y,
                                            out double z)
		{

            bool ret = false;
			double templatitude;
			double templongitude;

			templatitude  = HelpFunc.Degree2Radian(Latitude);
			templongitude = HelpFunc.Degree2Radian(Longitude);

			long err_code = _Convert_Geodetic_To_Local_Cartesian(templatitude,
																   templongitude,
																   LocalCart_Origin_Height,
																   out x,
																   out y,
																   out z);
            if (err_code == LOCCART_NO_ERROR)
            {
                ret = true;
            }
			
           
            return ret;
		}

        /// <summary>
        /// The height from the inverse step is discarded; only the angles are converted back with
        /// HelpFunc.Radian2Degree.
        /// </summary>
        public void ConvertLocalCartesianToGeodetic(double x,
                                                   double y,
                                                   double z,
                                                   out double Latitude,
                                                   out double Longitude)
        {
            double temphgt;
            double templatitude;
            double templongitude;

            _Convert_Local_Cartesian_To_Geodetic(x, y, z, out templatitude,out templongitude,out temphgt);

            Latitude = HelpFunc.Radian2Degree(templatitude);
            Longitude = HelpFunc.Radian2Degree(templongitude);

        }

        public void ConvertLocalCartesianToGeocentric(double x, double y,
                                                       double z, out double u,
                                                       out double v, out double w)
        {

            _Convert_Local_Cartesian_To_Geocentric(x, y, z,out  u, out  v, out  w);

        } 

        public void ConvertGeocentricToLocalCartesian(double u, double v, double w,
                                                      out double X, out double Y, out double Z)
        {
            _Convert_Geocentric_To_Local_Cartesian(u,v,w, out X,out Y,out Z);
        }

        /// <summary>
        /// Returns null when ConvertGeodeticToLocalCartesian rejects an angle, rather than a point
        /// at (0, 0, 0).
        /// </summary>
        public LocalCartesian GeodeticToLocalCartesian(double Latitude, double longitude)
        {
            LocalCartesian loccart = null;
            double x;
            double y;
            double z;

            bool ret = this.ConvertGeodeticToLocalCartesian(Latitude, longitude, out x,out y,out z);

            if (ret)
            {
                loccart = new LocalCartesian(x, y, z);
            }

            return loccart;
        }
        
        /// <summary>
        /// Same temporary-ellipsoid pattern as the datum overload of LocalCartesianToGeodetic. The
        /// conversion uses the ellipsoid for index, and the object is then reset to the WGS84
        /// parameters from datum whether or not the lookup succeeded.
        /// </summary>
        public LocalCartesian GeodeticToLocalCartesian(Geodetic geo,
                                                       ref Datum datum,
                                                       Datum_Index index)
        {
            LocalCartesian loccart = null;

            if (datum.Ellipsoid_Parameters(index, out LocalCart_a, out LocalCart_f))
            {
                this._Set_Local_Cartesian_Parameters(LocalCart_a, LocalCart_f,
                                                      LocalCart_Origin_Lat,
                                                      LocalCart_Origin_Long,
                                                      LocalCart_Origin_Height,
                                                      LocalCart_Orientation);

                loccart = this.GeodeticToLocalCartesian(geo);
            }

            datum.WGS84_Parameters(out LocalCart_a, out LocalCart_f);


            this._Set_Local_Cartesian_Parameters(LocalCart_a, LocalCart_f,
                                                      LocalCart_Origin_Lat,
                                                      LocalCart_Origin_Long,
                                                      LocalCart_Origin_Height,
                                                      LocalCart_Orientation);

            return loccart;
        }
        
        /// <summary>
        /// Null input gives null output; otherwise latitude and longitude are read from geo and
        /// take the two-angle path above.
        /// </summary>
        public LocalCartesian GeodeticToLocalCartesian(Geodetic geo)
        {
            LocalCartesian loccart = null;

            if (geo != null)
            {
                loccart = this.GeodeticToLocalCartesian(geo.Latitude, geo.Longitude);
            }
            return loccart;
        }
    }
}

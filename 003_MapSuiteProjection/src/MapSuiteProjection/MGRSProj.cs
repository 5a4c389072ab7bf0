using System;






namespace MapSuiteProjection {
    /// <summary>
    /// Converts between latitude/longitude and MGRS strings on the ellipsoid held in MGRS_a, MGRS_f
    /// and MGRS_Ellipsoid_Code. Latitudes from -80 to 84 degrees go through UTM; beyond that range
    /// they go through UPS. Instances carry that ellipsoid state, so one instance should not be
    /// shared across threads that use different datums.
    /// </summary>
    public class MGRSProj

    {

        // Variables -----------------------------------------------

        /* Error codes                                                      */



        private const UInt32 MGRS_NO_ERROR = 0x0000;

        /// <summary>
        /// Error codes are bit flags, so a single return value can carry several faults at once.
        /// Callers test the result against MGRS_NO_ERROR rather than against one specific flag.
        /// </summary>
        private const UInt32 MGRS_LAT_ERROR = 0x0001;

        private const UInt32 MGRS_LON_ERROR = 0x0002;

        private const UInt32 MGRS_STRING_ERROR = 0x0004;

        private const UInt32 MGRS_PRECISION_ERROR = 0x0008;

        private const UInt32 MGRS_A_ERROR = 0x0010;

        private const UInt32 MGRS_INV_F_ERROR = 0x0020;

        private const UInt32 MGRS_EASTING_ERROR = 0x0040;

        private const UInt32 MGRS_NORTHING_ERROR = 0x0080;

        private const UInt32 MGRS_ZONE_ERROR = 0x0100;

        private const UInt32 MGRS_HEMISPHERE_ERROR = 0x0200;







        /* Constant definitions for the MGRS conversions.                   */



        private const Double DEG_TO_RAD = 0.017453292519943295;

        private const Double RAD_TO_DEG = 57.29577951308232;



        /*

      LETTER_*:                     Definitions of numbers used as subscripts

                                    for latitude band array and latitude band

                                    letter UPS arrays.

      MGRS_LETTERS:                 Number of letters used in the MGRS string.





      ONEHT:                        One hundred Thousand meters.

      TWOMIL:                       Two Million meters.

      TRUE/FALSE:                   Boolean constants.

      PI:                           Geometric constant



      The following values represent numbers used in both MGRS and in GEOTRANS:



      MIN_EASTING:                  Minimum easting (X) value.

      MAX_EASTING:                  Maximum easting (X) value.

      MIN_NORTHING:                 Minimum northing (Y) value.

      MAX_NORTHING:                 Maximum northing (Y) value.

      MAX_PRECISION:                Maximum precision.

      MIN_UTM_LAT:                  Minimum UTM latitude.

      MAX_UTM_LAT:                  Maximum UTM latitude.

      MIN_EAST_NORTH:               Minimum value for Easting and Northing in UPS.

      MAX_EAST_NORTH:               Maximum value for Easting and Northing in UPS.



      The following values represent the ellipsoid codes of the

      ellipsoids that use the alternate false northing values.



      CLARKE_1866:                  Clarke 1866 ellipsoid

      CLARKE_1880:                  Clarke 1880 ellipsoid

      BESSEL_1841:                  Bessel 1841 ellipsoid

      BESSEL_1841_NAMIBIA:          Bessel 1841 (Namibia) ellipsoid

      */



        private const int LETTER_A = 0;/* ARRAY INDEX FOR LETTER A               */

        private const int LETTER_B = 1;/* ARRAY INDEX FOR LETTER B               */

        private const int LETTER_C = 2;/* ARRAY INDEX FOR LETTER C               */

        private const int LETTER_D = 3;/* ARRAY INDEX FOR LETTER D               */

        private const int LETTER_E = 4;/* ARRAY INDEX FOR LETTER E               */

        private const int LETTER_F = 5;/* ARRAY INDEX FOR LETTER F               */

        private const int LETTER_G = 6;/* ARRAY INDEX FOR LETTER G               */

        private const int LETTER_H = 7;/* ARRAY INDEX FOR LETTER H               */

        private const int LETTER_I = 8;/* ARRAY INDEX FOR LETTER I               */

        private const int LETTER_J = 9;/* ARRAY INDEX FOR LETTER J               */

        private const int LETTER_K = 10;	/* ARRAY INDEX FOR LETTER K               */

        private const int LETTER_L = 11;	/* ARRAY INDEX FOR LETTER L               */

        private const int LETTER_M = 12;	/* ARRAY INDEX FOR LETTER M               */

        private const int LETTER_N = 13;	/* ARRAY INDEX FOR LETTER N               */

        private const int LETTER_O = 14;	/* ARRAY INDEX FOR LETTER O               */

        private const int LETTER_P = 15;	/* ARRAY INDEX FOR LETTER P               */

        private const int LETTER_Q = 16;	/* ARRAY INDEX FOR LETTER Q               */

        private const int LETTER_R = 17;	/* ARRAY INDEX FOR LETTER R               */

        private const int LETTER_S = 18;	/* ARRAY INDEX FOR LETTER S               */

        private const int LETTER_T = 19;	/* ARRAY INDEX FOR LETTER T               */

        private const int LETTER_U = 20;	/* ARRAY INDEX FOR LETTER U               */

        private const int LETTER_V = 21;	/* ARRAY INDEX FOR LETTER V               */

        private const int LETTER_W = 22;	/* ARRAY INDEX FOR LETTER W               */

        private const int LETTER_X = 23;	/* ARRAY INDEX FOR LETTER X               */

        private const int LETTER_Y = 24;	/* ARRAY INDEX FOR LETTER Y               */

        private const int LETTER_Z = 25;	/* ARRAY INDEX FOR LETTER Z               */







        private const int MGRS_LETTERS = 3;/* NUMBER OF LETTERS IN MGRS              */

        private const Double ONEHT = 100000.0;

        private const Double TWOMIL = 2000000.0;



        private const System.Boolean TRUE = true;

        private const System.Boolean FALSE = false;



        private const Double PI = 3.14159265358979323e0;

        private const Double PI_OVER_2 = (PI / 2.0e0);





        private const Double MIN_EASTING = 100000.0;

        private const Double MAX_EASTING = 900000.0;

        private const Double MIN_NORTHING = 0.0;

        private const Double MAX_NORTHING = 10000000.0;

        private const Double MAX_PRECISION = 5;

        /// <summary>
        /// UTM is used only between these two latitudes. Outside them the polar UPS path is taken.
        /// </summary>
        private const Double MIN_UTM_LAT = -1.3962634015954636; /* -80 degrees in radians    */

        private const Double MAX_UTM_LAT = 1.4660765716752369;	/* 84 degrees in radians     */



        private const Double MIN_EAST_NORTH = 0.0;

        private const Double MAX_EAST_NORTH = 4000000.0;



        /// <summary>
        /// The four codes from here down select the alternate false northing in Get_Grid_Values.
        /// Every other ellipsoid code gets the standard values.
        /// </summary>
        private const String CLARKE_1866 = "CC";

        private const String CLARKE_1880 = "CD";

        private const String BESSEL_1841 = "BR";

        private const String BESSEL_1841_NAMIBIA = "BN";





        /// <summary>
        /// One row per latitude band letter. min_northing is the band's lowest northing, which
        /// Get_Latitude_Band_Min_Northing uses to rebuild the full northing from the 2,000,000 m
        /// letter cycle.
        /// </summary>
        internal struct Latitude_Band {

            /* latitude band min northing/letter/northing/southing*/

            public int letter;/* letter representing latitude band  */

            public Double min_northing;/* minimum northing for latitude band */

            public Double north;/* upper latitude for latitude band   */

            public Double south;/* lower latitude for latitude band   */



            public Latitude_Band(int l, Double m, Double n, Double s) {

                this.letter = l;

                this.min_northing = m;

                this.north = n;

                this.south = s;

            }

        }



        /// <summary>
        /// One row per polar zone letter: A and B for the south, Y and Z for the north. The table
        /// order matters, because A and B are looked up by letter value and Y and Z by letter minus
        /// LETTER_W.
        /// </summary>
        internal struct UPS_Constant {



            /* latitude band min northing/letter/eastin/northin*/

            public int letter;/* letter representing latitude band  */

            public int ltr2_low_value;/* 2nd letter range - low number        */

            public int ltr2_high_value;/* 2nd letter range - high number       */

            public int ltr3_high_value;/* 3rd letter range - high number (UPS) */

            public Double false_easting;/* False easting based on 2nd letter   */

            public Double false_northing;/* False northing based on 3rd letter */



            public UPS_Constant(int _letter, int _ltr2_low_value, int _ltr2_high_value, int _ltr3_high_value, Double _false_easting, Double _false_northing) {

                this.letter = _letter;

                this.ltr2_low_value = _ltr2_low_value;

                this.ltr2_high_value = _ltr2_high_value;

                this.ltr3_high_value = _ltr3_high_value;

                this.false_easting = _false_easting;

                this.false_northing = _false_northing;

            }

        }





        /// <summary>
        /// These start as WGS84 values. The datum overloads overwrite them and then set WGS84 back,
        /// so the other public methods always work on whatever ellipsoid was left set.
        /// </summary>
        private Double MGRS_a = 6378137.0;

        private Double MGRS_f = 0.0033528106647474805;

        private Double MGRS_recpf = 298.257223563;



        private String MGRS_Ellipsoid_Code = "WE";



        #region Latitude_Band Table

        static internal readonly Latitude_Band[] Latitude_Band_Table =

            {

            	new Latitude_Band(LETTER_C,  1100000.0,  -72.0, -80.5),

            	new Latitude_Band(LETTER_D,  2000000.0,  -64.0, -72.0),

            	new Latitude_Band(LETTER_E,  2800000.0,  -56.0, -64.0),

            	new Latitude_Band(LETTER_F,  3700000.0,  -48.0, -56.0),

            	new Latitude_Band(LETTER_G,  4600000.0,  -40.0, -48.0),

            	new Latitude_Band(LETTER_H,  5500000.0,  -32.0, -40.0),

            	new Latitude_Band(LETTER_J,  6400000.0,  -24.0, -32.0),

            	new Latitude_Band(LETTER_K,  7300000.0,  -16.0, -24.0),

            	new Latitude_Band(LETTER_L,  8200000.0,   -8.0, -16.0),

            	new Latitude_Band(LETTER_M,  9100000.0,    0.0,  -8.0),

            	new Latitude_Band(LETTER_N,         0.0,    8.0,   0.0),

            	new Latitude_Band(LETTER_P,   800000.0,   16.0,   8.0),

            	new Latitude_Band(LETTER_Q,  1700000.0,   24.0,  16.0),

            	new Latitude_Band(LETTER_R,  2600000.0,   32.0,  24.0),

            	new Latitude_Band(LETTER_S,  3500000.0,   40.0,  32.0),

            	new Latitude_Band(LETTER_T,  4400000.0,   48.0,  40.0),

            	new Latitude_Band(LETTER_U,  5300000.0,   56.0,  48.0),

            	new Latitude_Band(LETTER_V,  6200000.0,   64.0,  56.0),

            	new Latitude_Band(LETTER_W,  7000000.0,   72.0,  64.0),

            	new Latitude_Band(LETTER_X,  7900000.0,   84.5,  72.0),

            };

        #endregion



        #region UPS_Constant Table

        /// <summary>
        /// Each row is indexed by the polar letter. ltr2_low_value is the first column letter, and
        /// the false easting and false northing are the origin of that letter's grid.
        /// </summary>
        static private readonly UPS_Constant[] UPS_Constant_Table = {

        //letter, ltr2_low_value,, ltr2_high_value, ltr3_high_value,false_easting,false_northing



            new UPS_Constant(LETTER_A, LETTER_J,   LETTER_Z,  LETTER_Z, 800000.0, 800000.0),/* South*/

            new UPS_Constant(LETTER_B, LETTER_A,   LETTER_R,  LETTER_Z, 2000000.0, 800000.0),/* South*/

            new UPS_Constant(LETTER_Y, LETTER_J,   LETTER_Z,  LETTER_P, 800000.0, 1300000.0),/* North*/

            new UPS_Constant(LETTER_Z, LETTER_A,   LETTER_J,  LETTER_P, 2000000.0, 1300000.0)/* North*/

   		};



        #endregion



        #region Public Members





        /// <summary>
        /// Switches to the datum's ellipsoid, converts, and then always goes back to WGS84. Any
        /// datum-specific result therefore depends on this call order. It returns null if the index
        /// is invalid or the parameters cannot be read.
        /// </summary>
        public string GeodeticToMGRS(Geodetic geo, ref Datum datum, Datum_Index index) {

            string mgrs = null;

            String ellipsoid_code = "";

            if (!datum.Ellipsoid_Code(index, out ellipsoid_code)) {

                System.Console.WriteLine("Out of Index!");

                return mgrs;

            }

            // MGRS_a and MGRS_f are written directly through the out arguments, before
            // Set_MGRS_Parameters checks them.
            if (datum.Ellipsoid_Parameters(index, out MGRS_a, out MGRS_f)) {

                Set_MGRS_Parameters(MGRS_a, MGRS_f, ellipsoid_code);

                mgrs = GeodeticToMGRS(geo);

            }

            //Restore to WGS84 ellipsoid parameter.

            datum.WGS84_Parameters(out MGRS_a, out MGRS_f);

            Set_MGRS_Parameters(MGRS_a, MGRS_f, "WE");



            return mgrs;

        }



        public string GeodeticToMGRS(Geodetic geo) {

            string mgrs = null;

            ConvertGeodeticToMGRS(geo.Latitude, geo.Longitude, out mgrs);

            return mgrs;

        }



        /// <summary>
        /// This mirrors the datum overload of GeodeticToMGRS. It returns null on a bad index or a
        /// failed conversion, and it always restores WGS84 afterwards.
        /// </summary>
        public Geodetic MGRSToGeodetic(string mgrs, ref Datum datum, Datum_Index index) {

            Geodetic geo = null;

            String ellipsoid_code = "";

            if (!datum.Ellipsoid_Code(index, out ellipsoid_code)) {

                System.Console.WriteLine("Out of Index!");

                return geo;

            }

            if (datum.Ellipsoid_Parameters(index, out MGRS_a, out MGRS_f)) {

                Set_MGRS_Parameters(MGRS_a, MGRS_f, ellipsoid_code);

                geo = MGRSToGeodetic(mgrs);

            }

            //Restore to WGS84 ellipsoid parameter.

            datum.WGS84_Parameters(out MGRS_a, out MGRS_f);

            Set_MGRS_Parameters(MGRS_a, MGRS_f, "WE");



            return geo;

        }

        public Geodetic MGRSToGeodetic(string mgrs) {

            Geodetic geo = null;

            if (mgrs == null) {

                return geo;

            }

            Double lat, lon;

            bool ret = ConvertMGRSToGeodetic(mgrs, out lat, out lon);

            if (ret) {

                geo = new Geodetic(lat, lon);

            }

            return geo;

        }



        /// <summary>
        /// Input is in degrees and output is in degrees. Both outputs stay 0 whenever the return
        /// value is false.
        /// </summary>
        public bool ConvertMGRSToGeodetic(string mgrs, out Double Latitude, out Double Longitude) {

            bool ret = false;

            Latitude = 0;

            Longitude = 0;

            Double lat, lon;



            Int64 result = _Convert_MGRS_To_Geodetic(mgrs, out lat, out lon);



            if (result == MGRS_NO_ERROR) {

                ret = true;

                Latitude = HelpFunc.Radian2Degree(lat);

                Longitude = HelpFunc.Radian2Degree(lon);

            }



            return ret;

        }





        /// <summary>
        /// Latitude and longitude are in degrees. The string is always built at precision 5,
        /// meaning 1 m resolution, for example "31UDQ4825111932".
        /// </summary>
        public bool ConvertGeodeticToMGRS(Double Latitude, Double Longitude, out string mgrs) {

            bool ret = false;

            mgrs = null;



            Double lat = HelpFunc.Degree2Radian(Latitude);

            Double lon = HelpFunc.Degree2Radian(Longitude);



            int Precision = (int)MAX_PRECISION;



            Int64 result = _Convert_Geodetic_To_MGRS(lat, lon, Precision, out mgrs);



            if (result == MGRS_NO_ERROR) {

                ret = true;

            }



            return ret;

        }

        #endregion



        private Int64 Get_Latitude_Band_Min_Northing(int letter, out Double min_northing) {

            Int64 error_code = MGRS_NO_ERROR;

            min_northing = 0;



            if ((letter >= LETTER_C) && (letter <= LETTER_H))

                min_northing = Latitude_Band_Table[letter - LETTER_C].min_northing;

            else if ((letter >= LETTER_J) && (letter <= LETTER_N))

                min_northing = Latitude_Band_Table[letter - LETTER_D].min_northing;

            else if ((letter >= LETTER_P) && (letter <= LETTER_X))

                min_northing = Latitude_Band_Table[letter - LETTER_E].min_northing;

            else

                error_code |= MGRS_STRING_ERROR;



            return error_code;

        }

        /// <summary>
        /// Same index mapping as Get_Latitude_Band_Min_Northing. The bounds come back in radians.
        /// </summary>
        private Int64 Get_Latitude_Range(long letter, out Double north, out Double south) {

            Int64 error_code = MGRS_NO_ERROR;

            north = 0;

            south = 0;



            if ((letter >= LETTER_C) && (letter <= LETTER_H)) {

                north = Latitude_Band_Table[letter - LETTER_C].north * DEG_TO_RAD;

                south = Latitude_Band_Table[letter - LETTER_C].south * DEG_TO_RAD;

            }

            else if ((letter >= LETTER_J) && (letter <= LETTER_N)) {

                north = Latitude_Band_Table[letter - LETTER_D].north * DEG_TO_RAD;

                south = Latitude_Band_Table[letter - LETTER_D].south * DEG_TO_RAD;

            }

            else if ((letter >= LETTER_P) && (letter <= LETTER_X)) {

                north = Latitude_Band_Table[letter - LETTER_E].north * DEG_TO_RAD;

                south = Latitude_Band_Table[letter - LETTER_E].south * DEG_TO_RAD;

            }

            else

                error_code |= MGRS_STRING_ERROR;



            return (error_code);

        }



        /// <summary>
        /// Below 72 degrees, each band is 8 degrees wide counting up from -80. For example, 45
        /// degrees gives (45+80)/8 = 15.6, which is row 15, letter T. The 1e-12 pushes an exact
        /// boundary value up into the higher band. X is handled on its own because it is 12 degrees
        /// tall.
        /// </summary>
        private Int64 Get_Latitude_Letter(Double latitude, out int letter) {

            Double temp = 0;

            Int64 error_code = MGRS_NO_ERROR;

            letter = LETTER_A;

            Double lat_deg = latitude * RAD_TO_DEG;



            if ((lat_deg >= 72) && (lat_deg < 84.5))

                letter = LETTER_X;

            else if ((lat_deg > -80.5) && (lat_deg < 72)) {

                temp = ((latitude + (DEG_TO_RAD * 80)) / (8.0 * DEG_TO_RAD)) + 0.000000000001;

                letter = (int)Latitude_Band_Table[(int)temp].letter;

            }

            else

                error_code |= MGRS_LAT_ERROR;



            return (error_code);

        }

        /// <summary>
        /// A zone exists when one or two digits follow any leading spaces. Zero digits means the
        /// string is polar UPS. Three or more digits is an error. The input must not be null.
        /// </summary>
        private Int64 Check_Zone(string MGRS, out bool zone_exists) {

            Int32 num_digits = 0;



            Int32 i = 0;

            Int32 start = 0;

            Int32 end = 0;

            Int64 error_code = MGRS_NO_ERROR;



            zone_exists = false;



            if (i < MGRS.Length)

                while (MGRS[i] == ' ') {

                    i++;

                    if (i >= MGRS.Length)

                        break;

                }



            start = i;



            if (i < MGRS.Length)

                while (Char.IsDigit(MGRS[i])) {

                    i++;

                    if (i >= MGRS.Length)

                        break;

                }



            end = i;

            num_digits = end - start;



            if (num_digits <= 2) {

                if (num_digits > 0)

                    zone_exists = true;

                else

                    zone_exists = false;

            }

            else

                error_code |= MGRS_STRING_ERROR;



            return (error_code);

        }

        /// <summary>
        /// Math.Round uses banker's rounding, so an exact .5 goes to the even neighbour.
        /// </summary>
        private Int64 Round_MGRS(Double _value) {

            return((long)Math.Round(_value));

            

        }

        /// <summary>
        /// A zone of 0 writes two spaces where the zone would be, as UPS strings have no zone.
        /// Easting and northing are reduced modulo 100 km and truncated to Precision digits. A
        /// value that rounds up to 100 km is clamped to 99999 so it does not roll into the next
        /// square.
        /// </summary>
        private Int64 Make_MGRS_String(out string MGRS, int Zone, int[] Letters, Double Easting, Double Northing, int Precision) {

            long i, j;

            Double divisor;

            char[] alphabet = {'A','B','C','D','E','F','G','H','I','J','K','L','M',

                               'N','O','P','Q','R','S','T','U','V','W','X','Y','Z'};

            long error_code = MGRS_NO_ERROR;



            MGRS = "";



            if (Zone != 0) {

                MGRS = String.Format("{0:00}", Zone);

                i = MGRS.Length;

            }

            else {

                MGRS = "  ";

                i = 0;

            }

            for (j = 0; j < MGRS_LETTERS; j++) {

                MGRS += alphabet[Letters[j]];

                i++;

            }

            divisor = System.Math.Pow(10.0, 5 - Precision);



            // For example, 448251.3 becomes 48251.3, which at precision 5 prints as "48251".
            Easting = ((Easting) % (ONEHT));

            if (Easting >= (ONEHT - 0.5))

                Easting = (ONEHT - 1.0);

            j = (long)(Easting / divisor);

            MGRS += string.Format("{0:" + new string('0', Precision) + "}", j);

            Northing = ((Northing) % (ONEHT));

            if (Northing >= (ONEHT - 0.5))

                Northing = (ONEHT - 1.0);

            j = (long)(Northing / divisor);



            MGRS += string.Format("{0:" + new string('0', Precision) + "}", j);

            return (error_code);

        }



        private Int64 Break_MGRS_String(string MGRS, out int Zone, out int[] Letters, out Double Easting, out Double Northing, out int Precision) {

            int i, num_digits;

            int start;

            int end;

            Int64 error_code;



            Zone = 0;

            Letters = null;

            Easting = 0;

            Northing = 0;

            Precision = 0;

            start = 0;

            end = 0;

            error_code = MGRS_NO_ERROR;





            if (start < MGRS.Length)

                while (MGRS[start] == ' ') {

                    start++;

                    if (start >= MGRS.Length)

                        break;

                }



            end = start;

            if (start < MGRS.Length)

                while (Char.IsDigit(MGRS[end])) {

                    end++;

                    if (end >= MGRS.Length)

                        break;

                }



            num_digits = end - start;



            if (num_digits <= 2) {

                if (num_digits > 0) {

                    string str = MGRS.Substring(start, num_digits);

                    Zone = int.Parse(str);

                    if ((Zone < 1) || (Zone > 60))

                        error_code |= MGRS_STRING_ERROR;

                }

                else

                    Zone = 0;

            }

            else

                error_code |= MGRS_STRING_ERROR;



            start = end;

            if (start < MGRS.Length)

                while (Char.IsLetter(MGRS[end])) {

                    end++;

                    if (end >= MGRS.Length)

                        break;

                }



            num_digits = end - start;



            if (num_digits == MGRS_LETTERS) {

                Letters = new int[MGRS_LETTERS];

                Letters[0] = (Char.ToUpper(MGRS[start + 0]) - 'A');

                if ((Letters[0] == LETTER_I) || (Letters[0] == LETTER_O))

                    error_code |= MGRS_STRING_ERROR;



                Letters[1] = (Char.ToUpper(MGRS[start + 1]) - 'A');

                if ((Letters[1] == LETTER_I) || (Letters[1] == LETTER_O))

                    error_code |= MGRS_STRING_ERROR;



                Letters[2] = (Char.ToUpper(MGRS[start + 2]) - 'A');

                if ((Letters[2] == LETTER_I) || (Letters[2] == LETTER_O))

                    error_code |= MGRS_STRING_ERROR;

            }

            else

                error_code |= MGRS_STRING_ERROR;





            // The loop checks the bound only after advancing, so a string that ends right after
            // the letters would read past its end here.
            start = end;



            if (start < MGRS.Length)

                while (Char.IsDigit(MGRS[end])) {

                    end++;

                    if (end == MGRS.Length)

                        break;

                }





            num_digits = end - start;

            //at most 10 digits, evenly split between easting and northing

            if ((num_digits <= LETTER_K) && (num_digits % 2 == 0)) {

                Int32 n = num_digits / 2;

                Precision = n;



                if (n > 0) {

                    string easting_digits = MGRS.Substring(start, n);

                    long east = int.Parse(easting_digits);

                    string northing_digits = MGRS.Substring(start + n, n);

                    long north = int.Parse(northing_digits);

                    /* compute Easting & Northing */

                    Double multiplier = System.Math.Pow(10.0, 5 - n);

                    Easting = east * multiplier;

                    Northing = north * multiplier;

                }

                else {

                    Easting = 0;

                    Northing = 0;

                }

            }

            else {

                error_code |= MGRS_STRING_ERROR;

            }



            return error_code;

        }



        /// <summary>
        /// The zone cycles through six column-letter sets of 8 letters each. Zones 1 and 4 use A-H,
        /// 2 and 5 use J-R, and 3 and 6 use S-Z. Even sets offset the row letters, by 1,500,000 m
        /// on most ellipsoids or by 500,000 versus 1,000,000 m on the listed older ones.
        /// </summary>
        private void Get_Grid_Values(int zone, out int ltr2_low_value, out int ltr2_high_value, out Double false_northing) {

            /* ltr2_low_value and ltr2_high_value are the range of the 2nd letter of the square based on zone,
      and false_northing is the value of northing minus 1,000,000 meters at equator based on the ellipsoid*/



            ltr2_low_value = 0;

            ltr2_high_value = 0;

            false_northing = 0;



            long set_number = zone % 6; /* set_number is used to determine */

            if (set_number == 0)

                set_number = 6;



            // true selects the standard offsets and false selects the Clarke and Bessel
            // alternates.
            bool override_false_northing = false;

            if ((MGRS_Ellipsoid_Code == CLARKE_1866) || (MGRS_Ellipsoid_Code == CLARKE_1880) || (MGRS_Ellipsoid_Code == BESSEL_1841) || (MGRS_Ellipsoid_Code == BESSEL_1841_NAMIBIA))

                /* ***** Clarke 1866 or Clarke 1880 Ellipsoid ********/

                /* ***** or Bessel 1841 Namibia Ellipsoid ************/

                override_false_northing = false;

            else

                /* ***** Some other Ellipsoid ************************/

                override_false_northing = true;



            if ((set_number == 1) || (set_number == 4)) {

                ltr2_low_value = LETTER_A;

                ltr2_high_value = LETTER_H;

            }

            else if ((set_number == 2) || (set_number == 5)) {

                ltr2_low_value = LETTER_J;

                ltr2_high_value = LETTER_R;

            }

            else if ((set_number == 3) || (set_number == 6)) {

                ltr2_low_value = LETTER_S;

                ltr2_high_value = LETTER_Z;

            }



            if (override_false_northing) {

                /* ***** Some other Ellipsoid ************************/

                if ((set_number % 2) == 0)

                    false_northing = 1500000.0;

                else

                    false_northing = 0.0;

            }

            else {

                /* ***** Clarke 1866 or Clarke 1880 Ellipsoid ********/

                /* ***** or Bessel 1841 Namibia Ellipsoid ************/

                if ((set_number % 2) == 0)

                    false_northing = 500000.0;

                else

                    false_northing = 1000000.0;

            }

        }



        /// <summary>

        /// Set Military Grid Reference System (MGRS) parameters:

        /// 1. Semi-Major axis of Ellipsoid

        /// 2. Flattening of Ellipsoid

        /// </summary>

        /// <param name="a">Semi-Major axis of Ellipsoid</param>

        /// <param name="f">Flattening of Ellipsoid</param>

        /// <param name="Ellipsoid_Code">Ellipsoid code</param>

        /// <returns>MGRS_NO_ERROR, MGRS_A_ERROR, MGRS_INV_F_ERROR</returns>

        public Int64 Set_MGRS_Parameters(Double a, Double f, string Ellipsoid_Code) {

            // If f is 0, inv_f becomes infinity, which fails the range check. In that case nothing
            // is changed.
            Double inv_f = 1 / f;

            Int64 Error_Code = MGRS_NO_ERROR;



            if (a <= 0.0) // Semi-Major axis must be greater than zero

                Error_Code |= MGRS_A_ERROR;



            if ((inv_f < 250) || (inv_f > 350)) // Inverse flattening must be between 250 and 350 

                Error_Code |= MGRS_INV_F_ERROR;





            if (Error_Code == MGRS_NO_ERROR) {/* no errors */

                MGRS_a = a;

                MGRS_f = f;

                MGRS_recpf = inv_f;

                MGRS_Ellipsoid_Code = Ellipsoid_Code;

            }

            return (Error_Code);

        }



        private void Get_MGRS_Parameters(out Double a, out Double f, out string Ellipsoid_Code) {

            /*

             * The function Get_MGRS_Parameters returns the current ellipsoid

             * parameters.

             *

             *   a                : Semi-major axis of ellipsoid, in meters    (output)

             *   f                : Flattening of ellipsoid					 (output)

             *   Ellipsoid_Code   : Ellipsoid code                             (output)

             */



            a = MGRS_a;

            f = MGRS_f;

            Ellipsoid_Code = MGRS_Ellipsoid_Code;

        }



        /// <summary>

        /// This function converts geodetic coordinates to an Military Grid Reference System (MGRS) coordinate string,

        ///according to the current ellipsoid parameters.  If any errors occur, the error code(s) 

        ///are returned by the function, otherwise MGRS_NO_ERROR is returned

        /// </summary>

        /// <param name="Latitude">(input) Latitude (radians)</param>

        /// <param name="Longitude">(input) Longitude (radians)</param>

        /// <param name="Precision">(input) Precision level of MGRS string</param>

        /// <param name="MGRS">(output) MGRS coordinate string</param>

        /// <returns>MGRS_NO_ERROR, MGRS_LAT_ERROR, MGRS_LON_ERROR, MGRS_PRECISION_ERROR</returns>

        internal Int64 _Convert_Geodetic_To_MGRS(Double Latitude,

                                                 Double Longitude,

                                                 Int32 Precision,

                                                 out string MGRS) {

            int Zone;

            char Hemisphere;

            Double Easting;

            Double Northing;



            Int64 error_code = MGRS_NO_ERROR;

            MGRS = null;



            if ((Latitude < -(PI_OVER_2)) || (Latitude > PI_OVER_2)) /* Latitude out of range */

                error_code |= MGRS_LAT_ERROR;



            // Longitude is accepted from -pi up to 2*pi.
            if ((Longitude < -(PI)) || (Longitude > (2 * PI))) /* Longitude out of range */

                error_code |= MGRS_LON_ERROR;



            if ((Precision < 0) || (Precision > MAX_PRECISION))

                error_code |= MGRS_PRECISION_ERROR;



            if (error_code == MGRS_NO_ERROR) {

                // Outside -80 to 84 degrees, the conversion goes through UPS.
                if ((Latitude < MIN_UTM_LAT) || (Latitude > MAX_UTM_LAT)) /* Latitude out of UTM range => use UPS projection */

                {

                    /* convert to UPS */

                    UniversalPolarStereographicProj Ups = new UniversalPolarStereographicProj();

                    // Each call builds a fresh projector on the current ellipsoid.
                    Ups.Set_UniversalPolarStereographic_Parameters (MGRS_a,MGRS_f);

                    error_code |= Ups._Convert_Geodetic_To_UniversalPolarStereographic(Latitude, Longitude, out Hemisphere, out Easting, out Northing);



                    /* convert UPS to MGRS */

                    error_code |= _Convert_UPS_To_MGRS(Hemisphere, Easting, Northing, Precision, out MGRS);

                }

                else {

                    /* convert to UTM */

                    UTMProj Utm = new UTMProj();

                    Utm._Set_UTM_Parameters (MGRS_a,MGRS_f,0);  /* standard UTM (zone override = 0) */



                    error_code |= Utm._Convert_Geodetic_To_UTM(Latitude, Longitude, out Zone, out Hemisphere, out Easting, out Northing);



                    /* convert UTM to MGRS */

                    error_code |= _UTM_To_MGRS(Zone, Latitude, Easting, Northing, Precision, out MGRS);

                }

            }



            return (error_code);

        }







        /// <summary>

        /// This function converts an MGRS coordinate string to geodetic coordinates (latitude

        /// and longitude), according to the current ellipsoid parameters.  If any errors occur, 

        /// the error code(s) are returned by the function, otherwise MGRS_NO_ERROR is returned.

        /// </summary>

        /// <param name="MGRS">(input) MGRS coordinate string</param>

        /// <param name="Latitude">(output) Latitude (radians)</param>

        /// <param name="Longitude">(output) Longitude (radians)</param>

        /// <returns>MGRS_NO_ERROR, MGRS_LAT_ERROR, MGRS_LON_ERROR, MGRS_STRING_ERROR</returns>

        internal Int64 _Convert_MGRS_To_Geodetic(string MGRS,

                                      out Double Latitude,

                                      out Double Longitude) {

            Int32 Zone;

            char Hemisphere;

            Double Easting;

            Double Northing;

            Int64 error_code = MGRS_NO_ERROR;

            Latitude = 0;

            Longitude = 0;



            bool zone_exists;



            // The zone digits alone decide between the UTM path and the UPS path.
            error_code |= Check_Zone(MGRS, out zone_exists);



            if (error_code == MGRS_NO_ERROR) {



                if (zone_exists) {/* UTM */



                    // Errors are OR-ed together, so the conversion still runs after a string
                    // error. The output is only meaningful when the result is MGRS_NO_ERROR.
                    error_code |= _Convert_MGRS_To_UTM(MGRS, out Zone, out Hemisphere, out Easting, out Northing);

                    UTMProj Utm = new UTMProj();

                    Utm._Set_UTM_Parameters(MGRS_a, MGRS_f, 0);

                    /* Utm Set so that Std UTM */                    

                    error_code |= Utm._Convert_UTM_To_Geodetic(Zone, Hemisphere, Easting, Northing, out Latitude, out Longitude);

                    

                }

                else {/* UPS */



                    error_code |= _Convert_MGRS_To_UPS(MGRS, out Hemisphere, out Easting, out Northing);

                    UniversalPolarStereographicProj Ups = new UniversalPolarStereographicProj();

                    Ups.Set_UniversalPolarStereographic_Parameters (MGRS_a , MGRS_f);



                    error_code |= Ups._Convert_UniversalPolarStereographic_To_Geodetic(Hemisphere, Easting, Northing, out Latitude, out Longitude);

            

                }

            }



            return (error_code);

        }







        /// <summary>

        /// This function converts UTM coordinates to a Military Grid Reference System (MGRS)

        /// coordinate string, according to the current ellipsoid parameters.  If any errors

        /// occur, the error code(s) are returned by the function, otherwise MGRS_NO_ERROR

        /// is returned.

        /// </summary>

        /// <param name="Zone">(input) UTM zone</param>

        /// <param name="Hemisphere">(input) N for northern hemisphere, S for southern hemisphere.(char)</param>

        /// <param name="Easting">(input) Easting/X in meters</param>

        /// <param name="Northing">(input) Northing/Y in meters</param>

        /// <param name="Precision">(input) Precision level of MGRS string</param>

        /// <param name="MGRS">(output) MGRS coordinate string</param>

        /// <returns>MGRS_NO_ERROR, MGRS_ZONE_ERROR, MGRS_HEMISPHERE_ERROR, MGRS_EASTING_ERROR, MGRS_NORTHING_ERROR</returns>

        internal Int64 _Convert_UTM_To_MGRS(Int32 Zone,

                                    Char Hemisphere,

                                    Double Easting,

                                    Double Northing,

                                    Int32 Precision,

                                    out string MGRS) {

            Double Latitude;

            Double Longitude;

            Int64 error_code = MGRS_NO_ERROR;



            MGRS = null;



            if ((Zone < 1) || (Zone > 60)) /* UTM zone out of range */

                error_code |= MGRS_ZONE_ERROR;



            if ((Hemisphere != 'S') && (Hemisphere != 'N')) /* invalid hemisphere */

                error_code |= MGRS_HEMISPHERE_ERROR;



            if ((Easting < MIN_EASTING) || (Easting > MAX_EASTING)) /* Easting out of range */

                error_code |= MGRS_EASTING_ERROR;



            if ((Northing < MIN_NORTHING) || (Northing > MAX_NORTHING)) /* Northing out of range */

                error_code |= MGRS_NORTHING_ERROR;



            if ((Precision < 0) || (Precision > MAX_PRECISION))

                error_code |= MGRS_PRECISION_ERROR;



            if (error_code == MGRS_NO_ERROR) {

                UTMProj Utm = new UTMProj();

                Utm._Set_UTM_Parameters(MGRS_a, MGRS_f, 0);

                Utm._Convert_UTM_To_Geodetic(Zone, Hemisphere, Easting, Northing, out Latitude, out Longitude);

                /* check for special cases for UTM */

                if ((Zone == 31) && (Latitude >= (56.0 * DEG_TO_RAD)) && (Latitude < (64.0 * DEG_TO_RAD))

                    && (Longitude >= (3.0 * DEG_TO_RAD))) {

                    Utm._Set_UTM_Parameters(MGRS_a, MGRS_f, 32);

                    Utm._Convert_Geodetic_To_UTM(Latitude, Longitude, out Zone, out Hemisphere, out Easting, out Northing);

                }

                // This assignment replaces the earlier result rather than OR-ing into it.
                error_code = _UTM_To_MGRS(Zone, Latitude, Easting, Northing, Precision, out MGRS);

            }

            return (error_code);

        }



        internal Int64 _UTM_To_MGRS(Int32 Zone, Double Latitude, Double Easting, Double Northing,

                                      Int32 Precision, out string MGRS) {

            Double false_northing;

            int ltr2_low_value, ltr2_high_value;



            int[] Letters = new int[MGRS_LETTERS]; ;

            Double divisor;

            Double dummy;

            Int64 error_code = MGRS_NO_ERROR;



            MGRS = null;

            // Rounds to the grid unit of the requested precision. For example, precision 3 gives a
            // divisor of 100, so 448251 becomes 448300.
            divisor = System.Math.Pow(10.0, 5 - Precision);

            /* round Easting § Northing to nearest meter*/

            Easting = (Round_MGRS(Easting / divisor)) * divisor;

            Northing = (Round_MGRS(Northing / divisor)) * divisor;



            Get_Grid_Values(Zone, out ltr2_low_value, out ltr2_high_value, out false_northing);



            /* get the row letter*/

            error_code = Get_Latitude_Letter(Latitude, out Letters[0]);



            if (error_code == MGRS_NO_ERROR) {

                /* round northing down to nearest 100,000

                ** find residual northing

                ** use it to look up square block letter in latitude band

                **  and find the second letter

                **   (use false northing for table lookup when southern hemisphere)*/



                dummy = Northing;

                // An exactly 10,000,000 m northing would otherwise wrap to row 0.
                if (dummy == MAX_NORTHING)

                    dummy -= 1;

                // Row letters repeat every 2,000,000 m. Only the residue is used, after shifting
                // by the set's false northing.
                for (; dummy >= TWOMIL; dummy -= TWOMIL) { }



                /* use it to look up square block letter in latitude band
                 use it to find second letter of 100,000M Square */

                dummy -= false_northing;



                if (dummy < 0.0)

                    dummy += TWOMIL;



                Letters[2] = (int)(dummy / ONEHT);//third letter(right)



                /* shift letters up by one if greater than or equal to LETTER_I*/



                if (Letters[2] > LETTER_H)

                    Letters[2] += 1;



                /* shift letters up by one if greater than or equal to LETTER_O*/

                if (Letters[2] > LETTER_N)

                    Letters[2] += 1;





                dummy = Easting;



                /***** This is here to accommodate the special
       case 31VVU which is due east of the tip of Norway******/

                if (((Letters[0] == LETTER_V) && (Zone == 31)) && (dummy == 500000.0))

                    dummy = dummy - 1.0;



                /* use it to look up first letter of 100,000M Square*/

                Letters[1] = ltr2_low_value + ((int)(dummy / ONEHT) - 1);

                if ((ltr2_low_value == LETTER_J) && (Letters[1] > LETTER_N))

                    Letters[1] = Letters[1] + 1;



                Make_MGRS_String(out MGRS, Zone, Letters, Easting, Northing, Precision);

            }

            return (error_code);

        }





        /// <summary>

        /// This function converts a Military Grid Reference System (MGRS) coordinate string

        /// to UTM coordinates, according to the current ellipsoid parameters.  If any errors

        /// occur, the error code(s) are returned by the function, otherwise MGRS_NO_ERROR

        /// is returned.

        /// </summary>

        /// <param name="MGRS">(input) MGRS coordinate string</param>

        /// <param name="Zone">(output) UTM zone</param>

        /// <param name="Hemisphere">N for northern hemisphere, S for southern hemisphere.(char)</param>

        /// <param name="Easting">(output) Easting/X in meters</param>

        /// <param name="Northing">(output) Northing/Y in meters</param>

        /// <returns>MGRS_NO_ERROR, MGRS_STRING_ERROR</returns>

        internal Int64 _Convert_MGRS_To_UTM(String MGRS,

                                      out Int32 Zone,

                                      out Char Hemisphere,

                                      out Double Easting,

                                      out Double Northing) {



            Double false_northing;

            int ltr2_low_value, ltr2_high_value;

            Double latitude = 0;

            Double min_northing;

            Double northing = 0;

            Double grid_easting = 0;

            Double upper_lat_limit = 0;

            Double lower_lat_limit = 0;

            Double divisor = 1.0;



            int[] Letters = new int[MGRS_LETTERS];

            int Precision;



            Int64 error_code = MGRS_NO_ERROR;



            Hemisphere = 'N';



            /*split the MGRS string into its parts*/

            error_code = Break_MGRS_String(MGRS, out Zone, out Letters, out Easting, out Northing, out Precision);



            // A missing zone counts as a string error here, because polar strings are not valid
            // UTM.
            if (Zone == 0) /* no zone */

                error_code |= MGRS_STRING_ERROR;

            else if (error_code == MGRS_NO_ERROR) {





                /*****exception for special zone cases (31,32,34,36)********/

                if (Letters[0] == LETTER_X) {

                    // Band X has no zones 32, 34 or 36.
                    if (Zone == 32 || Zone == 34 || Zone == 36) {

                        error_code |= MGRS_STRING_ERROR;

                        return (error_code);

                    }

                }

                // Bands C-M are south of the equator, and N-X are north.
                if (Letters[0] < LETTER_N)

                    Hemisphere = 'S';

                else

                    Hemisphere = 'N';



                Get_Grid_Values(Zone, out ltr2_low_value, out ltr2_high_value, out false_northing);



                if ((Letters[1] < ltr2_low_value) || (Letters[1] > ltr2_high_value) ||

                    (Letters[2] > LETTER_V))

                    error_code |= MGRS_STRING_ERROR;

                else if (error_code == MGRS_NO_ERROR) {

                    northing = (Letters[2] * ONEHT) + false_northing;

                    grid_easting = ((Letters[1] - ltr2_low_value + 1) * ONEHT);

                    if ((ltr2_low_value == LETTER_J) && (Letters[1] > LETTER_O))

                        grid_easting = grid_easting - ONEHT;



                    if (Letters[2] > LETTER_O)

                        northing = northing - ONEHT;



                    if (Letters[2] > LETTER_I)

                        northing = northing - ONEHT;



                    if (northing >= TWOMIL)

                        northing = northing - TWOMIL;



                    /* get latitude band letter */

                    error_code = Get_Latitude_Band_Min_Northing(Letters[0], out min_northing);



                    if (error_code == MGRS_NO_ERROR) {



                        // The band's lowest northing modulo 2,000,000 fixes which 2,000,000 m
                        // cycle the row belongs to. For example, band T has min 4,400,000, giving
                        // a residue of 400,000. A row residue of 300,000 is below that, so it
                        // wraps to 2,300,000, and the full northing is 4,400,000 + 1,900,000 =
                        // 6,300,000.
                        latitude = min_northing;

                        /* northing of beginning of band */



                        while (latitude >= TWOMIL)

                            latitude = latitude - TWOMIL;

                        /* latitude = northing at beginning of latitude band modulo 2,000,000 */



                        northing = northing - latitude;

                        /* northing = Northing within a 2,000,000 meter square */

                        if (northing < 0.0)

                            northing = northing + TWOMIL;

                        northing = min_northing + northing;

                        /* northing = Northing within the latitude band */

                        /* whole northing value in meters */



                        Easting = grid_easting + Easting;

                        Northing = northing + Northing;

                        UTMProj uu = new UTMProj();

                        error_code = uu._Set_UTM_Parameters(MGRS_a, MGRS_f, Zone);

                        if (error_code == MGRS_NO_ERROR) {

                            // The longitude result is discarded into northing. Only the latitude
                            // is used, for the band check that follows.
                            error_code = uu._Convert_UTM_To_Geodetic(Zone, Hemisphere, Easting, Northing, out latitude, out northing);

                        }



                        if (error_code == MGRS_NO_ERROR) {

                            divisor = Math.Pow(10.0, Precision);

                            error_code = Get_Latitude_Range(Letters[0], out upper_lat_limit, out lower_lat_limit);



                            if (error_code == MGRS_NO_ERROR) {

                                /* For constrained test,  allow MGRS precision derived rounding error to exceed latitude band */

                                if ((lower_lat_limit - DEG_TO_RAD / divisor > latitude)

                                    || (latitude > upper_lat_limit + DEG_TO_RAD / divisor)) {

                                    error_code |= MGRS_LAT_ERROR;

                                }

                            }

                        }

                    }

                }



            }

            return (error_code);

        }



        /// <summary>

        /// This function converts UPS coordinates to an Military Grid Reference System (MGRS) coordinate string,	 

        /// according to the current ellipsoid parameters.  If no errors occur, MGRS_NO_ERROR is returned.

        /// Otherwise, the error code(s) returned by the function are:

        /// MGRS_HEMISPHERE_ERROR, MGRS_EASTING_ERROR, MGRS_NORTHING_ERROR, and/or MGRS_PRECISION_ERROR.

        /// </summary>

        /// <param name="Hemisphere">(input) N for northern hemisphere, S for southern hemisphere.(char)</param>

        /// <param name="Easting">(input) Easting/X in meters</param>

        /// <param name="Northing">(input) Northing/Y in meters</param>

        /// <param name="Precision">(input) Precision level of MGRS string</param>

        /// <param name="MGRS">(output) MGRS coordinate string</param>

        /// <returns>MGRS_NO_ERROR, MGRS_HEMISPHERE_ERROR, MGRS_EASTING_ERROR, MGRS_NORTHING_ERROR, MGRS_PRECISION_ERROR</returns>

        internal Int64 _Convert_UPS_To_MGRS(Char Hemisphere, Double Easting, Double Northing, Int32 Precision, out string MGRS) {

            /*

             * The function _Convert_UPS_To_MGRS converts UPS (hemisphere, easting, and 

             * northing) coordinates to an MGRS coordinate string, according 

	    * to the current ellipsoid parameters.  If any errors occur, the 

             * error code(s) are returned by the function, otherwise MGRS_NO_ERROR is returned.

             *

             *    Hemisphere            : Hemisphere either 'N' or 'S'  (input)

             *    Easting               : Easting/X in meters           (input)

             *    Northing              : Northing/Y in meters          (input)

             *    Precision             : Precision level of MGRS string(input)

             *    MGRS                  : MGRS coordinate string        (output)

             */

            Double divisor;

            Double dummy;



            Double false_easting;/*easting of false origin, sec*/

            Double false_northing;/*northing of false origin*/

            int i;

            int[] Letters = new int[MGRS_LETTERS];

            int pole;				/* index of the north pole entry in the UPS constant table */

            Int64 error_code = MGRS_NO_ERROR;

            MGRS = null;



            switch (Hemisphere) {

                case 'N':

                    break;

                case 'S':

                    break;

                default:

                    error_code |= MGRS_HEMISPHERE_ERROR;

                    break;

            }



            if ((Easting < MIN_EAST_NORTH) || (Easting > MAX_EAST_NORTH)) /* easting out of range */

                error_code |= MGRS_EASTING_ERROR;



            if ((Northing < MIN_EAST_NORTH) || (Northing > MAX_EAST_NORTH)) /* northing out of range */

                error_code |= MGRS_NORTHING_ERROR;



            if ((Precision < 0) || (Precision > MAX_PRECISION))/* precision out of range */

                error_code |= MGRS_PRECISION_ERROR;



            if (error_code == MGRS_NO_ERROR) {

                divisor = System.Math.Pow(10.0, 5 - Precision);

                /* round UPS Easting § Northing to nearest meter*/

                Easting = (Round_MGRS(Easting / divisor)) * divisor;

                Northing = (Round_MGRS(Northing / divisor)) * divisor;

                // The east half, from 2,000,000 m, is Z in the north and B in the south. The west
                // half is Y or A.
                if (Hemisphere == 'N') {

                    if (Easting >= TWOMIL)

                        Letters[0] = LETTER_Z;

                    else

                        Letters[0] = LETTER_Y;

                    // Y and Z sit at rows 2 and 3 of the UPS table, which is why LETTER_W is
                    // subtracted.
                    pole = Letters[0] - LETTER_W;

                    i = UPS_Constant_Table[pole].ltr2_low_value;

                    false_easting = UPS_Constant_Table[pole].false_easting;

                    false_northing = UPS_Constant_Table[pole].false_northing;

                }

                else {/* Hemisphere is s*/

                    if (Easting >= TWOMIL)

                        Letters[0] = LETTER_B;

                    else

                        Letters[0] = LETTER_A;

                    i = UPS_Constant_Table[Letters[0]].ltr2_low_value;

                    false_easting = UPS_Constant_Table[Letters[0]].false_easting;

                    false_northing = UPS_Constant_Table[Letters[0]].false_northing;

                }



                dummy = Northing;

                dummy -= false_northing;



                Letters[2] = (int)(dummy / ONEHT);

                if (Letters[2] > LETTER_H) Letters[2]++;

                if (Letters[2] > LETTER_N) Letters[2]++;



                dummy = Easting;

                dummy -= false_easting;



                Letters[1] = i + ((int)(dummy / ONEHT));



                if (Easting < TWOMIL) {

                    if (Letters[1] > LETTER_L)

                        Letters[1] += 3;



                    if (Letters[1] > LETTER_U)

                        Letters[1] += 2;

                }

                else {

                    if (Letters[1] > LETTER_C)

                        Letters[1] += 2;



                    if (Letters[1] > LETTER_H)

                        Letters[1] += 1;



                    if (Letters[1] > LETTER_L)

                        Letters[1] += 3;

                }



                Make_MGRS_String(out MGRS, 0, Letters, Easting, Northing, Precision);

            }



            return (error_code);

        }





        /// <summary>

        /// This function converts a Military Grid Reference System (MGRS) coordinate string to UPS coordinates,

        /// according to the current ellipsoid parameters.  If any errors occur, the error code(s) 

        /// are returned by the function, otherwise MGRS_NO_ERROR is returned.

        /// </summary>

        /// <param name="MGRS">(input) MGRS coordinate string</param>

        /// <param name="Hemisphere">(output) N for northern hemisphere, S for southern hemisphere.(char)</param>

        /// <param name="Easting">(output) Easting/X in meters</param>

        /// <param name="Northing">(output) Northing/Y in meters</param>

        /// <returns>MGRS_NO_ERROR, MGRS_STRING_ERROR</returns>

        internal Int64 _Convert_MGRS_To_UPS(String MGRS,

                                      out Char Hemisphere,

                                      out Double Easting,

                                      out Double Northing) {

            /*

             * The function _Convert_MGRS_To_UPS converts an MGRS coordinate string

             * 	to UPS (hemisphere, easting, and northing) coordinates according to

             *	the current ellipsoid parameters.  If any errors occur, the error code(s) are

             * 	returned by the function, otherwise MGRS_NO_ERROR is returned.

             *

             *  MGRS                  : MGRS coordinate string           (input)

             *  Hemisphere            : N or S for polar areas           (output)

             *  Easting               : Easting (X) in meters            (output)

             *  Northing              : Northing (Y) in meters           (output)

             */

            double false_easting;

            double false_northing;

            double grid_easting = 0;

            double grid_northing = 0;

            int pole;

            int ltr2_low_value;

            int ltr2_high_value;

            int ltr3_high_value;

            int[] Letters = new int[MGRS_LETTERS];

            int Precision;

            int temp_Zone;



            Int64 error_code = MGRS_NO_ERROR;



            Hemisphere = 'N';



            /*split the MGRS string into its parts*/

            error_code = Break_MGRS_String(MGRS, out temp_Zone, out Letters, out Easting, out Northing, out Precision);



            // A UPS string must not carry a zone.
            if (temp_Zone != 0) /* Non-polar zone */

                error_code |= MGRS_STRING_ERROR;

            else if ((error_code == MGRS_NO_ERROR) && (Letters[0] != LETTER_A) && (Letters[0] != LETTER_B)
                     && (Letters[0] != LETTER_Y) && (Letters[0] != LETTER_Z))

                error_code |= MGRS_STRING_ERROR;

            else if (error_code == MGRS_NO_ERROR) { /*Polar Zone*/

                if (Letters[0] >= LETTER_Y) {

                    Hemisphere = 'N';

                    pole = Letters[0] - LETTER_W;

                    ltr2_low_value = UPS_Constant_Table[pole].ltr2_low_value;

                    ltr2_high_value = UPS_Constant_Table[pole].ltr2_high_value;

                    ltr3_high_value = UPS_Constant_Table[pole].ltr3_high_value;

                    false_easting = UPS_Constant_Table[pole].false_easting;

                    false_northing = UPS_Constant_Table[pole].false_northing;

                }

                else {

                    Hemisphere = 'S';

                    ltr2_low_value = UPS_Constant_Table[Letters[0]].ltr2_low_value;

                    ltr2_high_value = UPS_Constant_Table[Letters[0]].ltr2_high_value;

                    ltr3_high_value = UPS_Constant_Table[Letters[0]].ltr3_high_value;

                    false_easting = UPS_Constant_Table[Letters[0]].false_easting;

                    false_northing = UPS_Constant_Table[Letters[0]].false_northing;

                }



                // The unused column letters are rejected here, matching the gaps the encoder
                // skips.
                if ((Letters[1] < ltr2_low_value) || (Letters[1] > ltr2_high_value)

                    || (Letters[1] == LETTER_D) || (Letters[1] == LETTER_E)

                    || (Letters[1] == LETTER_M) || (Letters[1] == LETTER_N)

                    || (Letters[1] == LETTER_V) || (Letters[1] == LETTER_W)

                    || (Letters[2] > ltr3_high_value)) {

                    error_code = MGRS_STRING_ERROR;

                }



                if (error_code == MGRS_NO_ERROR) {



                    grid_northing = Letters[2] * ONEHT + false_northing;

                    if (Letters[2] > LETTER_I)

                        grid_northing = grid_northing - ONEHT;



                    if (Letters[2] > LETTER_O)

                        grid_northing = grid_northing - ONEHT;



                    // This reverses the encoder's letter gaps: 300 km for the three letters after
                    // L, 200 km for two, and 100 km for I.
                    grid_easting = (Letters[1] - ltr2_low_value) * ONEHT + false_easting;



                    if (ltr2_low_value != LETTER_A) {

                        if (Letters[1] > LETTER_L)

                            grid_easting = grid_easting - 300000.0;



                        if (Letters[1] > LETTER_U)

                            grid_easting = grid_easting - 200000.0;

                    }

                    else {

                        if (Letters[1] > LETTER_C)

                            grid_easting = grid_easting - 200000.0;



                        if (Letters[1] > LETTER_I)

                            grid_easting = grid_easting - ONEHT;



                        if (Letters[1] > LETTER_L)

                            grid_easting = grid_easting - 300000.0;

                    }

                    Easting = grid_easting + Easting;

                    Northing = grid_northing + Northing;



                }

            }

            return (error_code);

        }

    }

}

/*
 * Loads a table of reference ellipsoids from a text resource embedded in the assembly and answers
 * lookups against it by code or by 1-based index. The constructor runs the loader once. The loader
 * fills Ellipsoid_Table, Number_of_Ellipsoids and Ellipsoid_Initialized and caches the indices of
 * the "WE" and "WD" rows, and every getter reads that shared state. Each method returns a mask of
 * ELLIPSE_* bits, where zero means success. Values come back through out parameters that are first
 * reset to zero or an empty string, so callers must check the mask before using them.
 */
namespace MapSuiteProjection
{
    using System.IO;
    using System.Diagnostics;
    using System.Reflection;

    public class Ellipse
    {
        public Ellipse()
        {
            // The object is created either way, and a nonzero mask goes only to Debug output. When
            // the table failed to load, every getter returns ELLIPSE_NOT_INITIALIZED_ERROR instead
            // of values.
            if (this._Initialize_Ellipsoids() != 0L)
            {
                Debug.WriteLine("construct Ellipse fail!");
            }
        }

        #region constants
        /// <summary>
        /// Each error is a single bit so one call can report several failures by OR-ing them, e.g.
        /// 0x0004 | 0x0002 = 0x0006 after an overflowing load.
        /// </summary>
        internal const uint ELLIPSE_NO_ERROR = 0x0000;
        internal const uint ELLIPSE_FILE_OPEN_ERROR = 0x0001;
        internal const uint ELLIPSE_INITIALIZE_ERROR = 0x0002;
        internal const uint ELLIPSE_TABLE_OVERFLOW_ERROR = 0x0004;
        internal const uint ELLIPSE_NOT_INITIALIZED_ERROR = 0x0008;
        internal const uint ELLIPSE_INVALID_INDEX_ERROR = 0x0010;
        internal const uint ELLIPSE_INVALID_CODE_ERROR = 0x0020;
        internal const uint ELLIPSE_A_ERROR = 0x0040;
        internal const uint ELLIPSE_INV_F_ERROR = 0x0080;
        internal const uint ELLIPSE_IN_USE_ERROR = 0x0100;
        internal const uint ELLIPSE_NOT_USERDEF_ERROR = 0x0200;
        private const long MAX_ELLIPSOIDS = 32;
        /// <summary>
        /// Covers the two code characters plus one separator column. The parser reads
        /// ELLIPSOID_CODE_LENGTH - 1 = 2 characters but advances the column by the full 3.
        /// </summary>
        private const long ELLIPSOID_CODE_LENGTH = 3;
        private const long ELLIPSOID_NAME_LENGTH = 30;
        private const long ELLIPSOID_BUF = 90;
        private const long FILENAME_LENGTH = 128;
        private const long FALSE = 0;
        private const long TRUE = 1;
        /// <summary>
        /// One parsed resource line. The parameter getters hand out A as a and invert Recp_F to
        /// give f. B is stored but read by no method here, and User_Defined is FALSE for every
        /// loaded row.
        /// </summary>
        private struct Ellipsoid_Table_Row
        {
            internal string Name;
            internal string Code;
            internal double A;
            internal double B;
            internal double Recp_F;
            internal long User_Defined;
        };
        private const string WGS84_Ellipsoid_Code = "WE";
        private const string WGS72_Ellipsoid_Code = "WD";
        #endregion

        /// <summary>
        /// Fixed 32 slots, matching MAX_ELLIPSOIDS. Slots past Number_of_Ellipsoids keep default
        /// values with null strings.
        /// </summary>
        private Ellipsoid_Table_Row[] Ellipsoid_Table = new Ellipsoid_Table_Row[32];
        /// <summary>
        /// 1-based positions of the "WE" and "WD" rows, found once at the end of loading. The
        /// WGS84/WGS72 getters use them as row Index - 1.
        /// </summary>
        private long WGS84_Index;
        private long WGS72_Index;
        private long Number_of_Ellipsoids;
        private long Ellipsoid_Initialized;

        /// <summary>
        /// Copies the six fields one by one, because an out struct must have every field assigned
        /// before the method returns.
        /// </summary>
        private void _Assign_Ellipsoid_Row(out Ellipsoid_Table_Row destination,
                                   Ellipsoid_Table_Row source)
        {
            destination.Name = source.Name;
            destination.Code = source.Code;
            destination.A = source.A;
            destination.B = source.B;
            destination.Recp_F = source.Recp_F;
            destination.User_Defined = source.User_Defined;
        }

        /// <summary>
        /// Each line is fixed-width. The name is in columns 0-29, followed by one separator and a
        /// 2-character code at 31. Then come A (12 characters at 34), B (12 at 46) and reciprocal
        /// flattening (14 at 58). A line shorter than 72 characters makes Substring throw. Numbers
        /// are parsed with the invariant culture.
        /// </summary>
        internal long _Initialize_Ellipsoids()
        {
            long ellipsoid_count = 0;
            long Error_Code = ELLIPSE_NO_ERROR;
            StreamReader file = null;

            Assembly asm = this.GetType().Assembly;
            
            // Returns before touching any field when the resource is absent, so
            // Ellipsoid_Initialized keeps its default of 0 and the WGS indices stay 0.
            Stream mStream = asm.GetManifestResourceStream("MapSuiteCommon.Projection.Datafile.ellips.dat");
            if (mStream == null)
            {
                return ELLIPSE_FILE_OPEN_ERROR;
            }
          
            file = new StreamReader(mStream);

            while (file.Peek() != -1 && Error_Code == ELLIPSE_NO_ERROR)
            {
                string lineStr;
                int Start = 0;
                lineStr = file.ReadLine();
                // Trim strips the fixed-width padding, so names and codes are stored without
                // blanks. Codes are later compared exactly against an uppercased key, so their
                // case matters.
                Ellipsoid_Table[ellipsoid_count].Name = lineStr.Substring(Start, (int)ELLIPSOID_NAME_LENGTH).Trim();
                Start = Start + (int)ELLIPSOID_NAME_LENGTH + 1;
                Ellipsoid_Table[ellipsoid_count].Code = lineStr.Substring(Start, (int)ELLIPSOID_CODE_LENGTH - 1).Trim();
                Start = Start + (int)ELLIPSOID_CODE_LENGTH;
                Ellipsoid_Table[ellipsoid_count].A = System.Convert.ToDouble(lineStr.Substring(Start, 12).Trim(), System.Globalization.CultureInfo.InvariantCulture);
                Start = Start + 12;
                Ellipsoid_Table[ellipsoid_count].B = System.Convert.ToDouble(lineStr.Substring(Start, 12).Trim(), System.Globalization.CultureInfo.InvariantCulture);
                Start = Start + 12;
                Ellipsoid_Table[ellipsoid_count].Recp_F = System.Convert.ToDouble(lineStr.Substring(Start, 14).Trim(), System.Globalization.CultureInfo.InvariantCulture);
                Ellipsoid_Table[ellipsoid_count].User_Defined = FALSE;

                ellipsoid_count++;
                // Checked after the increment, so a resource with exactly 32 lines loads without
                // this flag.
                if (ellipsoid_count > MAX_ELLIPSOIDS)
                {
                    Error_Code = Error_Code | ELLIPSE_TABLE_OVERFLOW_ERROR;
                    break;
                }

            }//while


            file.Close();
            Number_of_Ellipsoids = ellipsoid_count;

            // Any loading error also resets the count to 0, so later lookups see an empty table
            // rather than a half-filled one.
            if (Error_Code != ELLIPSE_NO_ERROR)
            {
                Ellipsoid_Initialized = FALSE;
                Number_of_Ellipsoids = 0;
            }
            else
            {
                Ellipsoid_Initialized = TRUE;
            }

            // Runs even after a failed load, where _Ellipsoid_Index reports NOT_INITIALIZED and
            // this adds ELLIPSE_INITIALIZE_ERROR. A code absent from a good table adds the same
            // flag but leaves Ellipsoid_Initialized TRUE, so index-based getters keep working.
            if (this._Ellipsoid_Index(WGS84_Ellipsoid_Code, out WGS84_Index) != 0L)
            {
                Error_Code |= ELLIPSE_INITIALIZE_ERROR;
            }

            if (this._Ellipsoid_Index(WGS72_Ellipsoid_Code, out WGS72_Index) != 0L)
            {
                Error_Code |= ELLIPSE_INITIALIZE_ERROR;
            }

            return Error_Code;
        }

        /// <summary>
        /// Count is filled even without a loaded table. It is then 0, because a failed load resets
        /// Number_of_Ellipsoids and an absent resource leaves it at its default.
        /// </summary>
        internal long _Ellipsoid_Count(out long Count)
        {

            long Error_Code = ELLIPSE_NO_ERROR;

            Count = 0;

            if (Ellipsoid_Initialized != TRUE) Error_Code |= ELLIPSE_NOT_INITIALIZED_ERROR;
            Count = Number_of_Ellipsoids;

            return Error_Code;

        }

        /// <summary>
        /// Linear search over the loaded rows. The key is uppercased and compared exactly, so "we"
        /// finds a "WE" row, while a lower-case table code never matches. The result is 1-based: a
        /// match in row 0 gives Index 1, which the other getters turn back into row Index - 1.
        /// Index stays 0 on any error.
        /// </summary>
        internal long _Ellipsoid_Index(string Code,out long Index)
        {

            string Temp_Code;
            long Size = 0;
            long ellipsoid_count = 0;
            long Error_Code = ELLIPSE_NO_ERROR;

            Index = 0;

            if (Ellipsoid_Initialized == TRUE)
            {
                Temp_Code = Code.ToUpper();
                for (; ellipsoid_count < Number_of_Ellipsoids; ellipsoid_count++)
                {
                    if (Temp_Code == (Ellipsoid_Table[ellipsoid_count].Code))
                        break;
                }
                // After the loop, ellipsoid_count is either the matching row or
                // Number_of_Ellipsoids; this second comparison tells the two apart.
                if (Temp_Code != (Ellipsoid_Table[ellipsoid_count].Code))
                {
                    Error_Code |= ELLIPSE_INVALID_CODE_ERROR;
                }
                else
                {
                    Index = ellipsoid_count + 1;
                }
            }
            else
            {
                Error_Code |= ELLIPSE_NOT_INITIALIZED_ERROR;
            }

            return Error_Code;
        }

        internal long _Ellipsoid_Name(long Index, out string Name)
        {

            long Error_Code = ELLIPSE_NO_ERROR;

            Name = "";

            if (Ellipsoid_Initialized == TRUE)
            {
                // Valid indexes run from 1 to Number_of_Ellipsoids. Index 0, negatives and
                // anything past the count set ELLIPSE_INVALID_INDEX_ERROR and leave Name empty.
                if (Index < 1 || Index > Number_of_Ellipsoids)
                {
                    Error_Code |= ELLIPSE_INVALID_INDEX_ERROR;
                }
                else
                {
                    Name = Ellipsoid_Table[Index - 1].Name;
                }
            }
            else
            {
                Error_Code |= ELLIPSE_NOT_INITIALIZED_ERROR;
            }

            return Error_Code;

        }

        internal long _Ellipsoid_Code(long Index,out string Code)
        {

            long Error_Code = ELLIPSE_NO_ERROR;

            Code = "";

            if (Ellipsoid_Initialized == TRUE)
            {
                if (Index < 1 || Index > Number_of_Ellipsoids)
                {
                    Error_Code = Error_Code | ELLIPSE_INVALID_INDEX_ERROR;
                }
                else
                {
                    Code = (Ellipsoid_Table[Index - 1].Code);
                }
            }
            else
            {
                Error_Code = Error_Code | ELLIPSE_NOT_INITIALIZED_ERROR;
            }

            return Error_Code;
        }

        /// <summary>
        /// Converts the stored reciprocal to a flattening, e.g. Recp_F 300 gives f ≈ 0.0033333. A
        /// Recp_F of 0 would give f = infinity, since double division does not throw.
        /// </summary>
        internal long _Ellipsoid_Parameters(long Index,
                                            out double a,
                                            out double f)
        {
            long Error_Code = ELLIPSE_NO_ERROR;
          
            a = 0;
            f = 0;

            if (Ellipsoid_Initialized == TRUE)
            {
                if (Index < 1 || Index > Number_of_Ellipsoids)
                {
                    Error_Code = Error_Code | ELLIPSE_INVALID_INDEX_ERROR;
                }
                else
                {
                    a = (Ellipsoid_Table[Index - 1].A);
                    f = 1.0 / (Ellipsoid_Table[Index - 1].Recp_F);
                }
            }
            else
            {
                Error_Code = Error_Code | ELLIPSE_NOT_INITIALIZED_ERROR;
            }

            return Error_Code;

        }

        /// <summary>
        /// Squared eccentricity from the flattening, e2 = 2f − f². For Recp_F 300, f ≈ 0.0033333
        /// and e2 ≈ 0.0066556.
        /// </summary>
        internal long _Ellipsoid_Eccentricity2(long Index, out double e2)
        {
            double f;
            long Error_Code = ELLIPSE_NO_ERROR;

            e2 = 0;

            if (Ellipsoid_Initialized == TRUE)
            {
                if (Index < 1 || Index > Number_of_Ellipsoids)
                {
                    Error_Code = Error_Code | ELLIPSE_INVALID_INDEX_ERROR;
                }
                else
                {
                    f = 1.0 /  (Ellipsoid_Table[Index - 1].Recp_F);
                    e2 = 2.0 * f - f * f;   
                }
            }
            else
            {
                Error_Code = Error_Code | ELLIPSE_NOT_INITIALIZED_ERROR;
            }

            return Error_Code;
        }

        /// <summary>
        /// Uses the row cached as WGS84_Index during loading instead of searching by code.
        /// </summary>
        internal long _WGS84_Parameters(out double a, out double f)
        {
            long Error_Code = ELLIPSE_NO_ERROR;

            a = 0;
            f = 0;

            if (Ellipsoid_Initialized == TRUE)
            {
                a = (Ellipsoid_Table[WGS84_Index - 1].A);
                f = 1.0 / (Ellipsoid_Table[WGS84_Index - 1].Recp_F);
            }
            else
            {
                Error_Code |= ELLIPSE_NOT_INITIALIZED_ERROR;
            }

            return Error_Code;
        }

        /// <summary>
        /// Same e2 = 2f − f² as _Ellipsoid_Eccentricity2, applied to the cached WGS84 row.
        /// </summary>
        internal long _WGS84_Eccentricity2(out double e2)
        {
            long Error_Code = ELLIPSE_NO_ERROR;
            e2 = 0;

            if (Ellipsoid_Initialized == TRUE)
            {
                double temp = 1.0 / (Ellipsoid_Table[WGS84_Index - 1].Recp_F);
                e2 = 2.0 * temp - temp * temp;
            }
            else
            {
                Error_Code |= ELLIPSE_NOT_INITIALIZED_ERROR;
            }

            return Error_Code;

        }

        /// <summary>
        /// Mirror of _WGS84_Parameters for the row cached as WGS72_Index.
        /// </summary>
        internal long _WGS72_Parameters(out double a,out double f)
        {
            long Error_Code = ELLIPSE_NO_ERROR;
            a = 0;
            f = 0;

            if (Ellipsoid_Initialized == TRUE)
            {
                a = (Ellipsoid_Table[WGS72_Index - 1].A);
                f = 1.0 / (Ellipsoid_Table[WGS72_Index - 1].Recp_F);
            }
            else
            {
                Error_Code = Error_Code | ELLIPSE_NOT_INITIALIZED_ERROR;
            }
            return Error_Code;
        }

        internal long _WGS72_Eccentricity2(out double e2)
        {
            long Error_Code = ELLIPSE_NO_ERROR;
            e2 = 0;

            if (Ellipsoid_Initialized == TRUE)
            {
                double temp = 1.0 / (Ellipsoid_Table[WGS72_Index - 1].Recp_F);
                e2 = 2.0 * temp - temp * temp;
            }
            else
            {
                Error_Code = Error_Code | ELLIPSE_NOT_INITIALIZED_ERROR;
            }
            return Error_Code;
        }

    }
}

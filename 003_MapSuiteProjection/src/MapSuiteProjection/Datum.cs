namespace MapSuiteProjection
{
    /// <summary>
    /// Datums the converters can be switched to. Each stands for its reference ellipsoid only;
    /// no datum shift is applied.
    /// </summary>
    public enum Datum_Index
    {
        WGS84 = 0,
        WGS72,
        NAD27,
        NAD83,
        ED50,
        Arc1950,
        Tokyo,
        Schwarzeck
    }

    /// <summary>
    /// Hands out the ellipsoid of a datum from the embedded ellipsoid table (see Ellipse). The
    /// converters take it by ref, switch to the ellipsoid for one call and then go back to WGS 84.
    /// </summary>
    public class Datum
    {
        /// <summary>
        /// Ellipsoid codes of the table, in the order of Datum_Index.
        /// </summary>
        private static readonly string[] Datum_Ellipsoid_Codes =
            { "WE", "WD", "CC", "RF", "IN", "CD", "BR", "BN" };

        private Ellipse ellipse = new Ellipse();

        public Datum()
        { }

        /// <summary>
        /// Row (1-based) of the datum's ellipsoid in the table; false when the index is not a
        /// Datum_Index or its ellipsoid is not in the table.
        /// </summary>
        private bool _Ellipsoid_Index(Datum_Index index, out long ellipsoid_index)
        {
            ellipsoid_index = 0;
            long i = (long)index;
            if (i < 0 || i >= Datum_Ellipsoid_Codes.Length)
                return false;
            return ellipse._Ellipsoid_Index(Datum_Ellipsoid_Codes[i], out ellipsoid_index) == 0L;
        }

        public bool Ellipsoid_Code(Datum_Index index, out string code)
        {
            long ellipsoid_index;
            code = "";
            return _Ellipsoid_Index(index, out ellipsoid_index)
                && ellipse._Ellipsoid_Code(ellipsoid_index, out code) == 0L;
        }

        /// <summary>
        /// a in meters and the flattening f of the datum's ellipsoid; both stay 0 on failure.
        /// </summary>
        public bool Ellipsoid_Parameters(Datum_Index index, out double a, out double f)
        {
            long ellipsoid_index;
            a = 0;
            f = 0;
            return _Ellipsoid_Index(index, out ellipsoid_index)
                && ellipse._Ellipsoid_Parameters(ellipsoid_index, out a, out f) == 0L;
        }

        public void WGS84_Parameters(out double a, out double f)
        {
            ellipse._WGS84_Parameters(out a, out f);
        }
    }
}

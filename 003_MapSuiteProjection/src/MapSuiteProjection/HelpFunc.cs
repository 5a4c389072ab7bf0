namespace MapSuiteProjection
{
    /// <summary>
    /// Angle conversions shared by the converters: the public methods take degrees, the inner
    /// _Convert methods radians.
    /// </summary>
    public class HelpFunc
    {
        private const double PI = 3.14159265358979323;

        public static double Degree2Radian(double degree)
        {
            return degree * PI / 180.0;
        }

        public static double Radian2Degree(double radian)
        {
            return radian * 180.0 / PI;
        }
    }
}

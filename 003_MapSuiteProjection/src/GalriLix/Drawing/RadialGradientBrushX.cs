using System.Drawing;

namespace GalriLix.Drawing
{
    /// <summary>
    /// Provides brushes that use a color gradient along a radial path.
    /// </summary>    
    public class RadialGradientBrushX : GradientBrushX
    {
        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="RadialGradientBrushX"/> class with the specified points and colors.
        /// </summary>
        /// <param name="point1">Starting PointF structure that represents the center point of the radial gradient path.</param>
        /// <param name="point2">Ending PointF structure that represents the radius point of the radial gradient path.</param>
        /// <param name="color1">Color at the center of the gradient.</param>
        /// <param name="color2">Color at the boundary of the gradient.</param>
        public RadialGradientBrushX(Point point1, Point point2, Color color1, Color color2)
            : base(new PointF(point1.X, point1.Y), new PointF(point2.X, point2.Y), color1, color2)
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="RadialGradientBrushX"/> class with the specified points and colors.
        /// </summary>
        /// <param name="point1">Starting PointF structure that represents the center point of the radial gradient path.</param>
        /// <param name="point2">Ending PointF structure that represents the radius point of the radial gradient path.</param>
        /// <param name="color1">Color at the center of the gradient.</param>
        /// <param name="color2">Color at the boundary of the gradient.</param>
        public RadialGradientBrushX(PointF point1, PointF point2, Color color1, Color color2)
            : base(point1, point2, color1, color2)
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="RadialGradientBrushX"/> class with the specified points and colors.
        /// </summary>
        /// <param name="rect">A structure that specifies the bounds of the path that the gradient will be applied to.</param>
        /// <param name="color1">Color at the center of the gradient.</param>
        /// <param name="color2">Color at the boundary of the gradient.</param>
        public RadialGradientBrushX(Rectangle rect, Color color1, Color color2)
            : base(rect, color1, color2, 0)
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="RadialGradientBrushX"/> class with the specified points and colors.
        /// </summary>
        /// <param name="rect">A structure that specifies the bounds of the path that the gradient will be applied to.</param>
        /// <param name="color1">Color at the center of the gradient.</param>
        /// <param name="color2">Color at the boundary of the gradient.</param>
        /// <param name="angle">Rotation angle in degrees</param>
        public RadialGradientBrushX(Rectangle rect, Color color1, Color color2, float angle)
            : base(rect, color1, color2, angle)
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="RadialGradientBrushX"/> class with the specified points and colors.
        /// </summary>
        /// <param name="rect">A structure that specifies the bounds of the path that the gradient will be applied to.</param>
        /// <param name="color1">Color at the center of the gradient.</param>
        /// <param name="color2">Color at the boundary of the gradient.</param>
        public RadialGradientBrushX(RectangleF rect, Color color1, Color color2)
            : base(rect, color1, color2, 0)
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="RadialGradientBrushX"/> class with the specified points and colors.
        /// </summary>
        /// <param name="rect">A structure that specifies the bounds of the path that the gradient will be applied to.</param>
        /// <param name="color1">Color at the center of the gradient.</param>
        /// <param name="color2">Color at the boundary of the gradient.</param>
        /// <param name="angle">Rotation angle in degrees</param>
        public RadialGradientBrushX(RectangleF rect, Color color1, Color color2, float angle)
            : base(rect, color1, color2, angle)
        { }

        #endregion Public Constructors

        #region Protected Properties

        /// <summary>
        /// Returns Instance.GradientType = 2
        /// </summary>
        protected override int GradientType
        {
            // The base class reads this value. The Point and Rectangle constructors above only
            // convert their arguments or pass an angle of 0, so this number is the one place that
            // sets the brush apart from other GradientBrushX subclasses.
            get { return 2; }
        }

        #endregion Protected Properties

    }
}

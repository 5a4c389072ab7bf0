/*
 * Wraps a System.Drawing GraphicsPath that GraphicsX draws or fills through the internal Path
 * property. Points in the library's own PointF type go through GraphicsX.ToPoints before being
 * added. Dispose frees the native path, so a disposed path must not be drawn or added to another
 * path.
 */
using System;
using System.Drawing.Drawing2D;

namespace GalriLix.Drawing
{
    /// <summary>
    /// Connected lines and polygons drawn or filled as one by a GraphicsX.
    /// </summary>
    public sealed class GraphicsPathX : IDisposable
    {
        // Fields
        private readonly GraphicsPath path = new GraphicsPath();

        // Methods
        public void AddPolygon(PointF[] points)
        {
            this.path.AddPolygon(GraphicsX.ToPoints(points));
        }

        public void AddPath(GraphicsPathX addingPath, bool connect)
        {
            this.path.AddPath(addingPath.path, connect);
        }

        public void AddLine(PointF pt1, PointF pt2)
        {
            this.path.AddLine(pt1.X, pt1.Y, pt2.X, pt2.Y);
        }

        public void Dispose()
        {
            this.path.Dispose();
        }

        // Properties
        internal GraphicsPath Path
        {
            get { return this.path; }
        }

        public FillModeX FillMode
        {
            // FillModeX is cast straight to FillMode in both directions, so its numeric values
            // must match FillMode's.
            get { return (FillModeX)this.path.FillMode; }
            set { this.path.FillMode = (FillMode)value; }
        }
    }
}

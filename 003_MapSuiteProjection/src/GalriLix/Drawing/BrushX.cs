using System;

namespace GalriLix.Drawing
{
    /// <summary>
    /// Base of the brushes that fill shapes drawn on a GraphicsX.
    /// </summary>
    public abstract class BrushX : ICloneable, IDisposable
    {
        /// <summary>Makes the System.Drawing brush for one drawing call; the caller disposes it.</summary>
        internal abstract System.Drawing.Brush CreateBrush();

        public abstract object Clone();

        public virtual void Dispose()
        {
            // The brush holds no native resource between drawing calls.
        }
    }
}

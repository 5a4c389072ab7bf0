namespace GalriLix.Drawing
{
    // The values are those of System.Drawing.Drawing2D, so they convert by cast.

    /// <summary>The cap style at the ends of a line drawn by a PenX.</summary>
    public enum LineCapX
    {
        Flat = 0,
        Round = 2
    }

    /// <summary>How the segments of a line drawn by a PenX are joined.</summary>
    public enum LineJoinX
    {
        Miter = 0,
        Round = 2
    }

    /// <summary>How the interior of a GraphicsPathX is filled.</summary>
    public enum FillModeX
    {
        Alternate = 0,
        Winding = 1
    }
}

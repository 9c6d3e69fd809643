namespace BelviRen.Utilities.Clipper
{
    /// <summary>
    /// Each polygon passed in is either the subject or the clip operand.
    /// </summary>
    public enum PolyType { ptSubject, ptClip };

    //By far the most widely used winding rules for polygon filling are EvenOdd
    //and NonZero (GDI, GDI+, XLib, OpenGL, Cairo, AGG, Quartz, SVG, Gr32) 
    //Others rules include Positive, Negative and ABS_GTR_EQ_TWO (only in OpenGL)
    //see http://glprogramming.com/red/chapter11.html
    public enum PolyFillType { pftEvenOdd, pftNonZero, pftPositive, pftNegative };

    /// <summary>
    /// The Clipper namespace has its own ClipType, which is separate from Polygons.ClipType.
    /// </summary>
    public enum ClipType { ctIntersection, ctUnion, ctDifference, ctXor };

    /// <summary>
    /// These are flags, so values can be combined bitwise.
    /// </summary>
    [System.Flags]
    internal enum EdgeSide { esLeft = 1, esRight = 2 };

    /// <summary>
    /// ipBoth equals ipLeft | ipRight, which is 3.
    /// </summary>
    [System.Flags]
    internal enum Protects { ipNone = 0, ipLeft = 1, ipRight = 2, ipBoth = 3 };

    internal enum Direction { dRightToLeft, dLeftToRight };

    public enum JoinType { jtSquare, jtRound, jtMiter };
    /// <summary>
    /// etClosed treats a path as closed, while the other end types set how open path ends are
    /// shaped.
    /// </summary>
    public enum EndType { etClosed, etButt, etSquare, etRound };
}

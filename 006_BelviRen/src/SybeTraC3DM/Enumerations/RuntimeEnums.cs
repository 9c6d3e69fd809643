namespace BelviRen.SybeTraC3DM.Enumerations
{
    /// <summary>
    /// The kind of a corridor error recorded through IC3DManager.RecordError; None is 0.
    /// </summary>
    [System.Serializable]
    public enum CorridorError
    {
        None
    }

    /// <summary>
    /// None is 0 and the default; severity rises with the value up to Severe at 3.
    /// </summary>
    [System.Serializable]
    public enum CorridorErrorLevel
    {
        None,

        Informational,

        AsWarning,

        Severe
    }

    /// <summary>
    /// None is 0, so a default CorridorMode matches neither Layout nor Design.
    /// </summary>
    public enum CorridorMode
    {
        None,

        Layout,

        Design
    }


    /// <summary>
    /// Rectangular is 0 and the default shape.
    /// </summary>
    [System.Serializable]
    public enum LinkBasedSolidShape
    {
        Rectangular,

        Circular,

        Elliptical,

        TriangleRight,

        TriangleLeft

    }
}

namespace BelviRen.Enumerations
{
    /// <summary>
    /// A yes/no choice written into a text parameter by name.
    /// </summary>
    [System.Serializable]
    public enum YesNoEnum : int
    {
        No,
        Yes
    }

    /// <summary>
    /// Which side of an invoked subassembly a value is taken from: chosen from the side being
    /// built (AUTO, the default 0) or always the second side.
    /// </summary>
    [System.Serializable]
    public enum YesNoAutoSidesEnum : int
    {
        AUTO,
        YES2ndSide
    }
}

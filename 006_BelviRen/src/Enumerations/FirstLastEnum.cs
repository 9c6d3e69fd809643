namespace BelviRen.Enumerations
{
    /// <summary>
    /// First is 0 and the default.
    /// </summary>
    [System.Serializable]
    public enum FirstLastEnum : int
    {
        /// <summary>
        /// returns the first occurance of a possible selection
        /// </summary>
        First,

        /// <summary>
        /// returns the last occurance of a possible selection
        /// </summary>
        Last
    }
}

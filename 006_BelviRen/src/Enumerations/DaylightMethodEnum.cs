namespace BelviRen.Enumerations
{
    /// <summary>
    /// The geometry method of DayLight
    /// </summary>
    [System.Serializable]
    public enum DaylightMethodEnum : int
    {
        /// <summary>
        /// Uses the existing slope method (residential)
        /// </summary>
        Slope = 0,
        /// <summary>
        /// Same as the slope method but does not take left or right into account
        /// </summary>
        UnsignedSlope,
        /// <summary>
        /// Offset + Left+Right
        /// </summary>
        Offset
    }
}

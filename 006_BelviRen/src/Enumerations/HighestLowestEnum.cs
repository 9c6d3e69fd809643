namespace BelviRen.Enumerations
{
    /// <summary>
    /// Serializable and int-based; Highest is 0 and the default.
    /// </summary>
    [System.Serializable]
    public enum HighestLowestEnum : int
    {
        /// <summary>
        /// Select the target with highest elevation
        /// </summary>
        Highest,
        /// <summary>
        /// Select the target with lowest elevation
        /// </summary>
        Lowest
    }
}

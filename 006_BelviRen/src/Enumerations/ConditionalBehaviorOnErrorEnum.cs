namespace BelviRen.Enumerations
{
    /// <summary>
    /// Abort has to stay first so a zero or default value means abort; UseFalse is 1 and UseTrue is
    /// 2.
    /// </summary>
    [System.Serializable]
    public enum ConditionalBehaviorOnErrorEnum : int
    {
        /// <summary>
        /// if something goes wrong, just abort the assembly
        /// </summary>
        Abort, // must be zero
        /// <summary>
        /// if something goes wrong, take the False branch
        /// </summary>
        UseFalse,
        /// <summary>
        /// if something goes wrong, take the True branch
        /// </summary>
        UseTrue
    }
}

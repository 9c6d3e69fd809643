namespace BelviRen.Enumerations
{
    /// <summary>
    /// Used by the 'Conditional' Geometry Component
    /// </summary>
    [System.Serializable]
    public enum ConditionalGeometryLayoutModeBehaviorEnum : int
    {
        /// <summary>
        /// Uses the condition to manipulated as normal
        /// </summary>        
        Normal = 0, // must be zero

        /// <summary>
        /// Always uses the false case
        /// </summary>
        UseFalseCase,
        
        /// <summary>
        /// Always uses the true case
        /// </summary>
        UseTrueCase
    }
}

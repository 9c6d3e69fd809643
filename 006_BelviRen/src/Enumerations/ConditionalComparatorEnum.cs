namespace BelviRen.Enumerations
{
    /// <summary>
    /// Used by the 'Conditional' Geometry Component
    /// </summary>
    [System.Serializable]
    public enum ConditionalComparatorEnum : int
    {
        /// <summary>
        /// EqualTo has to stay first so a zero or default comparator means equality. Every later
        /// member takes its value from its position, so new members go at the end.
        /// </summary>
        EqualTo, // must be zero

        NotEqualTo,

        GreaterThan,

        LessThan,

        GreaterThanEqualTo,

        LessThanEqualTo,

        /// <summary>
        /// Applys a tolerance
        /// </summary>
        FuzzyEqualTo,

        /// <summary>
        /// Tests if one value is divisible by the other
        /// </summary>
        IsMultipleOf,

        /// <summary>
        /// In is 8 and NotIn is 9, counted from EqualTo at 0.
        /// </summary>
        In,

        /// <summary>
        /// Test that a value is not in a string
        /// </summary>
        NotIn,

        /// <summary>
        /// Tests if one value is the same as another or contains another
        /// </summary>
        Like,

        /// <summary>
        /// Detect if value is null
        /// </summary>
        IsNull
    }
}

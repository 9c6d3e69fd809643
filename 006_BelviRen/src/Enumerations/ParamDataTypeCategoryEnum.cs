namespace BelviRen.Enumerations
{
    /// <summary>
    /// A higher level set of categories of data types
    /// </summary>
    [System.Serializable]
    public enum ParamDataTypeCategoryEnum : int
    {
        /// <summary>
        /// Used when the data type is string
        /// </summary>
        String = 0,

        /// <summary>
        /// Used when the data type is Boolean
        /// </summary>
        Boolean = 100,

        /// <summary>
        /// Used when the data type is integer
        /// </summary>
        Int = 200,

        /// <summary>
        /// Used when the data type is double
        /// </summary>
        Double = 300
    }
}

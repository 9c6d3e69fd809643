namespace BelviRen.Enumerations
{
    /// <summary>
    /// Pre-defined data types for command Parameters
    /// </summary>
    [System.Serializable]
    public enum ParamDataTypeEnum : int
    {
        /// <summary>
        /// Values are grouped in hundreds that match ParamDataTypeCategoryEnum. Integer division by
        /// 100, times 100, gives the category for every member below 1000; for example, DoubleAngle
        /// 314 maps to 300.
        /// </summary>
        String = 0,
        
        Bool = 100,
        
        /// <summary>
        /// Implicit value, so BoolYesNo is 101.
        /// </summary>
        BoolYesNo,
        
        /// <summary>
        /// Explicit 105, so BoolOnOff is 106 and BoolRightLeft is 107.
        /// </summary>
        BoolEnabledDisabled = 105,
        
        BoolOnOff,
        
        BoolRightLeft,
        
        /// <summary>
        /// The unmarked members after Int run from 201 to 205.
        /// </summary>
        Int = 200,

        /// <summary>
        /// This is a positive or negative Integer
        /// </summary>        
        IntNonZero,

        /// <summary>
        /// Zero or positive integer
        /// </summary>        
        IntNonNegative,

        /// <summary>
        /// Positive integer
        /// </summary>        
        IntNonNegativeNonZero,

        /// <summary>
        /// Zero or negative integer
        /// </summary>        
        IntNonPositive,

        /// <summary>
        /// Negative integer
        /// </summary>        
        IntNonPositiveNonZero,
        
        /// <summary>
        /// DoubleNonNegative through DoubleNonZero run from 301 to 305.
        /// </summary>
        Double = 300,

        /// <summary>
        /// Zero or positive input
        /// </summary>        
        DoubleNonNegative,

        /// <summary>
        /// Positive input
        /// </summary>        
        DoubleNonNegativeNonZero,

        /// <summary>
        /// Zero or negative input (can include zero)
        /// </summary>       
        DoubleNonPositive,

        /// <summary>
        /// Negative input
        /// </summary>        
        DoubleNonPositiveNonZero,

        /// <summary>
        /// Positive or negative input
        /// </summary>        
        DoubleNonZero,

        DoubleGrade = 310 ,

        DoubleAngle = 314,

        /// <summary>
        /// The explicit values make declaration order irrelevant here: 308 comes after 310 and 314
        /// only in the text.
        /// </summary>
        DoublePercent = 308,

        /// <summary>
        /// SuperElevation, XRecordKey and Enum lie outside the hundreds groups.
        /// </summary>
        SuperElevation = 1000,

        XRecordKey = 1002,

        /// <summary>
        /// Used to create comboboxes (enums must derive from int)
        /// </summary>
        Enum = 1003,
    }
}

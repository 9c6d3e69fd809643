/*
 * Classifies ParamDataTypeEnum values in two ways. Numerically, each value maps to the highest
 * ParamDataTypeCategoryEnum value not above it, and subtracting that category base gives the .ATC
 * param type. By name, the All* methods filter enum member names on prefixes and suffixes. The
 * All* methods rebuild their arrays through reflection on every call. Each Is* method only tests
 * membership in its All* array, so the name rules in the All* methods decide both.
 */
using System.Linq;
using BelviRen.Attributes.ParamElementParameters;

namespace BelviRen.Enumerations
{
    public static class ParamDataTypeHelper
    {
        /// <summary>
        /// Returns the ParamDataTypeEnum category for the given enum value
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public static ParamDataTypeCategoryEnum GetParamDataType(ParamDataTypeEnum val)
        {
            // The numeric value is compared with category values, so each category acts as the
            // lower bound of a numeric range.
            int myCategoryValue = (int)val;

            // Fallback kept when the value is below every category value.
            ParamDataTypeCategoryEnum returnValue = ParamDataTypeCategoryEnum.String;
            // Categories are walked from highest to lowest, so the first one not above the value
            // wins; with hypothetical category values 0, 100 and 200, a value of 150 skips 200 and
            // stops at 100.
            foreach (ParamDataTypeCategoryEnum val2 in (from ParamDataTypeCategoryEnum val1 in System.Enum.GetValues(typeof(ParamDataTypeCategoryEnum)) select val1).Reverse())
            {
                if (myCategoryValue >= ((int)val2))
                {
                    returnValue = val2;
                    break;
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Is this the data type enum for a variable long name?
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public static bool IsVariableName(ParamAttribute.ParamTypeEnum val)
        {
            return (val == ParamAttribute.ParamTypeEnum.VarName);
        }

        /// <summary>
        /// Is this the data type enum for a parameter name?
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public static bool IsParameterName(ParamAttribute.ParamTypeEnum val)
        {
            // Three parameter kinds count as parameter names: the plain name and the two
            // any-target forms.
            return ((val == ParamAttribute.ParamTypeEnum.ParamName) || (val == ParamAttribute.ParamTypeEnum.AnySingleOrMultiTargetParam)|| (val == ParamAttribute.ParamTypeEnum.AnyTargetParam));
        }

        /// <summary>
        /// Returns the "Param Type" value the .ATC file requires based upon the passed-in enum value
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public static int GetParamTypeForAtcFile(ParamDataTypeEnum val)
        {
            switch (val)
            {
                case ParamDataTypeEnum.SuperElevation:
                case ParamDataTypeEnum.XRecordKey:
                    // These two types do not use their own offset; they report 200 minus the Int
                    // category's base value.
                    return (200 - ((int)(GetParamDataType(ParamDataTypeEnum.Int))));

                default:
                    // Gives the value's offset inside its category; with a hypothetical category
                    // base of 100, a value of 103 gives 3.
                    return ((int)val) - ((int)(GetParamDataType(val)));
            }

        }

        public static ParamDataTypeEnum[] All()
        {
            return System.Enum.GetValues(typeof(ParamDataTypeEnum)).Cast<ParamDataTypeEnum>().ToArray();
        }

        public static ParamDataTypeEnum[] AllSuperelevation()
        {
            return new ParamDataTypeEnum[]
                       {
                           ParamDataTypeEnum.SuperElevation,
                       };
        }
        public static bool IsSuperelevation(ParamDataTypeEnum val)
        {
            return (val == ParamDataTypeEnum.SuperElevation);
        }

        public static ParamDataTypeEnum[] AllString()
        {
            return System.Enum.GetValues(typeof(ParamDataTypeEnum)).
                Cast<ParamDataTypeEnum>().
                Where(val=>val.ToString().StartsWith("String")).
                ToArray();
        }
        public static bool IsString(ParamDataTypeEnum val)
        {
            return (AllString().Contains(val));
        }

        public static ParamDataTypeEnum[] AllBool()
        {
            return System.Enum.GetValues(typeof(ParamDataTypeEnum)).
                Cast<ParamDataTypeEnum>().
                Where(val => val.ToString().Contains("Bool")).
                ToArray();
        }
        public static bool IsBool(ParamDataTypeEnum val)
        {
            return (AllBool().Contains(val));
        }

        public static ParamDataTypeEnum[] AllInt()
        {
            return System.Enum.GetValues(typeof(ParamDataTypeEnum)).
                Cast<ParamDataTypeEnum>().
                Where(val => val.ToString().StartsWith("Int")).
                ToArray();
        }
        public static bool IsInt(ParamDataTypeEnum val)
        {
            return (AllInt().Contains(val));
        }


        public static ParamDataTypeEnum[] AllDouble()
        {
            return System.Enum.GetValues(typeof(ParamDataTypeEnum)).
                Cast<ParamDataTypeEnum>().
                Where(val => val.ToString().StartsWith("Double")).
                ToArray();
        }
        public static bool IsDouble(ParamDataTypeEnum val)
        {
            return (AllDouble().Contains(val));
        }

        public static ParamDataTypeEnum[] AllAngle()
        {
            // Angle, grade/slope and the later double groups are all filtered from AllDouble, so a
            // member must start with "Double" to be in any of them.
            return AllDouble().
                Where(val => val.ToString().EndsWith("Angle")).
                ToArray();
        }
        public static bool IsAngle(ParamDataTypeEnum val)
        {
            return (AllAngle().Contains(val));
        }

        public static ParamDataTypeEnum[] AllGradeOrSlope()
        {
            return AllDouble().
                Where(val => (val.ToString().EndsWith("Grade") || val.ToString().EndsWith("Slope") || val.ToString().EndsWith("Percent"))).
                ToArray();
        }
        public static bool IsGradeOrSlope(ParamDataTypeEnum val)
        {
            return (AllGradeOrSlope().Contains(val));
        }

        public static ParamDataTypeEnum[] AllElevation()
        {
            // Every double that is neither angle nor grade/slope counts here unless its name ends
            // in "Distance", so generic doubles and names ending in "Dimension" fall into both
            // this set and AllDistance.
            return AllDouble().
                Except(AllAngle().
                       Union(AllGradeOrSlope())).
                Where(val => (!val.ToString().EndsWith("Distance"))).
                ToArray();
        }
        public static bool IsElevation(ParamDataTypeEnum val)
        {
            return (AllElevation().Contains(val));
        }

        public static ParamDataTypeEnum[] AllDistance()
        {
            return AllDouble().
                Except(AllAngle().
                       Union(AllGradeOrSlope())).
                Where(val => (!val.ToString().EndsWith("Elevation"))).
                ToArray();
        }
        public static bool IsDistance(ParamDataTypeEnum val)
        {
            return (AllDistance().Contains(val));
        }

        public static ParamDataTypeEnum[] AllGenericDouble()
        {
            return AllDouble().
                Except(AllAngle().
                       Union(AllGradeOrSlope())).
                Where(val => (!val.ToString().EndsWith("Elevation") && !val.ToString().EndsWith("Distance") && !val.ToString().EndsWith("Dimension"))).
                ToArray();
        }
        public static bool IsGenericDouble(ParamDataTypeEnum val)
        {
            return (AllGenericDouble().Contains(val));
        }

    }
}

// Stand-in for the Altova MapForce runtime (not served by any registry): conversions between XML Schema text and .NET
// values (invariant culture, canonical forms).
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using Altova.Mapforce;

namespace Altova
{
    public static class CoreTypes
    {
        /// <summary>The string value of a node: the text of an element and all its descendants, or an attribute's value.</summary>
        public static string NodeToString(IMFNode node)
        {
            return node.Node.InnerText;
        }

        /// <summary>xs:boolean: "true"/"1" and "false"/"0"; anything else is not a boolean.</summary>
        public static bool ParseBoolean(string text)
        {
            switch (text.Trim())
            {
                case "true":
                case "1": return true;
                case "false":
                case "0": return false;
                default: throw new FormatException("'" + text + "' is not a boolean.");
            }
        }

        public static string BooleanToString(bool value)
        {
            return value ? "true" : "false";
        }

        public static decimal ParseDecimal(string text)
        {
            return decimal.Parse(text.Trim(), NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture);
        }

        /// <summary>Canonical form: no trailing zeros after the point, and no point for a whole number ("12.0" gives "12").</summary>
        public static string DecimalToString(decimal value)
        {
            return value.ToString("0.############################", CultureInfo.InvariantCulture);
        }

        public static decimal DecimalToInteger(decimal value)
        {
            return decimal.Truncate(value);
        }

        public static long DecimalToLong(decimal value)
        {
            return decimal.ToInt64(value);
        }

        public static int LongToInt(long value)
        {
            return checked((int)value);
        }

        public static long IntToLong(int value)
        {
            return value;
        }

        public static decimal LongToDecimal(long value)
        {
            return value;
        }

        public static double DecimalToDouble(decimal value)
        {
            return (double)value;
        }

        /// <summary>xs:date "YYYY-MM-DD" with an optional timezone "Z" or "+hh:mm".</summary>
        public static Types.DateTime ParseDate(string text)
        {
            Match match = Regex.Match(text.Trim(), @"^(-?\d{4,})-(\d{2})-(\d{2})(Z|[+-]\d{2}:\d{2})?$");
            if (!match.Success)
            {
                throw new FormatException("'" + text + "' is not a date.");
            }
            System.DateTime date = new System.DateTime(int.Parse(match.Groups[1].Value), int.Parse(match.Groups[2].Value), int.Parse(match.Groups[3].Value));
            string zone = match.Groups[4].Value;
            int timezone = zone.Length == 0 ? Types.DateTime.NoTimezone
                : zone == "Z" ? 0 : (zone[0] == '-' ? -1 : 1) * (int.Parse(zone.Substring(1, 2)) * 60 + int.Parse(zone.Substring(4, 2)));
            return new Types.DateTime(date, timezone);
        }

        public static string DateToString(Types.DateTime value)
        {
            string text = value.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            if (!value.HasTimezone)
            {
                return text;
            }
            if (value.Timezone == 0)
            {
                return text + "Z";
            }
            int minutes = Math.Abs(value.Timezone);
            return text + (value.Timezone < 0 ? "-" : "+") + (minutes / 60).ToString("00") + ":" + (minutes % 60).ToString("00");
        }
    }
}

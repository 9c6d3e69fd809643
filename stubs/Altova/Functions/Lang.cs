// Stand-in for the Altova MapForce runtime (not served by any registry): the date functions generated mappings call.
namespace Altova.Functions
{
    public static class Lang
    {
        public static int YearFromDatetime(Types.DateTime value)
        {
            return value.Value.Year;
        }

        public static int MonthFromDatetime(Types.DateTime value)
        {
            return value.Value.Month;
        }

        public static int DayFromDatetime(Types.DateTime value)
        {
            return value.Value.Day;
        }

        /// <summary>Fractional seconds are added to the seconds; timezone is an offset in minutes or Types.DateTime.NoTimezone.</summary>
        public static Types.DateTime DatetimeFromParts(int year, int month, int day, int hour, int minute, int second, decimal fraction, int timezone)
        {
            return new Types.DateTime(new System.DateTime(year, month, day, hour, minute, second).AddTicks((long)(fraction * System.TimeSpan.TicksPerSecond)), timezone);
        }

        public static Types.DateTime DateFromDatetime(Types.DateTime value)
        {
            return new Types.DateTime(value.Value.Date, value.Timezone);
        }
    }
}

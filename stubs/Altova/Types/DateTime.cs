// Stand-in for the Altova MapForce runtime (not served by any registry): an XML Schema date/dateTime value with an optional
// timezone (offset in minutes; NoTimezone when absent).
namespace Altova.Types
{
    public class DateTime
    {
        public const int NoTimezone = -32768;

        public DateTime(System.DateTime value, int timezone = NoTimezone)
        {
            Value = value;
            Timezone = timezone;
        }

        public System.DateTime Value { get; }
        public int Timezone { get; }
        public bool HasTimezone { get { return Timezone != NoTimezone; } }
    }
}

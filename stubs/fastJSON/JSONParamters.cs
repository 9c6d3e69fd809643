// Stand-in for fastJSON (not served by any registry): the settings of one conversion (the name is spelled as callers spell it).
namespace fastJSON
{
    public class JSONParamters
    {
        /// <summary>Dates are written in UTC.</summary>
        public bool UseUTCDateTime = true;
        /// <summary>Properties without a setter are written too.</summary>
        public bool ShowReadOnlyProperties = false;
        /// <summary>Members whose value is null are written too.</summary>
        public bool SerializeNullValues = true;
        public bool EnableAnonymousTypes = false;
    }
}

/*
 * Holds the string constant PICK_TOLERANCE in an internal class.
 */
namespace JalreTec
{
    class RuleStringResource
    {
        public const string PICK_TOLERANCE = "104";
    }
}

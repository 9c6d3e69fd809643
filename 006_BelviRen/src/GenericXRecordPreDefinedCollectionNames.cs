/*
 * Parenthesised string constants naming predefined collections; because they are const, their
 * values are copied into calling code at compile time, so changing one requires rebuilding
 * callers.
 */
namespace BelviRen
{
    public class GenericXRecordPreDefinedCollectionNames
    {

        public const string Corridor = "(CORRIDOR)";
        public const string CurrentBaseline = "(CURRENT_BASELINE)";
        public const string CurrentAlignment = "(CURRENT_ALIGNMENT)";
        public const string CurrentAssembly = "(CURRENT_ASSEMBLY)";

        public const string Company = "(SYBETRA_COMPANY_COLLECTION)";
        public const string Application = "(SAS_APP_COLLECTION)";

        public const string CurrentStation = "(CURRENT_STATION)";

        public const string IntellassemblyApplication = "(SAS_IASSY_COLLECTION)";

    }

}

/*
 * Declares an empty class with only a constructor.
 */
namespace BelviRen
{
    class Scratchpad
    {
        public Scratchpad()
        {
        }
    }
}

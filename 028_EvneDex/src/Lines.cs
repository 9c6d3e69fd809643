/*
 * Per-side border flags for a cell; every side starts enabled.
 */
namespace EvneDex
{
    internal class Lines
    {
        public bool Top = true;
        public bool Bottom = true;
        public bool Left = true;
        public bool Right = true;
    }
}

/*
 * Forwards the root path and platform arguments to the arg-file rewrite.
 */
namespace UpdatePELTELINProfile
{
    class Program
    {
        static void Main(string[] args)
        {
            UpdatePELTELINCivil3DArgFile.UpdateArgFile(args[0], args[1]);
        }
    }
}

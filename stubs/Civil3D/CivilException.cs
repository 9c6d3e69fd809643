// Stand-in for Civil 3D's Autodesk.Civil.CivilException (see stubs/Civil3D): an error a Civil 3D call reports.
namespace Autodesk.Civil
{
    public class CivilException : System.Exception
    {
        public CivilException(string message) : base(message) { }
    }
}

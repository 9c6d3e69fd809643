// Stand-in for Civil 3D's Autodesk.Civil.CivilException (see stubs/Civil3D).
namespace Autodesk.Civil
{
    public class CivilException : System.Exception
    {
        public CivilException(string message) : base(message) { }
    }
}

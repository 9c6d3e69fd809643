// Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime.Exception (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.Runtime
{
    public class Exception : System.Exception
    {
        public Exception(ErrorStatus errorStatus) : this(errorStatus, errorStatus.ToString()) { }

        public Exception(ErrorStatus errorStatus, string message) : base("e" + errorStatus + (message == errorStatus.ToString() ? "" : ": " + message))
        {
            ErrorStatus = errorStatus;
        }

        public ErrorStatus ErrorStatus { get; }
    }
}

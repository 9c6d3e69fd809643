// Stand-in for Civil 3D's COM object Autodesk.AECC.Interop.UiLand.AeccApplication (see stubs/Civil3D; there is no COM here),
// made by AcadApplication.GetInterfaceObject("AeccXUiLand.AeccApplication[.version]"): its active document.
using System.Runtime.InteropServices;

namespace Autodesk.AECC.Interop.UiLand
{
    [ProgId("AeccXUiLand.AeccApplication")]
    public class AeccApplication
    {
        public AeccDocument ActiveDocument { get; } = new AeccDocument();
    }
}

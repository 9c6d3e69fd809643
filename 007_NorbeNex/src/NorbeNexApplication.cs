using Autodesk.AutoCAD.Runtime;

[assembly: ExtensionApplication(typeof(NorbeNex.NorbeNexApplication))]

namespace NorbeNex
{
    /// <summary>
    /// The start of the plug-in: when AutoCAD loads it, the application and drawing event handlers are registered (each
    /// drawing opened afterwards gets its Intellassembly record read and its targets and corridors watched).
    /// </summary>
    public class NorbeNexApplication : IExtensionApplication
    {
        public void Initialize()
        {
            Global.RegisterAppEventHandlers();
        }

        public void Terminate()
        {
            Global.UnregisterAppEventHandlers();
        }
    }
}

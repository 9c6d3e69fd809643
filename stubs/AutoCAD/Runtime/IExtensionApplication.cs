// Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime.IExtensionApplication (see stubs/AutoCAD); the host calls Initialize on load.
namespace Autodesk.AutoCAD.Runtime
{
    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }
}

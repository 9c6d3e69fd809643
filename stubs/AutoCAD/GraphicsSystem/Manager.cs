// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsSystem.Manager (see stubs/AutoCAD): a document's graphics, which make
// the off-screen devices and models of previews (the stand-in has no renderer: see View.GetSnapshot). The stand-in's screen
// is StandIn.Display.
namespace Autodesk.AutoCAD.GraphicsSystem
{
    public sealed class Manager
    {
        internal Manager() { }

        public static GraphicsKernel AcquireGraphicsKernel(KernelDescriptor descriptor) => new GraphicsKernel();

        public Device CreateAutoCADOffScreenDevice(GraphicsKernel kernel) => new Device();

        public Model CreateAutoCADModel(GraphicsKernel kernel) => new Model();
    }
}

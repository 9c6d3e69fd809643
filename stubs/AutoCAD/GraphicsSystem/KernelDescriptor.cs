// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsSystem.KernelDescriptor (see stubs/AutoCAD): what a graphics kernel
// must offer.
using System.Collections.Generic;

namespace Autodesk.AutoCAD.GraphicsSystem
{
    public class KernelDescriptor
    {
        private readonly List<UniqueString> requirements = new List<UniqueString>();

        public void addRequirement(UniqueString capability) => requirements.Add(capability);
    }
}

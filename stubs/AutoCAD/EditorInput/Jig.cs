// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.Jig (see stubs/AutoCAD): Editor.Drag asks its Sampler for one input.
namespace Autodesk.AutoCAD.EditorInput
{
    public abstract class Jig
    {
        protected internal abstract SamplerStatus Sampler(JigPrompts prompts);
    }
}

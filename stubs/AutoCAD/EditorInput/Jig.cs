// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.Jig (see stubs/AutoCAD): Editor.Drag asks the jig's Sampler for one
// input (a line of the script), then lets it update (a DrawJig draws into a WorldDraw, kept as text).
namespace Autodesk.AutoCAD.EditorInput
{
    public abstract class Jig
    {
        protected abstract SamplerStatus Sampler(JigPrompts prompts);

        internal SamplerStatus RunSampler(JigPrompts prompts) => Sampler(prompts);

        internal virtual void RunUpdate() { }
    }
}

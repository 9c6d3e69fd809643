// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.Keyword (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public class Keyword
    {
        internal Keyword(string globalName, string localName)
        {
            GlobalName = globalName;
            LocalName = localName;
        }

        public string GlobalName { get; }
        public string LocalName { get; }
    }
}

// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamLongCollection (see stubs/Civil3D).
namespace Autodesk.Civil.Runtime
{
    public class ParamLongCollection : ParamCollection<ParamLong, int>
    {
        public ParamLong Add(string name, int value) => Put(new ParamLong(name, value));
    }
}

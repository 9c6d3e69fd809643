// The stand-in's own (see stubs/Civil3D): the common part of ParamLong, ParamDouble, ParamString and the others, a named
// value with its display name and access.
namespace Autodesk.Civil.Runtime
{
    public abstract class Param<T> : IParam
    {
        protected Param(string name, T value)
        {
            Name = name;
            Value = value;
            DisplayName = name;
        }

        public string Name { get; }
        public T Value { get; set; }
        public string DisplayName { get; set; }
        public ParamAccessType Access { get; set; } = ParamAccessType.Input;

        public override string ToString() => Name + "=" + Value;
    }
}

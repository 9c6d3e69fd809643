// Stand-in for fastJSON (not served by any registry): an object told before and after it is written as JSON.
namespace fastJSON
{
    public interface ISerializable
    {
        void OnBeforeSerialize();
        void OnAfterSerialize();
    }
}

// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DBDictionaryEntry (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public struct DBDictionaryEntry
    {
        public DBDictionaryEntry(string key, ObjectId value)
        {
            Key = key;
            Value = value;
        }

        public string Key { get; }
        public ObjectId Value { get; }
    }
}

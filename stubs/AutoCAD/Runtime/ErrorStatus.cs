// Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime.ErrorStatus (see stubs/AutoCAD): the codes the stand-in raises.
namespace Autodesk.AutoCAD.Runtime
{
    public enum ErrorStatus
    {
        OK = 0,
        NotApplicable = 3,
        InvalidInput = 5,
        KeyNotFound = 52,
        DuplicateKey = 53,
        NullObjectId = 57,
        WasErased = 65,
        NotOpenForWrite = 70,
        InvalidIndex = 71,
        NoActiveTransactions = 83,
        DuplicateRecordName = 167,
        BadDxfSequence = 286,
        FileNotFound = 330,
        BadDwgHeader = 420,
        NoDocument = 434,
        NotInDatabase = 98
    }
}

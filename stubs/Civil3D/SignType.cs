// Stand-in for Civil 3D's Autodesk.Civil.SignType (see stubs/Civil3D).
namespace Autodesk.Civil
{
    public enum SignType
    {
        NegativeSign = 0,
        UseParenthesesForNegatives = 1,
        UsePlusMinus = 2,
        DropMinusSign = 3
    }
}

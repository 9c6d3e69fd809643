// Stand-in for Civil 3D's Autodesk.Civil.SuperelevationCrossSegmentType (see stubs/Civil3D): the eight cross segments of
// an alignment's superelevation, numbered across the section from the left outside shoulder to the right one.
namespace Autodesk.Civil
{
    public enum SuperelevationCrossSegmentType
    {
        LeftOutShoulderCrossSlope = 1,
        LeftOutLaneCrossSlope = 2,
        LeftInLaneCrossSlope = 3,
        LeftInShoulderCrossSlope = 4,
        RightInShoulderCrossSlope = 5,
        RightInLaneCrossSlope = 6,
        RightOutLaneCrossSlope = 7,
        RightOutShoulderCrossSlope = 8
    }
}

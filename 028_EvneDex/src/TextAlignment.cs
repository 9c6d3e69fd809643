/*
 * Five text placements: three horizontal, two also tied to the bottom.
 */
namespace EvneDex
{
    enum TextAlignment
    {
        Left,
        Middle,
        Right,
        RightBottom,
        LeftBottom
    }
}

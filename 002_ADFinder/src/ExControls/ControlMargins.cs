/*
 * Holds four integer margins, one per side of a control.
 */
namespace ExControls
{
    struct ControlMargins
    {
        public int left;
        public int right;
        public int top;
        public int bottom;
    }
}

/*
 * Holds one table cell's text, size, padding and alignment, plus a Lines object saying which
 * borders to draw; the text is stored upper-cased.
 */
namespace EvneDex
{
    /// <summary>
    /// CELL CLASS FOR TABLE
    /// </summary>
    internal class Cell
    {
        public double Width;
        public double Height;

        public bool fixed_cell;
        private string value_private;
        /// <summary>
        /// The setter upper-cases on every assignment, so assigning null throws a
        /// NullReferenceException instead of storing it.
        /// </summary>
        public string value { get { return this.value_private; } set { this.value_private = value.ToUpper(); } }

        public Lines DrawLines = null;

        public double Buffer_factor_horiz = 1;
        public double Buffer_factor_vert = 1;

        public double Vertical_Buffer = 0;
        public double Horizontal_Buffer = 0;

        public TextAlignment align = TextAlignment.Middle;
        public TextAlignment text_align = TextAlignment.Left;

        public bool header_cell = false;


        public Cell(string Value, bool Fixed_Cell, double width, double height)
        {
            this.value = Value;
            this.fixed_cell = Fixed_Cell;

            this.Width = width;
            this.Height = height;
            // Each cell gets its own Lines instance, so border flags can be changed per cell.
            this.DrawLines = new Lines();
        }
    }
}

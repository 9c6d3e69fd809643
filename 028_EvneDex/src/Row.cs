/*
 * Holds one table row as an ordered list of column-name and cell pairs; lookup and replacement are
 * linear scans by name, and the row height is pushed into each cell.
 */
using System.Collections.Generic;

namespace EvneDex
{
    /// <summary>
    /// ROW CLASS FOR TABLE
    /// </summary>
    internal class Row
    {
        public int row;

        private double height;

        public List<KeyValuePair<string, Cell>> cells;

        public double Height { get {return height;} 
            set {
                // Only cells already in the list get the new height; cells added later keep their
                // own.
                foreach (KeyValuePair<string, Cell> pair_cell in this.cells)
                {
                    pair_cell.Value.Height = value;
                }
                this.height = value;
            }
        }

        public bool No_Columns = false;

        public Row(int Row)
        {
            this.row = Row;
            this.cells = new List<KeyValuePair<string, Cell>>();
        }

        public Cell GetCell(string column_name)
        {
            foreach (KeyValuePair<string, Cell> key_val_pair in this.cells)
            {
                // Returns the first pair whose key matches, or null when none does.
                if (key_val_pair.Key == column_name) return key_val_pair.Value;
            }

            return null;
        }

        public void SetCell(string column_name, Cell cell)
        {
            // An empty name skips removal, so unnamed cells accumulate; any other name drops its
            // old entry, and the new one goes to the end of the list.
            if(column_name != "")
            {
                for (int i = 0; i < this.cells.Count; i++)
                {
                    KeyValuePair<string, Cell> key_val_pair = this.cells[i];
                    if (key_val_pair.Key == column_name) this.cells.Remove(key_val_pair);
                }
            }
            
            KeyValuePair<string, Cell> new_key_value_pair = new KeyValuePair<string, Cell>(column_name, cell);
            this.cells.Add(new_key_value_pair);
        }
    }
}

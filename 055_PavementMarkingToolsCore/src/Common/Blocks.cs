/*
 * Typed wrapper over CollectionBase for Block objects, with lookup by name. Contains and Remove
 * compare references, since Block does not override Equals.
 */
using System;
using System.Collections;

namespace Common
{
    public class Blocks : CollectionBase
    {
        public Block GetItem(int index)
        {
            return (Block)List[index];
        }
        public int Add(Block value)
        {
            return (List.Add(value));
        }
        public void Remove(Block value)
        {
            List.Remove(value);
        }
        public void Insert(int index, Block value)
        {
            List.Insert(index, value);
        }
        public Boolean Contains(Block value)
        {
            return (List.IndexOf(value) >= 0);
        }

        /// <summary>
        /// Returns the first block whose Name equals value exactly, case included, or null when
        /// none does.
        /// </summary>
        public Block GetBlockByName(string value)
        {
            foreach (Block block in this.List)
            {

                if (block.Name == value) return block;

            }
            return null;
        }
    }
}

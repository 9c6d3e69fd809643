/*
 * Keeps an ordered list of Block objects on CollectionBase, casting items back to Block on read
 * and passing adds, removals and inserts to its inner list; lookup by name scans that list.
 */
using Autodesk.AutoCAD.Geometry;
using System.Collections;
using System.Xml.Serialization;

namespace Common
{
    public class Blocks : CollectionBase
    {
        #region collection methods

        public Block GetItem(int index)
        {
            // An index outside 0 to Count-1 throws.
            return (Block)List[index];
        }

        public int Add(Block value)
        {
            return List.Add(value);
        }

        public void Remove(Block value)
        {
            List.Remove(value);
        }

        public void Insert(int index, Block value)
        {
            List.Insert(index, value);
        }

        public bool Contains(Block value)
        {
            return List.IndexOf(value) >= 0;
        }

        public Block GetBlockByName(string value)
        {
            foreach (Block b in List)
            {
                // Names match case-sensitively, character by character; the first match in list
                // order wins, so a later block with the same name is never returned.
                if (b.Name == value)
                    return b;
            }

            //If we get here, block not found. Return null
            return null;
        }
        #endregion collection methods
    }
}

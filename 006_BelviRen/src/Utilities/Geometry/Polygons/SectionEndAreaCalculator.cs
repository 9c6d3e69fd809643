/*
 * Dictionary helpers that group values under a key and create the key's collection on its first
 * add, plus a holder for three triangle vertices.
 */
using System.Collections.Generic;
using System.Windows.Media;

using BelviRen.Utilities.BaseGeometry;

namespace BelviRen.Utilities.Geometry.Polygons
{
    /// <summary>
    /// The new() constraint lets CheckAndAdd create an empty collection of the requested type for a
    /// new key.
    /// </summary>
    public class CollectionDictionary<KeyType, ObjectType, CollType> : Dictionary<KeyType, CollType>
        where CollType : ICollection<ObjectType>, new()
    {
        /// <summary>
        /// Appends o to the collection already stored under k, or stores a new collection
        /// containing only o. Adding the same object twice stores it twice when CollType allows
        /// duplicates.
        /// </summary>
        public void CheckAndAdd(KeyType k, ObjectType o)
        {
            CollType coll;
            if (this.TryGetValue(k, out coll))
            {
                coll.Add(o);
            }
            else
            {
                this.Add(k, new CollType() { o });
            }
        }
    }

    public class ListDictionary<KeyType, ObjectType> : Dictionary<KeyType, List<ObjectType>>
    {
        public void CheckAndAdd(KeyType k, ObjectType o)
        {
            List<ObjectType> list = null;
            if (this.TryGetValue(k, out list))
            {
                list.Add(o);
            }
            else
            {
                this.Add(k, new List<ObjectType>() { o });
            }
        }
    }

    /// <summary>
    /// Stores three vertices as given, with no check of order or degeneracy.
    /// </summary>
    public class MgdTriangle
    {
        public GMPoint2d P0;
        public GMPoint2d P1;
        public GMPoint2d P2;
        public MgdTriangle(GMPoint2d p0, GMPoint2d p1, GMPoint2d p2)
        {
            P0 = p0;
            P1 = p1;
            P2 = p2;
        }
    }
}

/*
 * The root XML object for a quantity takeoff project, holding the project's name and description
 * as attributes and its pay item groups as a list.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    public class QTOProject
    {
        /// <summary>
        /// The list starts empty, so deserializing a project without groups leaves an empty list
        /// rather than null.
        /// </summary>
        List<PayItemGroup> _items = new List<PayItemGroup>();

        public QTOProject()
        {

        }

        [XmlAttribute]
        public string projectName
        {
            get;
            set;
        }

        [XmlAttribute]
        public string projectDescription
        {
            get;
            set;
        }

        /// <summary>
        /// The list is written as a "PayityemGroups" wrapper element with one "PayityemGroup"
        /// element per entry.
        /// </summary>
        [XmlArray("PayityemGroups"), XmlArrayItem("PayityemGroup", typeof(PayItemGroup))]
        public List<PayItemGroup> PayItemGroups
        {
            get
            {
                return _items;
            }
            set
            {
                _items = value;
            }
        }
    }
}

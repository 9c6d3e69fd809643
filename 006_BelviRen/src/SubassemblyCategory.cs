/*
 * Serializable category record whose constructor gives each new instance a fresh GUID as its ID
 * and a placeholder name, and takes its image source and size from the application settings
 * defaults.
 */
using System;
using System.Windows;
using SybeTraUiAttributes.PropertyGrid;


namespace BelviRen
{
    [Serializable()]
    public class SubassemblyCategory
    {
        public SubassemblyCategory()
        {
            name = "New Category";
            ItemID = Guid.NewGuid().ToString();
            ImageSrc = Properties.Settings.Default.DefaultCategoryImageSource;
            ImageSize = Properties.Settings.Default.DefaultCategoryImageSize;
        }

        public string ImageSrc { get; set; }

        public System.Drawing.Point ImageSize { get; set; }

        public string name { get; set; }

        [ReadOnly]
        public string ItemID { get; set; }
    }
}

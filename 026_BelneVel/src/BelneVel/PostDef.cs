namespace BelneVel
{
    using Common;

    /// <summary>
    /// Describes a post in the post XML file.
    /// </summary>
    public class PostDef
    {
        public string PayItem { get; set; }

        public string PayName { get; set; }

        public string Option { get; set; }

        public string BlockName { get; set; }

        /// <summary>
        /// The type of sign to be placed.  i.e. This is the .dwg file that is placed on the post.
        /// </summary>
        public string SignType { get; set; }

        public string Feature { get; set; }

        /// <summary>
        /// The State Abbreviation in two letters all capitalized.  i.e. FL = Florida
        /// </summary>
        public string State { get; set; }

        /// <summary>
        /// The Mounting End of the post
        /// </summary>
        public string Mounting { get; set; }

        /// <summary>
        /// The Installation
        /// </summary>
        public string Installation { get; set; }

        /// <summary>
        /// The dominant area; used to determine the size of post and number of posts.
        /// </summary>
        public int AreaMin { get; set; }
        /// <summary>
        /// Upper bound that pairs with AreaMin for choosing a post.
        /// </summary>
        public int AreaMax { get; set; }

        /// <summary>
        /// Width limits that pair like the area limits.
        /// </summary>
        public int WidthMin { get; set; }
        public int WidthMax { get; set; }

        /// <summary>
        /// Kept as strings next to the numeric limits; the shown code gives them no fixed set of
        /// values.
        /// </summary>
        public string AreaMinType { get; set; }
        public string AreaMaxType { get; set; }
        public string WidthMinType { get; set; }
        public string WidthMaxType { get; set; }
        /// <summary>
        /// The min height or sign length in feet
        /// </summary>
        public string LengthCode { get; set; }

        /// <summary>
        /// Code matched alongside LengthCode when choosing a post.
        /// </summary>
        public string AreaCode { get; set; }
    
        /// <summary>
        /// True when the search text is blank or found, ignoring case, in the pay item, its name,
        /// the installation, mounting, sign type, option or block.
        /// </summary>
        public bool Matches(string filter)
        {
            if (string.IsNullOrWhiteSpace(filter)) return true;
            string text = filter.Trim().ToLower();
            return new[] { PayItem, PayName, Installation, Mounting, SignType, Option, BlockName }.Any(v => v != null && v.ToLower().Contains(text));
        }
    }
}

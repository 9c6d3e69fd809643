namespace BelneVel
{
    /// <summary>
    /// Contains post definitions set at the sign level for default values.
    /// </summary>
    public class PostDefaults
    {
        /// <summary>
        /// The sign installation type
        /// </summary>
        public string installation { get; set; }

        /// <summary>
        /// The mounting type
        /// </summary>
        public string mounting { get; set; }

        /// <summary>
        /// The State Abbreviation in two letters all capitalized.  i.e. FL = Florida
        /// </summary>
        public string state { get; set; }

        /// <summary>
        /// The type of sign to be placed.  i.e. This is the .dwg file that is placed on the post.
        /// </summary>
        public string signtype { get; set; }

        /// <summary>
        /// Lowercase names are kept as they stand since they may be bound by name to the defaults
        /// source.
        /// </summary>
        public string option { get; set; }

        /// <summary>
        /// Default pay item name and description that pair with the entries on a post.
        /// </summary>
        public string payitemname { get; set; }

        public string payitemdesc { get; set; }
    }
}

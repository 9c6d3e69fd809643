namespace BelneVel
{
    using System.Collections.Generic;

    /// <summary>
    /// Describes a panel in the panel XML file that describes what panels are to be on the panel window of the user interface.
    /// </summary>
    public class PanelDef
    {
        /// <summary>
        /// The class name of the assembly bound to the panel being defined.
        /// </summary>
        public string ClassName { get; set; }

        /// <summary>
        /// The name of the class library the assembly lives in.
        /// </summary>
        public string ClassLibrary { get; set; }

        /// <summary>
        /// The name of the panel file associated with the current signing assembly.
        /// </summary>
        public string PanelName { get; set; }

        /// <summary>
        /// The block definition in the drawing file to be inserted for this particular panel.
        /// </summary>
        public string PanelBlock { get; set; }

        /// <summary>
        /// The description of this panel.
        /// </summary>
        public string PanelDesc { get; set; }

        /// <summary>
        /// The name of the top level app which is providing the plugin.
        /// </summary>
        public string App { get; set; }

        /// <summary>
        /// The different sizes that the panel comes in.
        /// </summary>
        public List<string> Sizes { get; set; }
    
        /// <summary>
        /// True when the search text is blank or found, ignoring case, in the class, name,
        /// description or block.
        /// </summary>
        public bool Matches(string filter)
        {
            if (string.IsNullOrWhiteSpace(filter)) return true;
            string text = filter.Trim().ToLower();
            return new[] { ClassName, PanelName, PanelDesc, PanelBlock }.Any(v => v != null && v.ToLower().Contains(text));
        }
    }
}

using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace TalleRio.Data_Classes
{
    // RibbonTab Object
    [Serializable]
    [XmlRoot("PELTELINRibbonTab")]
    public class RibbonTabData
    {
        // Unique ID of the RibbonTab
        [XmlAttribute("Id")]
        public string Id { get; set; }

        // Title of the RibbonTab
        [XmlAttribute("Title")]
        public string Title { get; set; }

        // Property to allow tearing off contextual panels
        [XmlAttribute("AllowTearOffContextualPanels")]
        public bool AllowTearOffContextualPanels { get; set; }

        // RibbonPanel data of the tab
        [XmlElement("RibbonPanel")]
        public RibbonPanelData RibbonPanelData = new RibbonPanelData();

        //Default Constructor
        public RibbonTabData()
        {
        }

        /// <summary>
        /// Sets only the attributes; RibbonPanelData keeps its empty default from the field
        /// initializer.
        /// </summary>
        public RibbonTabData(string id, string title, bool allowTearOffContextualPanels)
        {
            this.Id = id;
            this.Title = title;
            this.AllowTearOffContextualPanels = allowTearOffContextualPanels;
        }
    }

    // RibbonPanel object
    [Serializable]
    public class RibbonPanelData
    {
        // List of RibbonPanelSources
        [XmlElement("SubPanel")]
        public List<RibbonPanelSourceData> RibbonPanelSourceDataList = new List<RibbonPanelSourceData>();

        //Default Constructor
        public RibbonPanelData()
        {
        }
    }

    
    // RibbonPanelSource object (pre stage to RibbonPanel)
    [Serializable]
    public class RibbonPanelSourceData
    {
        // Title of the RibbonPanelSource (i.e. our SubPanel)
        [XmlAttribute("Title")]
        public string Title { get; set; }

        // Description of the RibbonPanelSource (i.e. our SubPanel)
        [XmlElement("Description")]
        public string Description { get; set; }

        //Main Ribbon flow panel
        [XmlElement("MainPanel")]
        public RibbonFlowPanelData RibbonFlowPanelData { get; set; }

        //Row Ribbon flow panel
        [XmlElement("SlideOutPanel")]
        public RibbonRowPanelData RibbonRowPanelData { get; set; }

        // List of objects in the panel
        [XmlArray("Buttons")]
        public List<ButtonData> RibbonButtonDataList = new List<ButtonData>();



        //Default Constructor. Here we show you how default items should look if an item is not given
        public RibbonPanelSourceData()
        {
            // XmlSerializer runs this constructor before reading the element, so any field missing
            // from the XML keeps the value set here, and MainPanel and SlideOutPanel are never
            // null when they are left out.
            Title = "New Panel";
            Description = "";
            RibbonFlowPanelData = new RibbonFlowPanelData();
            RibbonRowPanelData = new RibbonRowPanelData();
        }

        //Parameterized Constructor
        public RibbonPanelSourceData(string title, string description, List<ButtonData> ribbonButtonDataList, RibbonFlowPanelData ribbonFlowPanelData, RibbonRowPanelData ribbonRowPanelData)
        {
            Title = title;
            Description = description;
            // Unlike the default constructor, these arguments can be null, and the tab builder
            // loops over all three lists without checks.
            RibbonButtonDataList = ribbonButtonDataList;
            RibbonFlowPanelData = ribbonFlowPanelData;
            RibbonRowPanelData = ribbonRowPanelData;
        }
    }
    
    
    // RibbonFlowPanel object
    [Serializable]
    public class RibbonFlowPanelData
    {
        // List of buttons in the panel
        [XmlArray("Buttons")]
        public List<ButtonData> RibbonButtonDataList = new List<ButtonData>();

        //Default Constructor
        public RibbonFlowPanelData()
        {
        }
    }

    // RibbonRowPanel object
    [Serializable]
    public class RibbonRowPanelData
    {
        // List of buttons in the panel
        [XmlArray("Buttons")]
        public List<ButtonData> RibbonButtonDataList = new List<ButtonData>();

        //Default Constructor
        public RibbonRowPanelData()
        {
        }
    }

    // Button object
    [Serializable]
    public class ButtonData
    {
        // Text of the button
        [XmlAttribute("Text")]
        public string Text { get; set; }

        // CommandParameter string to associate with the button
        [XmlElement("CommandParameter")]
        public string CommandParameter { get; set; }

        // Command type -> Script, Application, URL
        [XmlElement("CommandType")]
        public string CommandType { get; set; }

        // Path to the help file to associate with the button
        [XmlElement("HelpSource")]
        public string HelpSource { get; set; }

        // The HTML anchor within the help file to use when navigating
        [XmlElement("HelpTopic")]
        public string HelpTopic { get; set; }

        // Path to the image file to associate with the button
        [XmlElement("Image")]
        public string Image { get; set; }

        // Path to the large image file to associate with the button
        [XmlElement("LargeImage")]
        public string LargeImage { get; set; }

        // Determines the orientation of the button Ex: Horizontal, Vertical
        [XmlElement("Orientation")]
        public string Orientation { get; set; }

        // Determines the size of the button Ex: Large, Medium, Small
        [XmlElement("Size")]
        public string Size { get; set; }

        // Determines if the button shows text
        [XmlElement("ShowText")]
        public bool ShowText { get; set; }

        // ToolTipData object for Hover Event
        [XmlElement("ToolTipData")]
        public ToolTipData ToolTipData { get; set; }

        /// <summary>
        /// Every string starts empty rather than null, so IsNullOrWhiteSpace checks and string
        /// compares in the builder work for elements left out of the XML.
        /// </summary>
        public ButtonData()
        {
            Text = "Button Text";
            CommandParameter = "";
            CommandType = "";
            HelpSource = "";
            HelpTopic = "";
            Image = "";
            LargeImage = "";
            Orientation = "";
            Size = "";
            // ShowText defaults to true when the element is absent; a bool element present in the
            // XML must be true or false, otherwise deserialising fails.
            ShowText = true;
            // A default ToolTipData means every button gets a tooltip even without a ToolTipData
            // element, titled ToolTip Title.
            ToolTipData = new ToolTipData();
        }

        /// <summary>
        /// showText is optional and comes last, so the parameter order here differs from the order
        /// the properties are declared in.
        /// </summary>
        public ButtonData(
            string commandParameter,
            string commandType,
            string helpSource,
            string helpTopic,
            string image,
            string largeImage,
            string orientation,
            string size,
            string text,
            ToolTipData toolTipData,
            bool showText = true
        )
        {
            CommandParameter = commandParameter;
            CommandType = commandType;
            HelpSource = helpSource;
            HelpTopic = helpTopic;
            Image = image;
            LargeImage = largeImage;
            Orientation = orientation;
            Size = size;
            Text = text;
            ToolTipData = toolTipData;
            ShowText = showText;
        }
    }

    // ToolTipData object
    [Serializable]
    public class ToolTipData
    {
        // Title of the tool tip
        [XmlAttribute("Title")]
        public string Title { get; set; }

        // Command associated with the tool tip
        [XmlElement("Command")]
        public string Command { get; set; }

        // Text content for the tool tip
        [XmlElement("Content")]
        public string Content { get; set; }

        // Expanded content for longer descriptions or instructions
        [XmlElement("ExpandedContent")]
        public string ExpandedContent { get; set; }

        // Path to the image associated with the expanded content
        [XmlElement("ExpandedImage")]
        public string ExpandedImage { get; set; }

        // Path to the video file for help
        [XmlElement("ExpandedVideo")]
        public string ExpandedVideo { get; set; }

        // Path to the help source file for further help
        [XmlElement("HelpSource")]
        public string HelpSource { get; set; }

        // Anchor within the help source file for navigation
        [XmlElement("HelpTopic")]
        public string HelpTopic { get; set; }

        // Image associated with the tool tip (content)
        [XmlElement("Image")]
        public string Image { get; set; }

        // Determines if help is enabled for the tool tip
        [XmlElement("IsHelpEnabled")]
        public bool IsHelpEnabled { get; set; }

        /// <summary>
        /// Empty strings keep the optional image, video and help branches in the tooltip builder
        /// switched off when the XML leaves them out.
        /// </summary>
        public ToolTipData()
        {
            Title = "ToolTip Title";
            Command = "";
            Content = "";
            ExpandedContent = "";
            ExpandedImage = "";
            ExpandedVideo = "";
            HelpSource = "";
            HelpTopic = "";
            Image = "";
            // Help is off by default when deserialised, though the parameterized constructor below
            // defaults it to on.
            IsHelpEnabled = false;
        }

        /// <summary>
        /// title comes after the other strings and isHelpEnabled defaults to true, unlike the
        /// parameterless constructor.
        /// </summary>
        public ToolTipData(
            string command,
            string content,
            string expandedContent,
            string expandedImage,
            string expandedVideo,
            string helpSource,
            string helpTopic,
            string image,
            string title,
            bool isHelpEnabled = true)
        {
            Command = command;
            Content = content;
            ExpandedContent = expandedContent;
            ExpandedImage = expandedImage;
            ExpandedVideo = expandedVideo;
            HelpSource = helpSource;
            HelpTopic = helpTopic;
            Image = image;
            Title = title;
            IsHelpEnabled = isHelpEnabled;
        }
    }
}

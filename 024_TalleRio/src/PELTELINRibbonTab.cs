using System;
using System.Windows;
using System.Drawing;
using System.Collections.Generic; 

using System.IO;

using System.Windows.Forms;
using System.Windows.Media;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

using System.Windows.Media.Imaging;

using Autodesk.Windows;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;

using AcApp = Autodesk.AutoCAD.ApplicationServices.Application;
using GIntColor = Autodesk.AutoCAD.GraphicsInterface.Color;
using Color = System.Drawing.Color;


using System.Linq;
using System.Security.Cryptography;
using System.Globalization;

using PELTELIN.CADD.Common;

using TalleRio.Data_Loaders;
using TalleRio.Data_Classes;

namespace TalleRio
{
    /// <summary>
    /// Loaded by AutoCAD as the plug-in's extension application, so Initialize builds the tab as
    /// soon as the assembly loads; the TalleRio command can rebuild it after RemoveTalleRio.
    /// </summary>
    public class PELTELINRibbonTab : IExtensionApplication
    {
        /// <summary>
        /// This Id is the only key used to find the tab again, both to skip a second creation and
        /// to remove it, so it must stay the same in both commands.
        /// </summary>
        private const string PELTELINRibbonTabId = "PELTELIN_RIBBON_TAB_ID"; 

        [CommandMethod("TalleRio")]
        public void CreatePELTELINRibbon()
        {
            bool foundTab = false;

            // Get a pointer to the ribbon.
            RibbonControl ribbon = RibbonServices.RibbonPaletteSet.RibbonControl;

            // Iterate through the tabs, checking the tab IDs for our PELTELINRibbonTab id.
            foreach (RibbonTab tab in ribbon.Tabs)
            {
                // Equals is called on tab.Id, so a tab with a null Id would throw here; the remove
                // command compares with == and does not.
                if (tab.Id.Equals(PELTELINRibbonTabId))
                {
                    // If found, exit the loop.
                    foundTab = true;
                    // Leaving at the first match means at most one tab is recognised, and a
                    // repeated command never adds a duplicate tab.
                    break;
                }
            }

            // If the PELTELINRibbonTab does not exist, create it.
            if (!foundTab)
            {
                // Title, Id and tear-off are set in code here; the Id, Title and
                // AllowTearOffContextualPanels read from the XML root are not used for the tab.
                RibbonTab newTab = new RibbonTab();
                newTab.AllowTearOffContextualPanels = true;
                newTab.Title = "PELTELIN";
                newTab.Id = PELTELINRibbonTabId;

                // Add the new tab to the ribbon.
                ribbon.Tabs.Add(newTab);

                // Function to create the PELTELINRibbonTab is called.
                CreatePELTELINRibbonTab(newTab);
            }
        }

        [CommandMethod("RemoveTalleRio")]
        public void RemovePELTELINRibbon()
        {
            // Get a pointer to the ribbon.
            RibbonControl ribbon = RibbonServices.RibbonPaletteSet.RibbonControl;

            // Iterate through the tabs, checking the tab IDs for our PELTELINRibbonTab id.
            foreach (RibbonTab tab in ribbon.Tabs)
            {
                // The loop ends right after Remove, which keeps the foreach from going on over a
                // collection that has just changed.
                if (tab.Id == PELTELINRibbonTabId)
                {
                    // If found, remove it from the Ribbon.
                    ribbon.Tabs.Remove(tab);
                    break;
                }
            }
        }

        public void CreatePELTELINRibbonTab(RibbonTab ribbonTab)
        {
            // The XML is read each time the tab is created, so edits to the file show up after
            // RemoveTalleRio and TalleRio without reloading the plug-in.
            RibbonTabData ribbonTabData = PELTELINRibbonTabXMLLoader.DeserializePELTELINRibbonTabXMLFile(System.IO.Path.Combine(ExecutionDirectory, "PELTELINRibbonTab.xml"), FileAccess.Read);
            foreach (RibbonPanelSourceData ribbonPanelSourceData in ribbonTabData.RibbonPanelData.RibbonPanelSourceDataList)
            {
                // Create a new RibbonPanelSource
                RibbonPanelSource ribbonPanelSource = new RibbonPanelSource();
                ribbonPanelSource.Title = ribbonPanelSourceData.Title;

                // Buttons listed directly under the SubPanel go first, followed by the MainPanel
                // flow panel, then a break, then the SlideOutPanel buttons.
                foreach (ButtonData buttonData in ribbonPanelSourceData.RibbonButtonDataList)
                {
                    // Create a ribbon button
                    RibbonButton ribbonButton = CreateRibbonButton(buttonData);

                    // Create the tooltip, that will show on the Hover event within the button...
                    RibbonToolTip ribbonToolTip = CreateRibbonToolTip(buttonData.ToolTipData);
                    ribbonButton.ToolTip = ribbonToolTip;

                    // Add the button to the ribbon panel source that will serve as the source for a ribbon panel
                    ribbonPanelSource.Items.Add(ribbonButton);
                }

                // The flow panel is added even when MainPanel has no buttons, so every panel holds
                // one flow panel before the break.
                RibbonFlowPanel ribbonFlowPanel = new RibbonFlowPanel();
                foreach (ButtonData buttonData in ribbonPanelSourceData.RibbonFlowPanelData.RibbonButtonDataList)
                {
                    // Create a ribbon button
                    RibbonButton ribbonButton = CreateRibbonButton(buttonData);

                    // Create the tooltip, that will show on the Hover event within the button...
                    RibbonToolTip ribbonToolTip = CreateRibbonToolTip(buttonData.ToolTipData);
                    ribbonButton.ToolTip = ribbonToolTip;

                    ribbonFlowPanel.Items.Add(ribbonButton);
                }
                ribbonPanelSource.Items.Add(ribbonFlowPanel);

                // Items after a RibbonPanelBreak are shown in the slide-out part of the panel,
                // which is why the SlideOutPanel buttons are added only after it.
                ribbonPanelSource.Items.Add(new RibbonPanelBreak());

                RibbonFlowPanel ribbonRowPanel = new RibbonFlowPanel();
                foreach (ButtonData buttonData in ribbonPanelSourceData.RibbonRowPanelData.RibbonButtonDataList)
                {
                    // Create another ribbon button
                    RibbonButton ribbonButton = CreateRibbonButton(buttonData);

                    // Create the tooltip, that will show on the Hover event within the button...
                    RibbonToolTip ribbonToolTip = CreateRibbonToolTip(buttonData.ToolTipData);
                    ribbonButton.ToolTip = ribbonToolTip;

                    // Add the button to the row panel
                    ribbonRowPanel.Items.Add(ribbonButton);
                }
                ribbonPanelSource.Items.Add(ribbonRowPanel);

                // Create a ribbon panel and associate the ribbon panel source with it
                RibbonPanel ribbonPanel = new RibbonPanel();
                ribbonPanel.Source = ribbonPanelSource;

                // Add the ribbon panel to the tab
                ribbonTab.Panels.Add(ribbonPanel);
            }
        }

        /// <summary>
        /// Create the Ribbon Button
        /// </summary>
        /// <param name="buttonData"></param>
        /// <returns></returns>
        private RibbonButton CreateRibbonButton(ButtonData buttonData)
        {
            RibbonButton ribbonButton = new RibbonButton();
            ribbonButton.Text = buttonData.Text;

            // cmd.Parameter = Format parameters for AutoLISP, followed by a trailing space.
            if (buttonData.CommandType == "Application")
            {
                // The relative path from the XML is resolved against AppsDirectory and written
                // back into buttonData, so calling this twice on the same object would combine it
                // twice.
                buttonData.CommandParameter = Path.Combine(AppsDirectory, buttonData.CommandParameter);

                // Backslashes are doubled because AutoLISP reads a backslash inside a string as an
                // escape; for example C:\A\b.exe becomes (startapp "C:\\A\\b.exe").
                ribbonButton.CommandParameter = "(startapp \"" + buttonData.CommandParameter.Replace(@"\", @"\\") + "\") ";
            }
            else if (buttonData.CommandType == "URL")
            {
                ribbonButton.CommandParameter = "Browser \"" + buttonData.CommandParameter + "\" ";
            }
            else
            {
                // The trailing space acts as Enter so the command runs once the handler sends it;
                // any CommandType other than Application or URL is sent unchanged, as a script.
                ribbonButton.CommandParameter = buttonData.CommandParameter + " ";
            }

            if (!string.IsNullOrWhiteSpace(buttonData.HelpSource))
            {
                Uri uri;
                // Only values starting with http: count as web addresses, case ignored; https: and
                // others are treated as file names inside HelpDirectory.
                if (buttonData.HelpSource.StartsWith("http:", true, CultureInfo.CurrentCulture))
                {
                    uri = new Uri(buttonData.HelpSource, UriKind.RelativeOrAbsolute);
                }
                else
                {
                    uri = new Uri(Path.Combine(HelpDirectory, buttonData.HelpSource), UriKind.RelativeOrAbsolute);
                }
                ribbonButton.HelpSource = uri;
                ribbonButton.HelpTopic = buttonData.HelpTopic;
            }

                if (!string.IsNullOrWhiteSpace(buttonData.Image)) ribbonButton.Image = getBitmap(Path.Combine(ImageDirectory, buttonData.Image));

                if (!string.IsNullOrWhiteSpace(buttonData.LargeImage)) ribbonButton.LargeImage = getBitmap(Path.Combine(ImageDirectory, buttonData.LargeImage));

                // Any Orientation or Size other than Vertical or Large, including empty, leaves
                // the button's defaults.
                if (buttonData.Orientation == "Vertical")
                    ribbonButton.Orientation = System.Windows.Controls.Orientation.Vertical;

                if (buttonData.Size == "Large")
                    ribbonButton.Size = RibbonItemSize.Large;
                ribbonButton.ShowText = buttonData.ShowText;

                // Assign the AdskCommandHandler as the CommandHandler of the button.
                ribbonButton.CommandHandler = new AdskCommandHandler();
                // This overrides the ShowText value copied from the XML, so text is always shown.
                ribbonButton.ShowText = true;

            return ribbonButton;
        }


        /// <summary>
        /// Create the RibbonToolTip with toolTipData provided.
        /// </summary>
        /// <param name="toolTipData"></param>
        /// <returns></returns>
        private RibbonToolTip CreateRibbonToolTip(ToolTipData toolTipData)
        {
            RibbonToolTip ribbonToolTip = new RibbonToolTip();
            ribbonToolTip.Title = toolTipData.Title;
            ribbonToolTip.Command = toolTipData.Command;
            ribbonToolTip.Content = toolTipData.Content;
            ribbonToolTip.ExpandedContent = toolTipData.ExpandedContent;

            // Image paths are always taken as relative to ImageDirectory.
            if (!string.IsNullOrWhiteSpace(toolTipData.ExpandedImage)) ribbonToolTip.ExpandedImage = getBitmap(Path.Combine(ImageDirectory, toolTipData.ExpandedImage));

            // ExpandedVideo is passed to Uri unchanged, so it has to be an absolute URI or the
            // constructor throws.
            if (!string.IsNullOrWhiteSpace(toolTipData.ExpandedVideo)) ribbonToolTip.ExpandedVideo = new Uri(toolTipData.ExpandedVideo);

            if (!string.IsNullOrWhiteSpace(toolTipData.HelpSource))
            {
                Uri uri;
                if (toolTipData.HelpSource.StartsWith("http:", true, CultureInfo.CurrentCulture))
                {
                    uri = new Uri(toolTipData.HelpSource, UriKind.RelativeOrAbsolute);
                }
                else
                {
                    uri = new Uri(Path.Combine(HelpDirectory, toolTipData.HelpSource), UriKind.RelativeOrAbsolute);
                }
                ribbonToolTip.HelpSource = uri;
                ribbonToolTip.HelpTopic = toolTipData.HelpTopic;
            }

            if (!string.IsNullOrWhiteSpace(toolTipData.Image)) ribbonToolTip.Image = getBitmap(Path.Combine(ImageDirectory, toolTipData.Image));
            ribbonToolTip.IsHelpEnabled = toolTipData.IsHelpEnabled;

            return ribbonToolTip;
        }


        /// <summary>
        /// Load the image specified by the fileName to use this image as a RibbonButton Image or toolTip Image
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        private BitmapImage getBitmap(string fileName)
        {
            // On a load failure a message is shown and the uninitialised BitmapImage is still
            // returned, so a bad image never stops the ribbon from building.
            BitmapImage bitmapImage = new BitmapImage();
            try
            {
                bitmapImage.BeginInit();
                // new Uri needs an absolute path; fileName is always built from ImageDirectory,
                // which is rooted in the registry location.
                bitmapImage.UriSource = new Uri(fileName);
                bitmapImage.EndInit();
            }
            catch (System.Exception ex)
            {
                System.Windows.Forms.MessageBox.Show("Unable to convert image file to BitMap format.\n\n Error Message: " + ex.Message,
                                                                       "PELTELINRibbonTab.getBitmap()",
                                                                        MessageBoxButtons.OK,
                                                                        MessageBoxIcon.Error);
            }
            return bitmapImage;
        }

        /// <summary>
        /// AutoCAD calls this once on load; tab creation is shared with the command so both paths
        /// skip an existing tab.
        /// </summary>
        public void Initialize()
        {
            CreatePELTELINRibbon();
        }

        public void Terminate()
        {
        }

        /// <summary>
        /// All folders come from the same registry-based root: APPS, then PELTELINRibbonTab, with
        /// Help and Images under it.
        /// </summary>
        private static readonly string AppsDirectory = Path.Combine(PELTELIN2027C3DEnvironment.LocalDirectoryReg, "APPS");
        private static readonly string ExecutionDirectory = Path.Combine(AppsDirectory, "PELTELINRibbonTab");
        private static readonly string HelpDirectory = Path.Combine(ExecutionDirectory, "Help");
        private static readonly string ImageDirectory = Path.Combine(ExecutionDirectory, "Images");
    }
}

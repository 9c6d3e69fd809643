using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;

using Settings = BelneVel.Properties.Settings;
using XmlSerializer = System.Xml.Serialization.XmlSerializer;
using Alignment = Autodesk.Civil.DatabaseServices.Alignment;
using Image = System.Windows.Controls.Image;
using Visibility = System.Windows.Visibility;

namespace BelneVel.Forms
{
    public partial class ToolboxAssembly : UserControl
    {
        /// <summary>
        /// Public so other code can read the alignment picked in ImageAlignment_MouseDown; it is
        /// null until an alignment is picked, and also after a pick that is not an alignment.
        /// </summary>
        public Alignment selAlignment = null;
        /// <summary>
        /// When false, the next closing of the assemblies drop-down keeps the drawing highlight.
        /// cbAssemblies_SelectionChanged sets it to false after a selection, and
        /// cbAssemblies_DropDownClosed sets it back to true after one use.
        /// </summary>
        bool clearHighlight = true;
        /// <summary>
        /// Pixel size passed to BuildPreview as both width and height for all three previews. It
        /// stays 0 until spAll_SizeChanged first sees a width above 10.
        /// </summary>
        int imageWidth = 0;
        /// <summary>
        /// The 40 location buttons: front ones first, then back ones, each ordered by row 0 to 4
        /// and then by column 0 to 3. GetFreePosition scans forward through this order, so changing
        /// it changes which location is offered next after a panel is added.
        /// </summary>
        private List<Button> btnLocations;
        /// <summary>
        /// Name last sent to ZoomAndHighlight while hovering, so moving the mouse within one
        /// drop-down item does not highlight the same assembly again.
        /// </summary>
        string highlightedAssembly = string.Empty;
        /// <summary>
        /// Step text saved when relocation starts and written back to tbStep when the location
        /// popup closes or a relocation target is picked.
        /// </summary>
        string lastStep = string.Empty;

        /// <summary>
        /// Post definitions narrowed to the current assembly's area and width by InRange. All
        /// cascading post combo boxes and the post search list read from this list, not from
        /// xmlPostDefs.
        /// </summary>
        private List<PostDef> postDefFilter;
        /// <summary>
        /// Full set of post definitions, loaded once in the constructor. Every recomputation of
        /// postDefFilter starts from this list.
        /// </summary>
        private List<PostDef> xmlPostDefs;
        /// <summary>
        /// "Relocate" while a panel is being moved to another grid location. popupLocation_Closed
        /// sets it to "Normal", and any value other than "Relocate" counts as normal.
        /// </summary>
        string panelMode = string.Empty;
        /// <summary>
        /// Location text, in the same form as the button contents, of the panel being relocated.
        /// </summary>
        string relocateLocation = string.Empty;

        /// <summary>
        /// Stays true except while buttonPanel_Click runs. While it is false, the installation,
        /// mounting, post state, sign type and option handlers force the defaults chosen from the
        /// first panel's state, and cbMounting_SelectionChanged copies that state onto the post.
        /// </summary>
        private bool IsAssemblyConfirmed = true;
        /// <summary>
        /// Set when a post combo lookup finds no matching definition. cbAssemblies_SelectionChanged
        /// then fills the post fields from the state-based defaults instead of the definition list.
        /// </summary>
        private bool usingDefaultPostSettings = false;



        /// <summary>
        /// Loads SettingsDefault.xml from the executable folder into the shared default settings,
        /// then fills the app list, the search lists, the state lists and the alignment names. If
        /// any step throws, for example when the file is missing and FileMode.Open fails, the catch
        /// logs it and the remaining setup is skipped.
        /// </summary>
        public ToolboxAssembly()
        {
            try
            {
                InitializeComponent();
                string appFolder = ApplicationFolders.AppExecutable + @"\SettingsDefault.xml";
                XmlSerializer xmlSerializer3 = new XmlSerializer(typeof(DefaultSettings));
                // The stream is disposed as soon as deserialization ends, so the file is not held
                // open while the control lives.
                using (var fileStream = new System.IO.FileStream(appFolder, System.IO.FileMode.Open)) 
                    ApplicationStartup.defaultsettings = (DefaultSettings)xmlSerializer3.Deserialize(fileStream);

                // Built by hand because GetFreePosition and the mirror, add and relocate code look
                // buttons up by their Content text and rely on this fixed order.
                btnLocations = new List<Button>();
                btnLocations.Add(btnF00);
                btnLocations.Add(btnF01);
                btnLocations.Add(btnF02);
                btnLocations.Add(btnF03);
                btnLocations.Add(btnF10);
                btnLocations.Add(btnF11);
                btnLocations.Add(btnF12);
                btnLocations.Add(btnF13);
                btnLocations.Add(btnF20);
                btnLocations.Add(btnF21);
                btnLocations.Add(btnF22);
                btnLocations.Add(btnF23);
                btnLocations.Add(btnF30);
                btnLocations.Add(btnF31);
                btnLocations.Add(btnF32);
                btnLocations.Add(btnF33);
                btnLocations.Add(btnF40);
                btnLocations.Add(btnF41);
                btnLocations.Add(btnF42);
                btnLocations.Add(btnF43);
                btnLocations.Add(btnB00);
                btnLocations.Add(btnB01);
                btnLocations.Add(btnB02);
                btnLocations.Add(btnB03);
                btnLocations.Add(btnB10);
                btnLocations.Add(btnB11);
                btnLocations.Add(btnB12);
                btnLocations.Add(btnB13);
                btnLocations.Add(btnB20);
                btnLocations.Add(btnB21);
                btnLocations.Add(btnB22);
                btnLocations.Add(btnB23);
                btnLocations.Add(btnB30);
                btnLocations.Add(btnB31);
                btnLocations.Add(btnB32);
                btnLocations.Add(btnB33);
                btnLocations.Add(btnB40);
                btnLocations.Add(btnB41);
                btnLocations.Add(btnB42);
                btnLocations.Add(btnB43);
                
                // Holding dispatcher processing while many items are added avoids layout and
                // render passes after each Add; processing resumes when the block is disposed.
                using (Dispatcher.DisableProcessing())
                {
                    foreach (string app in PeltelinSigns.appSettings.GetApplications())
                        cbApp.Items.Add(app);
                }
               
                // A ComboBox exposes no TextChanged event, so the routed
                // TextBoxBase.TextChangedEvent raised by the editable box's inner text box is
                // caught here. This lets a typed size that is not in the list still reach
                // CurPanel.PanelSize.
                cbSize.IsEditable = true;
                cbSize.IsReadOnly = false;
                cbSize.AddHandler(TextBoxBase.TextChangedEvent, new TextChangedEventHandler(cbSize_TextChanged));
                SettingsUtility su = new SettingsUtility(false);
                // Folder and default toolbox settings are loaded only once; AddDefaultsLoadedFlag
                // marks that so later constructions skip this block.
                if (!su.FolderSettingsWasLoaded())
                {
                    su.LoadFolderSettings();
                    su.LoadDefaultToolboxSettings();
                    su.AddDefaultsLoadedFlag();
                }
                // The two lists are filled by separate calls, so postDefFilter starts as its own
                // list holding every definition until an assembly narrows it.
                xmlPostDefs = PeltelinSignsXmlPosts.GetPostDefs();
                postDefFilter = PeltelinSignsXmlPosts.GetPostDefs();

                // The search lists start with the first ten definitions, the same cap the filter
                // handlers apply.
                lvPanels.ItemsSource = PeltelinSigns.appSettings.panelDefs.Take<PanelDef>(10);
                lvPosts.ItemsSource = postDefFilter.Take<PostDef>(10);
                
                cbPanelState.ItemsSource = PeltelinSigns.appSettings.GetStateNames();
                cbPostState.ItemsSource = PeltelinSigns.appSettings.GetStateNames();
                AlignmentUtility.SetAlignmentNames(this);
                DataContext = SignsApp.peltelinSigns;
                PeltelinSigns.Mode = "View";
                // When no cell path update is wanted the constructor returns here; in both cases
                // the earlier setup is already complete.
                Settings.Default.updateCellPaths = CheckCellFolderPaths.GetUpdateCellPathsValue;
                if (!Settings.Default.updateCellPaths)
                    return;
                bool itsDone = CheckCellFolderPaths.IsCustomGuidePathDefault
                               && CheckCellFolderPaths.IsPanelBlockPathDefault
                               && CheckCellFolderPaths.IsPostBlockPathDefault;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - ToolboxAssembly: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Lets the user pick an assembly in the drawing. Clearing SelectedItem first means picking
        /// the assembly that is already selected still raises SelectionChanged, and the tool goes
        /// to edit mode only when the picked name is in PeltelinSigns.Assemblies.
        /// </summary>
        private void ImageSelectAssembly_MouseDown(object sender, RoutedEventArgs e)
        {

            if (PromptUserForAssembly(out string assemblyName))
            {
                cbAssemblies.SelectedItem = null;
                if (PeltelinSigns.Assemblies.Any(a => a.Name == assemblyName))
                    cbAssemblies.SelectedItem = PeltelinSigns.Assemblies.First(a => a.Name == assemblyName);
                if (cbAssemblies.SelectedItem != null)
                    SetModeEdit();
            }

        }
        /// <summary>
        /// Prompts for one entity under a document lock and asks PeltelinSigns.GetAssemblyName for
        /// the assembly it belongs to. It returns true as soon as a name is found and false when
        /// nothing usable was picked; on the "not an assembly" path it commits and returns whether
        /// GetAssemblyName still left a non-empty name in the out parameter.
        /// </summary>
        public bool PromptUserForAssembly(out string assemblyName)
        {
            assemblyName = string.Empty;
            Document doc = Active.Document;
            // The lock is needed because the call comes from a WPF event handler outside an
            // AutoCAD command context.
            using (doc.LockDocument())
            {
                using (Transaction trans = Active.Document.TransactionManager.StartTransaction())
                {
                    
                    string entMessage = "Select an assembly";
                    SelectedEntity selectedEntity = PromptForEntityEndingEventHandler.GetEntity(doc, trans, entMessage);
                    if (selectedEntity == null)
                    {
                        Active.InfoMessage("No entity selected, or selected entity could not be processed.");
                        return false;
                    }
                    
                    // The selected object is cast to Drawable only to read its ObjectId; an object
                    // that is not a Drawable throws here and the exception leaves this method.
                    if (PeltelinSigns.GetAssemblyName(((Autodesk.AutoCAD.GraphicsInterface.Drawable)selectedEntity.SelectedObject).Id, out assemblyName))
                    {
                        Active.InfoMessage(string.Format("Selected assembly: {0}", assemblyName));
                        // This return exits before Commit; disposing an uncommitted AutoCAD
                        // transaction aborts it.
                        return true;

                    }
                    else
                    {
                        Active.InfoMessage("Selected entity is not an assembly.");
                    }
                    trans.Commit();
                }
            }
            return !string.IsNullOrEmpty(assemblyName);
        }
       
        /// <summary>
        /// Starts a new assembly: fresh assembly and panel objects, Create mode, an automatic name
        /// and the default "Panel and Post" structure. SetTabView(false) and RefreshPreviews then
        /// update the display for the empty assembly.
        /// </summary>
        private void buttonNew_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                tbStep.Text = "Set assembly settings.";
                ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", true);
                PeltelinSigns.CurAssembly = new SignAssembly();
                PeltelinSigns.CurPanel = new SignPanel();
                PeltelinSigns.Mode = "Create";
                PeltelinSigns.CurAssembly.Name = PeltelinSigns.GetAssemblyNameAuto();
                PeltelinSigns.CurAssembly.Structure = "Panel and Post";
                PeltelinSigns.CurAssembly.CreatedTime = DateTime.Now;
                PeltelinSigns.SetTabView(false);
                RefreshPreviews();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonNew_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Checks the header fields, then opens either the post section (post-only assemblies) or
        /// the panel section. Every check runs before deciding, so all missing fields are
        /// highlighted in red at once, not just the first.
        /// </summary>
        private void buttonAssembly_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                bool missingField = false;
                string message = "";
                if (string.IsNullOrWhiteSpace(tbAssemblyName.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblAssemblyName, "Foreground.Color", false);
                }
                // Trim runs first, so only inner spaces fail: " AB " passes while "A B" sets the
                // message "Remove spaces from name."
                if (tbAssemblyName.Text.Trim().Contains(" "))
                {
                    missingField = true;
                    message = "Remove spaces from name.";
                    ToolboxCommon.HighlightStep(lblAssemblyName, "Foreground.Color", false);
                }
                if (string.IsNullOrWhiteSpace(cbJustification.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblJustification, "Foreground.Color", false);
                }
                if (string.IsNullOrWhiteSpace(cbStructure.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblStructure, "Foreground.Color", false);
                }
                if (missingField)
                {
                    tbStep.Text = "Set required fields before continuing.";
                    // A specific message, currently only the spaces one, takes the place of the
                    // generic prompt.
                    if (message.Trim().Length > 0)
                        tbStep.Text = message;
                    ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", false);
                }
                else if (PeltelinSigns.Mode != "Edit" && PeltelinSigns.Assemblies.Any(a => a.Name.ToLower() == tbAssemblyName.Text.ToLower()))
                {
                    ToolboxCommon.HighlightStep(lblAssemblyName, "Foreground.Color", false);
                    tbStep.Text = "Name already exists.";
                    ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", false);
                }
                else
                {
                    // Post-only assemblies skip panels: the panel expander is hidden, only post
                    // placement is offered, and installations come from postDefFilter with
                    // duplicates removed.
                    if (PeltelinSigns.CurAssembly.IsPostOnly)
                    {
                        SetPanelModeEdit(false);
                        SetPostModeEdit(true);
                        expPanel.Visibility = Visibility.Collapsed;
                        buttonSignPlacement.Visibility = Visibility.Collapsed;
                        buttonPostPlacement.Visibility = Visibility.Visible;
                        cbInstallation.Items.Clear();
                        foreach (string installation in (IEnumerable<string>)postDefFilter.Select<PostDef, string>(a => a.Installation).Distinct<string>().ToList<string>())
                            cbInstallation.Items.Add(installation);
                    }
                    else
                    {
                        expAssembly.IsEnabled = true;
                        expAssembly.IsExpanded = false;
                        expAssembly.Visibility = Visibility.Visible;
                        SetPanelModeEdit(true);
                        SetPostModeEdit(false);
                        expPlacement.Visibility = Visibility.Collapsed;
                        // A panel-only assembly gets an empty SignPost so the post preview shows
                        // no post left over from earlier.
                        if (PeltelinSigns.CurAssembly.IsPanelOnly)
                        {
                            PeltelinSigns.CurAssembly.Post = new SignPost();
                            RefreshPreviewPost();
                        }
                        // The button text and step prompt depend on whether this assembly already
                        // has panels, for example after Open or Copy.
                        if (PeltelinSigns.CurAssembly.Panels.Count == 0)
                        {
                            tbStep.Text = "Add first panel.";
                            buttonAddPanel.Content = "Add First Panel";
                        }
                        else
                        {
                            tbStep.Text = "Add next panel or confirm assembly.";
                            buttonAddPanel.Content = "Add Next Panel";
                        }
                        ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", true);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonAssembly_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Confirms the panels and moves to the post section. It recomputes postDefFilter from the
        /// assembly's area and width, then selects a default installation for the first panel's
        /// state, which starts the mounting, state, sign type and option chain.
        /// </summary>
        private void buttonPanel_Click(object sender, RoutedEventArgs e)
        {
            // Lowered for the whole handler so the SelectionChanged chain started by the
            // installation selection below applies defaults; finally raises it again even when an
            // exception is thrown.
            IsAssemblyConfirmed = false;
            try
            {
                if (PeltelinSigns.CurAssembly.Panels.Count == 0)
                {
                    tbStep.Text = "Add at least one panel to assembly.";
                    ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", false);
                    return;
                }
                else
                {
                    AlignmentUtility.SetAlignmentNames(this);
                    tbStep.Text = "Set post options.";
                    ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", true);
                    // Both the area and width ranges of a definition must hold. A definition whose
                    // bounds for one measure are both 0 places no limit on that measure (see
                    // InRange).
                    postDefFilter = xmlPostDefs.Where(a => InRange(PeltelinSigns.CurAssembly.Area, a.AreaMin, a.AreaMax, a.AreaMinType, a.AreaMaxType) && InRange(PeltelinSigns.CurAssembly.Width, a.WidthMin, a.WidthMax, a.WidthMinType, a.WidthMaxType)).ToList<PostDef>();
                    cbInstallation.Items.Clear();
                    using (Dispatcher.DisableProcessing())
                    {
                        // The installation list is filled from the full xmlPostDefs, one entry per
                        // definition, not from the filtered list.
                        foreach (PostDef xPostDef in xmlPostDefs)
                        {
                            cbInstallation.Items.Add(xPostDef.Installation);
                        }

                        List<PostDefaults> PostDefaultsConfig = PeltelinSignsXmlPosts.GetPostDefaults;
                        // Picks the first PostDefaults entry whose state contains the first
                        // panel's state, ignoring case: a panel state "ab" matches an entry whose
                        // state is "AB" or "XAB". When no entry matches, FirstOrDefault gives
                        // null, reading .installation throws, and the catch below logs it.
                        string defaultInstallation = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).installation;
                        // The default is added when missing so the selection below can always
                        // succeed. Setting SelectedItem raises cbInstallation_SelectionChanged
                        // while IsAssemblyConfirmed is still false.
                        if (!cbInstallation.Items.Contains(defaultInstallation))
                            cbInstallation.Items.Add(defaultInstallation);
                        cbInstallation.SelectedItem = defaultInstallation;
                    }
                    expAssembly.IsEnabled = true;
                    expAssembly.IsExpanded = false;
                    expAssembly.Visibility = Visibility.Visible;
                    SetPanelModeEdit(false);
                    SetPostModeEdit(true);
                    expPlacement.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonPanel_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            finally
            {
                IsAssemblyConfirmed = true;
            }
        }
        /// <summary>
        /// Selects entry in comboBox, adding it first when absent; a blank entry clears the
        /// selection. Items.Add returns the new item's index, so one expression covers both cases:
        /// with items ["A","B"], entry "C" is added at index 2 and selected.
        /// </summary>
        private void AddAndSetToComboBox(string entry, ComboBox comboBox)
        {
            if (string.IsNullOrWhiteSpace(entry))
            {
                comboBox.SelectedItem = null;
            }
            else
            {
                comboBox.SelectedIndex = comboBox.Items.Contains(entry) ? comboBox.Items.IndexOf(entry) : comboBox.Items.Add(entry);
            }
        }

        /// <summary>
        /// Tests value against a definition's bounds. A type of "&gt;" makes the minimum exclusive
        /// and "&lt;" makes the maximum exclusive; any other text makes that bound inclusive.
        /// Example: value 10 with min 10 fails when minType is "&gt;" and passes otherwise.
        /// </summary>
        private bool InRange(double value, int min, int max, string minType, string maxType)
        {
            try
            {
                // Only a pair of zero bounds turns off the test. With min 5 and max 0 the maximum
                // still applies, so any value above 0 fails.
                if (min == 0 && max == 0)
                    return true;
                if (minType == ">")
                {
                    if (value <= min)
                        return false;
                }
                else if (value < min)
                    return false;
                if (maxType == "<")
                {
                    if (value >= max)
                        return false;
                }
                else if (value > max)
                    return false;
                return true;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - InRange: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            return false;
        }

        /// <summary>
        /// Checks the five post fields, then collapses every section except placement and shows the
        /// placement buttons that fit the structure: post only for post-only, sign and post for
        /// panel-and-post, and sign only for any other structure.
        /// </summary>
        private void buttonPost_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                bool missingField = false;
                if (string.IsNullOrWhiteSpace(cbInstallation.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblInstallation, "Foreground.Color", false);
                }
                if (string.IsNullOrWhiteSpace(cbMounting.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblMounting, "Foreground.Color", false);
                }
                if (string.IsNullOrWhiteSpace(cbPostState.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblPostState, "Foreground.Color", false);
                }
                if (string.IsNullOrWhiteSpace(cbSignType.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblSignType, "Foreground.Color", false);
                }
                if (string.IsNullOrWhiteSpace(cbOption.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblOption, "Foreground.Color", false);
                }
                if (missingField)
                {
                    tbStep.Text = "Set required fields before continuing.";
                    ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", false);
                }
                else
                {
                    // Alignment names are reloaded so the placement section lists alignments added
                    // to the drawing since the control was built.
                    AlignmentUtility.SetAlignmentNames(this);
                    expAssembly.IsEnabled = true;
                    expAssembly.IsExpanded = false;
                    expAssembly.Visibility = Visibility.Visible;
                    expPanel.IsEnabled = true;
                    expPanel.IsExpanded = false;
                    expPanel.Visibility = Visibility.Visible;
                    expPost.IsEnabled = true;
                    expPost.IsExpanded = false;
                    expPost.Visibility = Visibility.Visible;
                    expPostPayItems.IsEnabled = true;
                    expPostPayItems.IsExpanded = false;
                    expPostPayItems.Visibility = Visibility.Visible;
                    expPlacement.IsEnabled = true;
                    expPlacement.IsExpanded = true;
                    expPlacement.Visibility = Visibility.Visible;
                    if (PeltelinSigns.CurAssembly.IsPostOnly)
                    {
                        buttonSignPlacement.Visibility = Visibility.Collapsed;
                        buttonPostPlacement.Visibility = Visibility.Visible;
                        tbStep.Text = "Place post.";
                    }
                    else
                    {
                        buttonSignPlacement.Visibility = Visibility.Visible;
                        if (PeltelinSigns.CurAssembly.IsPanelAndPost)
                            buttonPostPlacement.Visibility = Visibility.Visible;
                        else
                            buttonPostPlacement.Visibility = Visibility.Collapsed;
                        tbStep.Text = "Place panel(s) and post.";
                    }
                    ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", true);
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonPost_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Checks the angle box and starts the panel drawing command. A blank angle becomes "0.0";
        /// text that double.TryParse rejects under the current culture stops here with the angle
        /// label highlighted.
        /// </summary>
        private void buttonSignPlacement_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(tbAngle.Text))
                    tbAngle.Text = "0.0";
                else if (!double.TryParse(tbAngle.Text, out double _))
                {
                    ToolboxCommon.HighlightStep(lblAngle, "Foreground.Color", false);
                    tbStep.Text = "Set angle before continuing.";
                    ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", false);
                    return;
                }

                // An assembly without a display name takes its Name, and each panel is stamped
                // with the assembly name before the command runs.
                if (string.IsNullOrWhiteSpace(PeltelinSigns.CurAssembly.DisplayName))
                    PeltelinSigns.CurAssembly.DisplayName = PeltelinSigns.CurAssembly.Name;
                foreach (SignPanel panel in (Collection<SignPanel>)PeltelinSigns.CurAssembly.Panels)
                    panel.AssemblyName = PeltelinSigns.CurAssembly.Name;
                // The command is started by name through Active.ExecCommand; the second argument
                // names this handler.
                Active.ExecCommand("FDOTDRAWPANELENT", "buttonSignPlacement_Click");
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonSignPlacement_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Same angle check as sign placement, then starts the post drawing command; the panels are
        /// not stamped with the assembly name here.
        /// </summary>
        private void buttonPostPlacement_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(tbAngle.Text))
                    tbAngle.Text = "0.0";
                else if (!double.TryParse(tbAngle.Text, out double _))
                {
                    ToolboxCommon.HighlightStep(lblAngle, "Foreground.Color", false);
                    tbStep.Text = "Set angle before continuing.";
                    ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", false);
                    return;
                }
                Active.ExecCommand("FDOTDRAWPOSTENT", "buttonPostPlacement_Click");
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonPostPlacement_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Handles a click on a grid location button in the location popup. Relocating swaps two
        /// panels, View mode shows the panel at the location, and Create or Edit either switch to
        /// the panel already there or move the current unsaved panel to the free location.
        /// </summary>
        private void buttonLocationSelect_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                popupLocation.IsOpen = false;
                Button button = (Button)sender;
                string location = button.Content.ToString();

                // Relocation example: moving the panel at "F(0,0)" to "F(0,1)" sets it to
                // "F(0,1)"; a panel already at "F(0,1)" is moved to "F(0,0)", so the two swap and
                // no location ends up with two panels.
                if (panelMode == "Relocate")
                {
                    tbStep.Text = lastStep;
                    if (PeltelinSigns.CurAssembly.Panels.Any(a => a.Location == relocateLocation))
                    {
                        SignPanel panel1 = PeltelinSigns.CurAssembly.Panels.First(a => a.Location == relocateLocation);
                        SignPanel panel2 = null;
                        if (PeltelinSigns.CurAssembly.Panels.Any(a => a.Location == location))
                            panel2 = PeltelinSigns.CurAssembly.Panels.First(a => a.Location == location);
                        panel1.Location = location;
                        if (panel2 != null)
                            panel2.Location = relocateLocation;
                        PeltelinSigns.CurPanel = panel1;
                        RefreshPreviewPanel();
                        RefreshPreviewAssembly();
                    }
                }
                else if (PeltelinSigns.Mode == "View")
                {
                    // First throws when no panel is at the location; in View mode
                    // SetLocationButtons disables the buttons of empty locations, so only occupied
                    // ones can be clicked.
                    PeltelinSigns.CurPanel = PeltelinSigns.CurAssembly.Panels.First(a => a.Location == location);
                    RefreshPreviewPanel();
                }
                else if (PeltelinSigns.Mode == "Create" || PeltelinSigns.Mode == "Edit")
                {
                    if (PeltelinSigns.CurAssembly.Panels.Any(a => a.Location == location))
                    {
                        PeltelinSigns.CurPanel = PeltelinSigns.CurAssembly.Panels.First(a => a.Location == location);
                    }
                    else
                    {
                        // The location of a panel not yet added only changes here; the panel joins
                        // the assembly's list in buttonAddPanel_Click.
                        PeltelinSigns.CurPanel.Location = location;
                        tbLocation.Text = location;
                    }
                    RefreshPreviewPanel();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonLocationSelect_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Opens the panel search popup; popupPanelSearch_Opened then moves keyboard focus to its
        /// filter box.
        /// </summary>
        private void buttonPanelSearch_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                popupPanelSearch.IsOpen = true;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonPanelSearch_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        // The search lists show the first ten definitions that match the filter text.
        private void tbPanelFilter_TextChanged(object sender, TextChangedEventArgs e)
        {
            lvPanels.ItemsSource = PeltelinSigns.appSettings.panelDefs.Where(a => a.Matches(tbPanelFilter.Text)).Take(10).ToList();
        }

        /// <summary>
        /// Filters postDefFilter, so the post search shows only definitions that already fit the
        /// assembly's area and width.
        /// </summary>
        private void tbPostFilter_TextChanged(object sender, TextChangedEventArgs e)
        {
            lvPosts.ItemsSource = postDefFilter.Where(a => a.Matches(tbPostFilter.Text)).Take(10).ToList();
        }

        /// <summary>
        /// Copies a picked panel definition into the panel combo boxes and closes the popup.
        /// Setting cbApp and cbClass text sets off their SelectionChanged handlers, which refill
        /// the class and name lists before the name loop below runs.
        /// </summary>
        private void lvPanels_MouseClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (sender == null)
                    return;
                popupPanelSearch.IsOpen = false;
                ListViewItem listViewItem1 = (ListViewItem)sender;
                PanelDef content = (PanelDef)listViewItem1.Content;
                cbApp.Text = content.App;
                cbClass.Text = content.ClassName;
                // The loop keeps the last item containing PanelName, not the first: with PanelName
                // "R1" and items "R1 [a]" then "R1-1 [b]", "R1-1 [b]" is chosen because it also
                // contains "R1".
                for (int index = 0; index < (cbName.Items).Count; ++index)
                {
                    if (cbName.Items[index].ToString().Contains(content.PanelName))
                        cbName.Text = cbName.Items[index].ToString();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - lvPanels_MouseClick: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Checks the panel fields, including each text field whose flag in CurPanel.FieldsUsed is
        /// set (six flags, one per field), then stores CurPanel in the assembly and starts a new
        /// panel of the same class at the next free location.
        /// </summary>
        private void buttonAddPanel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                bool missingField = false;
                if (string.IsNullOrWhiteSpace(tbLocation.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblLocation, "Foreground.Color", false);
                }
                if (string.IsNullOrWhiteSpace(cbApp.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblApp, "Foreground.Color", false);
                }
                if (string.IsNullOrWhiteSpace(cbClass.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblClass, "Foreground.Color", false);
                }
                if (string.IsNullOrWhiteSpace(cbName.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblName, "Foreground.Color", false);
                }
                if (string.IsNullOrWhiteSpace(cbPanelState.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblPanelState, "Foreground.Color", false);
                }
                if (PeltelinSigns.CurPanel.FieldsUsed[0] && string.IsNullOrWhiteSpace(tbField1.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblField1, "Foreground.Color", false);
                }
                if (PeltelinSigns.CurPanel.FieldsUsed[1] && string.IsNullOrWhiteSpace(tbField2.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblField2, "Foreground.Color", false);
                }
                if (PeltelinSigns.CurPanel.FieldsUsed[2] && string.IsNullOrWhiteSpace(tbField3.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblField3, "Foreground.Color", false);
                }
                if (PeltelinSigns.CurPanel.FieldsUsed[3] && string.IsNullOrWhiteSpace(tbField4.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblField4, "Foreground.Color", false);
                }
                if (PeltelinSigns.CurPanel.FieldsUsed[4] && string.IsNullOrWhiteSpace(tbField5.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblField5, "Foreground.Color", false);
                }
                if (PeltelinSigns.CurPanel.FieldsUsed[5] && string.IsNullOrWhiteSpace(tbField6.Text))
                {
                    missingField = true;
                    ToolboxCommon.HighlightStep(lblField6, "Foreground.Color", false);
                }
                if (missingField)
                {
                    tbStep.Text = "Set required fields before continuing.";
                    ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", false);
                }
                else
                {
                    // A panel already at this location is replaced, so each location holds at most
                    // one panel.
                    if (PeltelinSigns.CurAssembly.Panels.Any(a => a.Location == PeltelinSigns.CurPanel.Location))
                        PeltelinSigns.CurAssembly.Panels.Remove(PeltelinSigns.CurAssembly.Panels.First(a => a.Location == PeltelinSigns.CurPanel.Location));
                    Button btn = btnLocations.Find(a => a.Content.ToString() == tbLocation.Text);
                    // The brush is turned green before GetFreePosition runs, since that method
                    // treats green locations as taken and so skips the location just filled.
                    btn.BorderBrush = Brushes.Green;
                    PeltelinSigns.CurAssembly.Panels.Add(PeltelinSigns.CurPanel);
                    string location = PeltelinSigns.CurPanel.Location;
                    string panelClass = PeltelinSigns.CurPanel.PanelClass;
                    PeltelinSigns.CurPanel = new SignPanel();
                    // Only the panel class carries over to the next panel; app, name, size and
                    // state start empty on the new SignPanel.
                    PeltelinSigns.CurPanel.PanelClass = panelClass;
                    PeltelinSigns.CurPanel.Location = GetFreePosition(location);
                    if (PeltelinSigns.CurAssembly.Panels.Count == 0)
                    {
                        tbStep.Text = "Add first panel.";
                        buttonAddPanel.Content = "Add First Panel";
                    }
                    else
                    {
                        tbStep.Text = "Add next panel or confirm assembly.";
                        buttonAddPanel.Content = "Add Next Panel";
                    }
                    ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", true);
                    RefreshPreviewAssembly();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonAddPanel_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Refills the class list for the chosen app, keeping the previous class when the new app
        /// also offers it. Size and state are cleared only when the user changed the app through
        /// the control (focused or drop-down open), so programmatic changes from a search pick or a
        /// loaded assembly keep them.
        /// </summary>
        private void cbApp_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // The class is read before Items.Clear, which drops the selection.
                string selClass = cbClass.SelectedItem == null ? string.Empty : cbClass.SelectedItem.ToString();
                cbClass.Items.Clear();
                if (cbApp.SelectedItem == null)
                    return;
                using (Dispatcher.DisableProcessing())
                {
                    foreach (string item in (IEnumerable<string>)PeltelinSigns.appSettings.GetClasses(cbApp.SelectedItem.ToString()))
                        cbClass.Items.Add(item);
                    if (!string.IsNullOrEmpty(selClass) && cbClass.Items.Contains(selClass))
                        cbClass.Text = selClass;
                }
                if (cbApp.IsFocused || cbApp.IsDropDownOpen)
                {
                    PeltelinSigns.CurPanel.PanelSize = string.Empty;
                    cbPanelState.SelectedItem = null;
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbApp_SelectionChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Lists the panel names for the chosen app and class as "name [description]" entries in
        /// natural order, so "R2" sorts before "R10" where a plain string sort would put "R10"
        /// first.
        /// </summary>
        private void cbClass_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                cbName.Items.Clear();
                if (cbClass.SelectedItem == null)
                    return;
                using (Dispatcher.DisableProcessing())
                {
                    List<string> stringList = new List<string>();
                    // cbApp.SelectedItem is read without a null check; when it is null the
                    // exception is logged by the catch.
                    string app = cbApp.SelectedItem.ToString();
                    string panelClass = cbClass.SelectedItem.ToString();
                    List<PanelDef> panelNameDefs = PeltelinSigns.appSettings.GetPanelNameDefs(app, panelClass);
                    foreach (PanelDef panelDef in panelNameDefs)
                        stringList.Add(panelDef.PanelName + " [" + panelDef.PanelDesc + "]");
                    List<string> list = stringList.OrderBy<string, string>(x => x, new Common.Forms.NaturalStringComparer()).ToList<string>();
                    foreach (string item in list)
                        cbName.Items.Add(item);
                }
                if (cbClass.IsFocused || cbClass.IsDropDownOpen)
                {
                    PeltelinSigns.CurPanel.PanelSize = string.Empty;
                    cbPanelState.SelectedItem = null;
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbClass_SelectionChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Splits the chosen "name [description]" entry, stores both parts on CurPanel, loads the
        /// matching definition's sizes and refreshes the panel preview. The IsInitialized check
        /// skips events raised while the XAML is still loading.
        /// </summary>
        private void cbName_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!IsInitialized)
                return;
            try
            {
                cbSize.Items.Clear();
                if (cbName.SelectedItem == null)
                {
                    imgPanel.Source = null;
                    gbPanel.Visibility = Visibility.Collapsed;
                }
                else
                {
                    string cbNameText = cbName.SelectedItem.ToString();
                    string cbNameDesc = string.Empty;
                    // Example: "R1-1 [Desc]" splits into "R1-1 " and "Desc]", giving name "R1-1"
                    // and description "[Desc]". An entry without '[' keeps the whole text as the
                    // name and leaves the old description on CurPanel.
                    var cbNameTextArr = cbName.SelectedItem.ToString().Split('[');
                    if (cbNameTextArr.Length > 1)
                    {
                        cbNameText = cbNameTextArr[0].Trim();
                        cbNameDesc = "[" + cbNameTextArr[1].Trim();
                    }
                    // The definition is found by app, class and name with surrounding spaces
                    // ignored; when none matches, the size list stays empty.
                    PanelDef panelDef = PeltelinSigns.appSettings.panelDefs.Find(a => a.App.Trim() == cbApp.SelectedItem.ToString().Trim()
                                                                                    && a.ClassName.Trim() == cbClass.SelectedItem.ToString().Trim()
                                                                                    && a.PanelName.Trim() == cbNameText.Trim());
                    PeltelinSigns.CurPanel.PanelNameDesc = cbName.SelectedItem.ToString();
                    PeltelinSigns.CurPanel.PanelName = cbNameText;
                    if (cbNameTextArr.Length > 1)
                    {
                        PeltelinSigns.CurPanel.PanelDescription = cbNameDesc;
                    }
                    
                    if (panelDef != null)
                    {
                        using (Dispatcher.DisableProcessing())
                        {
                            foreach (string size in panelDef.Sizes)
                                cbSize.Items.Add(size);
                            // A definition with no sizes shows "N/A" so the size box is never left
                            // with an empty list.
                            if (cbSize.Items.Count == 0)
                                cbSize.Items.Add("N/A");
                        }
                    }
                    if (cbName.IsFocused || cbName.IsDropDownOpen)
                    {
                        PeltelinSigns.CurPanel.PanelSize = string.Empty;
                        cbPanelState.SelectedItem = null;
                    }
                    RefreshPreviewPanel();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbName_SelectionChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Copies the size box text into CurPanel.PanelSize on every change, typed or chosen; it is
        /// registered in the constructor.
        /// </summary>
        private void cbSize_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (!(sender is ComboBox comboBox))
                return;
            PeltelinSigns.CurPanel.PanelSize = comboBox.Text;
        }

        private void buttonPostSearch_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                popupPostSearch.IsOpen = true;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonPostSearch_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Copies a picked post definition into the five post combo boxes and the pay item box,
        /// then closes the popup. Setting each Text can raise that box's SelectionChanged handler,
        /// which refills the boxes that follow it.
        /// </summary>
        private void lvPosts_MouseClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (sender == null)
                    return;
                popupPostSearch.IsOpen = false;
                ListViewItem listViewItem = (ListViewItem)sender;
                PostDef content = (PostDef)listViewItem.Content;
                cbInstallation.Text = content.Installation;
                cbMounting.Text = content.Mounting;
                cbPostState.Text = content.State;
                cbSignType.Text = content.SignType;
                cbOption.Text = content.Option;
                
                tbPayItem.Text = content.PayItem;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - lvPanels_MouseClick: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Refills mountings for the chosen installation from postDefFilter. No match marks
        /// usingDefaultPostSettings, and when the mounting list is empty or buttonPanel_Click is
        /// running (and the assembly has panels) it selects the state-based default mounting.
        /// </summary>
        private void cbInstallation_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The default flag is cleared first; each later handler in the chain can set it again.
            if (!IsInitialized) return;
            usingDefaultPostSettings = false;
            try
            {
                cbMounting.Items.Clear();
                if (cbInstallation.SelectedItem == null)
                {
                    LoggerUtility.Log("cbInstallation is null");
                    return;
                }
                
                // Installation is compared exactly here, while the later handlers in the chain use
                // case-insensitive Contains.
                List<string> list = postDefFilter.Where(a => a.Installation == cbInstallation.SelectedItem.ToString()).Select(a => a.Mounting).Distinct().ToList();
                if (list.Count == 0)
                    usingDefaultPostSettings = true;

                using (Dispatcher.DisableProcessing())
                {
                    cbMounting.Items.Clear();
                    foreach (string str in list)
                        cbMounting.Items.Add(str);
                    
                    if ((!IsAssemblyConfirmed || cbMounting.Items.Count == 0) && PeltelinSigns.CurAssembly.Panels.Count > 0)
                    {
                        
                        List<PostDefaults> PostDefaultsConfig = PeltelinSignsXmlPosts.GetPostDefaults;
                        // Like the other default lookups, this match uses a case-insensitive
                        // Contains on the first panel's state.
                        string mounting = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).mounting;
                        if (!cbMounting.Items.Contains(mounting))
                            cbMounting.Items.Add(mounting);
                        // Selecting the mounting raises cbMounting_SelectionChanged, which carries
                        // the chain on to sign types.
                        cbMounting.SelectedItem = mounting;
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbInstallation_SelectionChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Fills comboBox with options and selects the one equal to selectedOption, ignoring case.
        /// When none matches, an error box names the value and the xml file, and nothing is
        /// selected.
        /// </summary>
        private void InitializeComboBox(ComboBox comboBox, List<string> options, string selectedOption)
        {
            comboBox.Items.Clear();
            foreach (string option in options)
                comboBox.Items.Add(option);

            string matchedOption = options.FirstOrDefault(a => a.Equals(selectedOption, StringComparison.OrdinalIgnoreCase));
            if (matchedOption != null)
            {
                comboBox.SelectedItem = matchedOption;
            }
            else 
            {
                MessageBox.Show($"Invalid default option: \"{selectedOption}\" in Peltelin.Signs.xml", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Continues the post chain after a mounting change. While buttonPanel_Click runs, the post
        /// state is first set to the first panel's state in upper case; then the post state handler
        /// is called directly to refill sign types for the new mounting.
        /// </summary>
        private void cbMounting_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!IsInitialized) return;
            if (cbInstallation.SelectedItem == null) return;
            try
            {
                if (!IsAssemblyConfirmed)
                {
                    PeltelinSigns.CurAssembly.Post.State = PeltelinSigns.CurAssembly.Panels[0].State.ToUpper();
                }
                cbPostState_SelectionChanged(sender, e);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbMounting_SelectionChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Refills sign types for the current installation, mounting and post state. All three must
        /// be selected; the match is case-insensitive Contains, so a selected mounting "single"
        /// also matches a definition mounting "Single Column".
        /// </summary>
        private void cbPostState_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!IsInitialized) return;
            if (cbInstallation.SelectedItem == null || cbMounting.SelectedItem == null || cbPostState.SelectedItem == null)
                return;

            try
            {
                List<string> list = postDefFilter.Where(a => a.Installation.ToLower().Contains(cbInstallation.SelectedItem.ToString().ToLower())
                                                                    && a.Mounting.ToLower().Contains(cbMounting.SelectedItem.ToString().ToLower())
                                                                    && a.State.ToLower().Contains(cbPostState.SelectedItem.ToString().ToLower())).Select(a => a.SignType).Distinct().ToList();
                if (list.Count == 0)
                    usingDefaultPostSettings = true;

                using (Dispatcher.DisableProcessing())
                {
                    cbSignType.Items.Clear();
                    foreach (string str in list)
                        cbSignType.Items.Add(str);

                    // A default sign type is forced only while buttonPanel_Click runs or when no
                    // definition matched, and only when the assembly has at least one panel to
                    // take a state from.
                    if (!IsAssemblyConfirmed || cbSignType.Items.Count == 0)
                    {
                        List<PostDefaults> PostDefaultsConfig = PeltelinSignsXmlPosts.GetPostDefaults;

                        if (PeltelinSigns.CurAssembly.Panels.Count > 0)
                        {


                            string signType = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).signtype;
                            if (!cbSignType.Items.Contains(signType))
                                cbSignType.Items.Add(signType);
                            cbSignType.SelectedItem = signType;

                        }

                    }

                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbPostState_SelectionChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Last step before option: refills options from definitions matching all four earlier
        /// choices by case-insensitive Contains. Unlike its neighbours it has no IsInitialized
        /// guard; the null checks stop it during loading.
        /// </summary>
        private void cbSignType_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                if (cbInstallation.SelectedItem == null || cbMounting.SelectedItem == null || cbPostState.SelectedItem == null || cbSignType.SelectedItem == null)
                    return;
                List<string> list = postDefFilter.Where(a => a.Installation.ToLower().Contains(cbInstallation.SelectedItem.ToString().ToLower())
                                                                    && a.Mounting.ToLower().Contains(cbMounting.SelectedItem.ToString().ToLower())
                                                                    && a.State.ToLower().Contains(cbPostState.SelectedItem.ToString().ToLower())
                                                                    && a.SignType.ToLower().Contains(cbSignType.SelectedItem.ToString().ToLower())).Select(a => a.Option).Distinct().ToList();
                if (list.Count == 0)
                    usingDefaultPostSettings = true;

                using (Dispatcher.DisableProcessing())
                {
                    cbOption.Items.Clear();
                    foreach (string str in list)
                        cbOption.Items.Add(str);

                    // This tests list.Count rather than cbOption.Items.Count; after the refill
                    // both equal the number of matched options.
                    if (!IsAssemblyConfirmed || list.Count == 0)
                    {
                        
                        List<PostDefaults> PostDefaultsConfig = PeltelinSignsXmlPosts.GetPostDefaults;
                        if (PeltelinSigns.CurAssembly.Panels.Count > 0)
                        {


                            string option = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).option;
                            if (!cbOption.Items.Contains(option))
                                cbOption.Items.Add(option);
                            cbOption.SelectedItem = option;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbSignType_SelectionChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Event wrapper; the parameterless overload is also called from buttonCopy_Click to
        /// rebuild the post data for a copied assembly.
        /// </summary>
        private void cbOptions_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!IsInitialized) return;
            cbOptions_SelectionChanged();
        }
        /// <summary>
        /// Finds the one post definition matching all five choices exactly (ignoring case) and the
        /// assembly area, then fills the pay item fields and the post cell list from it. When no
        /// definition matches, pay name, pay item and sign type come from the state-based defaults
        /// of the first panel.
        /// </summary>
        private void cbOptions_SelectionChanged()
        {
            try
            {
                if (cbOption.SelectedItem == null || cbInstallation.SelectedItem == null || cbPostState.SelectedItem == null || cbSignType.SelectedItem == null)
                {
                    imgPost.Source = null;
                }
                else
                {
                    PostDef postDef = null;
                    string cbInstallationText = cbInstallation.SelectedItem.ToString();
                    string cbMountingText = cbMounting.SelectedItem.ToString();
                    string cbPostStateText = cbPostState.SelectedItem.ToString();
                    string cbSignTypeText = cbSignType.SelectedItem.ToString();
                    string cbOptionText = cbOption.SelectedItem.ToString();
                    
                    foreach (PostDef xPostDef in postDefFilter)
                    {
                        // The area test here is AreaMin < Area <= AreaMax no matter what the min
                        // and max types say, so it can differ from InRange. Example: area 12 with
                        // min 10 and max 12 matches; area 10 does not.
                        if (xPostDef.Installation.Equals(cbInstallationText, StringComparison.InvariantCultureIgnoreCase) 
                            && xPostDef.Mounting.Equals(cbMountingText, StringComparison.InvariantCultureIgnoreCase) 
                            && xPostDef.State.Equals(cbPostStateText, StringComparison.InvariantCultureIgnoreCase)
                            && xPostDef.SignType.Equals(cbSignTypeText, StringComparison.InvariantCultureIgnoreCase) 
                            && xPostDef.Option.Equals(cbOptionText, StringComparison.InvariantCultureIgnoreCase)
                            && xPostDef.AreaMax >= PeltelinSigns.CurAssembly.Area
                            && xPostDef.AreaMin < PeltelinSigns.CurAssembly.Area)
                        {
                            postDef = xPostDef;
                            break;
                        }
                    }
                    
                    cbPostCellName.Items.Clear();
                    int selectedItem = -1;
                    if (postDef != null)
                    {
                        // The definition's block name goes onto the post only in Create mode; in
                        // View or Edit the existing block name is kept and listed.
                        if (PeltelinSigns.Mode == "Create")
                            PeltelinSigns.CurAssembly.Post.BlockName = postDef.BlockName;
                        PeltelinSigns.CurAssembly.Post.PayName = postDef.PayName;
                        PeltelinSigns.CurAssembly.Post.PayItem = postDef.PayItem;

                        tbPayItemName.Text = postDef.PayName;
                        tbPayItem.Text = postDef.PayItem;

                        // The post's block name becomes item 0, and its index is kept to be
                        // selected once the xml names are added.
                        selectedItem = cbPostCellName.Items.Add(PeltelinSigns.CurAssembly.Post.BlockName);
                    }
                    else
                    {
                        usingDefaultPostSettings = true;
                        List<PostDefaults> PostDefaultsConfig = PeltelinSignsXmlPosts.GetPostDefaults;
                        if (PeltelinSigns.CurAssembly.Panels.Count > 0)
                        {
                            string signType = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).signtype;
                            string payItemName = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).payitemname;
                            string payItemDesc = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).payitemdesc;
                            PeltelinSigns.CurAssembly.Post.SignType = signType;
                            PeltelinSigns.CurAssembly.Post.PayName = payItemName;
                            PeltelinSigns.CurAssembly.Post.PayItem = payItemDesc;

                        }
                          
                    }

                    List<string> postCellNames;
                    // The cell list gets the xml names without duplicates. When no definition
                    // matched, index 0 is the first xml name. Selection and the post preview
                    // happen only when the xml names load.
                    if (CheckCellFolderPaths.GetPostCellNamesFromXml(out postCellNames))
                    {
                        foreach (string postCellName in postCellNames)
                        {
                            if (!cbPostCellName.Items.Contains(postCellName))
                            {
                                cbPostCellName.Items.Add(postCellName);
                            }
                        }

                        if (selectedItem == -1) selectedItem = 0;
                        cbPostCellName.SelectedIndex = selectedItem;
                        RefreshPreviewPost();
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbOptions_SelectionChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Removes the panel whose location button opened the context menu, clearing that button's
        /// border and re-enabling it. When the removed panel was the current one, the first
        /// remaining panel or, if none remain, a new empty panel becomes current.
        /// </summary>
        private void miRemove_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                MenuItem menuItem = (MenuItem)sender;
                ContextMenu contextMenu = (ContextMenu)menuItem.Parent;
                // The context menu is attached to the location button, so PlacementTarget is the
                // button that was right-clicked.
                Button button = (Button)contextMenu.PlacementTarget;
                button.IsEnabled = true;
                button.ClearValue(System.Windows.Controls.Control.BorderBrushProperty);
                bool removesCurPanel = button.Content.ToString() == PeltelinSigns.CurPanel.Location;
                string location = button.Content.ToString();
                if (PeltelinSigns.CurAssembly.Panels.Any(a => a.Location == location))
                    PeltelinSigns.CurAssembly.Panels.Remove(PeltelinSigns.CurAssembly.Panels.First(a => a.Location == location));
                if (removesCurPanel)
                {
                    if (PeltelinSigns.CurAssembly.Panels.Count != 0)
                        PeltelinSigns.CurPanel = PeltelinSigns.CurAssembly.Panels[0];
                    else
                        PeltelinSigns.CurPanel = new SignPanel();
                }
                RefreshPreviewAssembly();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - miRemove_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Returns the next location whose border is neither red nor green, or null when none is
        /// found. For "F(0,0)" the free buttons are ordered by first letter descending: 'F' sorts
        /// after 'B', so front ones come first and the stable sort keeps grid order within each
        /// side. Any other location scans forward from its own index through the front then back
        /// order.
        /// </summary>
        private string GetFreePosition(string curPanelLocation)
        {
            try
            {
                if (curPanelLocation == "F(0,0)")
                {
                    List<Button> list = btnLocations.Where(a => a.BorderBrush != Brushes.Red && a.BorderBrush != Brushes.Green).OrderByDescending(a => a.Content.ToString()[0]).ToList<Button>();
                    if (list.Count != 0)
                        return list[0].Content.ToString();
                }
                else
                {
                    // An unknown location gives index -1, and btnLocations[-1] throws; the catch
                    // then logs it and the method returns null.
                    int index = btnLocations.FindIndex(a => a.Content.ToString() == curPanelLocation);
                    for (int i = index; i < btnLocations.Count; ++i)
                    {
                        if (btnLocations[i].BorderBrush != Brushes.Red && btnLocations[i].BorderBrush != Brushes.Green)
                            return btnLocations[i].Content.ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - GetFreeLocation: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            return null;
        }

        /// <summary>
        /// Each state change redraws the panel preview, since the preview is built from CurPanel.
        /// </summary>
        private void cbPanelState_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            RefreshPreviewPanel();
        }

        /// <summary>
        /// Rebuilds previews only when the panel is wider than 10 pixels and the width has moved at
        /// least 50 from the stored size, stored as width minus 10. Example: a width of 400 stores
        /// 390; 430 differs by 40 and is ignored; 440 differs by 50 and stores 430.
        /// </summary>
        private void spAll_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            try
            {
                int actualWidth = (int)this.spAll.ActualWidth;
                if (actualWidth <= 10 || Math.Abs(this.imageWidth - actualWidth) < 50)
                    return;
                this.imageWidth = actualWidth - 10;
                this.RefreshPreviews();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - StackPanel_SizeChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Sets a RenderTransform on the image only for exact rotations of 90, 180 or 270 degrees.
        /// Any other value, 0 included, leaves the image's current transform as it is.
        /// </summary>
        public static void SignRotation(ref Image imgPanel, ref SignPanel panel)
        {
            RotateTransform rotateTransform270 = new RotateTransform(270.0);
            RotateTransform rotateTransform180 = new RotateTransform(180.0);
            RotateTransform rotateTransform90 = new RotateTransform(90.0);
            if (panel.PanelRotation.Equals(270.0))
            {
                imgPanel.RenderTransform = rotateTransform270;
            }
            if (panel.PanelRotation.Equals(180.0))
            {
                imgPanel.RenderTransform = rotateTransform180;
            }
            if (panel.PanelRotation.Equals(90.0))
            {
                imgPanel.RenderTransform = rotateTransform90;
            }
        }

        /// <summary>
        /// Redraws panel, assembly and post previews in that order; each one logs its own failures,
        /// so one failing preview does not stop the others.
        /// </summary>
        private void RefreshPreviews()
        {
            try
            {
                RefreshPreviewPanel();
                RefreshPreviewAssembly();
                RefreshPreviewPost();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - RefreshPreviews: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// BuildPreview gets the same size for width and height. A null image hides the panel group
        /// box, so a panel without a usable definition shows no empty frame.
        /// </summary>
        private void RefreshPreviewPanel()
        {
            try
            {
                // Named elements are still null when SelectionChanged events fire during
                // InitializeComponent; this guard and the ones in the other preview methods cover
                // that.
                if (this.imgPanel == null)
                    return;

                this.imgPanel.Source = PeltelinSigns.BuildPreview(PeltelinSigns.CurPanel, this.imageWidth, this.imageWidth);
                if (this.imgPanel.Source != null)
                    this.gbPanel.Visibility = Visibility.Visible;
                else
                    this.gbPanel.Visibility = Visibility.Collapsed;

            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - RefreshPreviewPanel: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        private void RefreshPreviewAssembly()
        {
            try
            {
                if (this.imgAssembly == null)
                    return;

                this.imgAssembly.Source = PeltelinSigns.BuildPreview(PeltelinSigns.CurAssembly, this.imageWidth, this.imageWidth);
                if (this.imgAssembly.Source != null)
                    this.gbAssembly.Visibility = Visibility.Visible;
                else
                    this.gbAssembly.Visibility = Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - RefreshPreviewAssembly: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Needs an assembly with a name. A post block name found for the assembly in the drawing
        /// replaces the post's block name before the preview is built; a blank result keeps the
        /// current one.
        /// </summary>
        private void RefreshPreviewPost()
        {
            try
            {
                if (this.imgPost == null)
                    return;

                if (PeltelinSigns.CurAssembly == null)
                    return;

                if (string.IsNullOrEmpty(PeltelinSigns.CurAssembly.Name))
                    return;

                string postBlockNameFromAssembly = PeltelinSigns.GetPostBlockNameFromAssembly(PeltelinSigns.CurAssembly.Name);
                if (postBlockNameFromAssembly.Trim() != string.Empty)
                    PeltelinSigns.CurAssembly.Post.BlockName = postBlockNameFromAssembly;
                this.imgPost.Source = PeltelinSigns.BuildPreview(PeltelinSigns.CurAssembly.Post, this.imageWidth, this.imageWidth);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - RefreshPreviewPost: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
        
        /// <summary>
        /// Adds a back copy of every front panel that has no back panel at the same row and column,
        /// and marks each new back location green. Example: a front panel at "F(1,2)" is copied to
        /// "B(1,2)".
        /// </summary>
        private void btnMirror_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The panels are copied to a separate list first because the loop adds to
                // CurAssembly.Panels, and adding to a collection while enumerating it throws.
                List<SignPanel> signPanelList = new List<SignPanel>();
                foreach (SignPanel panel in PeltelinSigns.CurAssembly.Panels)
                    signPanelList.Add(panel);
                foreach (SignPanel frontPanel in signPanelList)
                {
                    if (frontPanel.Front)
                    {
                        if (!PeltelinSigns.CurAssembly.Panels.Any(a => !a.Front && a.Column == frontPanel.Column && a.Row == frontPanel.Row))
                        {
                            SignPanel mirrorPanel = frontPanel.Copy();
                            mirrorPanel.Location = "B" + frontPanel.Location.Substring(1);
                            PeltelinSigns.CurAssembly.Panels.Add(mirrorPanel);
                            Button btn = btnLocations.Find(a => a.Content.ToString() == mirrorPanel.Location);
                            btn.BorderBrush = Brushes.Green;
                        }
                    }
                }
                RefreshPreviewAssembly();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - btnMirror_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        private void tbField_TextChanged(object sender, TextChangedEventArgs e)
        {
            RefreshPreviewPanel();
        }

        /// <summary>
        /// Shows the assembly header read-only: name and structure disabled, the confirm button
        /// hidden and grid row 1 shrunk to zero height.
        /// </summary>
        private void SetAssemblyModeView()
        {
            try
            {
                expAssembly.IsEnabled = true;
                expAssembly.IsExpanded = true;
                expAssembly.Visibility = Visibility.Visible;
                tbAssemblyName.IsEnabled = false;
                gridAssembly.RowDefinitions[1].Height = new GridLength(0.0);
                cbStructure.IsEnabled = false;
                buttonAssembly.Visibility = Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SetAssemblyModeEdit: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Same layout as view but with name and structure editable and the confirm button shown.
        /// Row 1 stays at zero height here, while SetModeCreate and SetModeEdit open it to a star
        /// row.
        /// </summary>
        private void SetAssemblyModeEdit()
        {
            try
            {
                expAssembly.IsEnabled = true;
                expAssembly.IsExpanded = true;
                expAssembly.Visibility = Visibility.Visible;
                tbAssemblyName.IsEnabled = true;
                gridAssembly.RowDefinitions[1].Height = new GridLength(0.0);
                cbStructure.IsEnabled = true;
                buttonAssembly.Visibility = Visibility.Visible;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SetAssemblyModeEdit: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Shows the panel section read-only: all inputs disabled, editing buttons hidden, grid row
        /// 1 collapsed, and the location button disabled so the grid cannot be opened.
        /// </summary>
        private void SetPanelModeView(bool expanded)
        {
            try
            {
                expPanel.IsEnabled = true;
                expPanel.IsExpanded = expanded;
                expPanel.Visibility = Visibility.Visible;
                btnMirror.Visibility = Visibility.Collapsed;
                gridPanel.RowDefinitions[1].Height = new GridLength(0.0);
                cbApp.IsEnabled = false;
                cbClass.IsEnabled = false;
                cbName.IsEnabled = false;
                cbSize.IsEnabled = false;
                cbPanelState.IsEnabled = false;
                btnStateAll.Visibility = Visibility.Collapsed;
                tbField1.IsEnabled = false;
                tbField2.IsEnabled = false;
                tbField3.IsEnabled = false;
                tbField4.IsEnabled = false;
                tbField5.IsEnabled = false;
                tbField6.IsEnabled = false;
                buttonAddPanel.Visibility = Visibility.Collapsed;
                buttonPanel.Visibility = Visibility.Collapsed;
                buttonLocation.IsEnabled = false;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SetPanelModeView: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Mirror image of SetPanelModeView: the same controls are enabled or shown and row 1 takes
        /// the remaining height. The expanded argument only decides whether the expander opens.
        /// </summary>
        private void SetPanelModeEdit(bool expanded)
        {
            try
            {
                expPanel.IsEnabled = true;
                expPanel.IsExpanded = expanded;
                expPanel.Visibility = Visibility.Visible;
                btnMirror.Visibility = Visibility.Visible;
                gridPanel.RowDefinitions[1].Height = new GridLength(1.0, GridUnitType.Star);
                cbApp.IsEnabled = true;
                cbClass.IsEnabled = true;
                cbName.IsEnabled = true;
                cbSize.IsEnabled = true;
                cbPanelState.IsEnabled = true;
                btnStateAll.Visibility = Visibility.Visible;
                tbField1.IsEnabled = true;
                tbField2.IsEnabled = true;
                tbField3.IsEnabled = true;
                tbField4.IsEnabled = true;
                tbField5.IsEnabled = true;
                tbField6.IsEnabled = true;
                buttonAddPanel.Visibility = Visibility.Visible;
                buttonPanel.Visibility = Visibility.Visible;
                buttonLocation.IsEnabled = true;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SetPanelModeEdit: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Disables every post combo box and hides the confirm button. Row 0 of the post grid is
        /// collapsed here, unlike row 1 in the panel and assembly grids.
        /// </summary>
        private void SetPostModeView(bool expanded)
        {
            try
            {
                expPost.IsEnabled = true;
                expPost.IsExpanded = expanded;
                expPost.Visibility = Visibility.Visible;

                expPostPayItems.IsEnabled = true;
                expPostPayItems.IsExpanded = expanded;
                expPostPayItems.Visibility = Visibility.Visible;

                gridPost.RowDefinitions[0].Height = new GridLength(0.0);
                cbInstallation.IsEnabled = false;
                cbMounting.IsEnabled = false;
                cbPostState.IsEnabled = false;
                cbSignType.IsEnabled = false;
                cbOption.IsEnabled = false;
                cbPostCellName.IsEnabled = false;
                buttonPost.Visibility = Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SetPostModeView: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        private void SetPostModeEdit(bool expanded)
        {
            try
            {
                expPost.IsEnabled = true;
                expPost.IsExpanded = expanded;
                expPost.Visibility = Visibility.Visible;

                expPostPayItems.IsEnabled = true;
                expPostPayItems.IsExpanded = expanded;
                expPostPayItems.Visibility = Visibility.Visible;

                gridPost.RowDefinitions[0].Height = new GridLength(1.0, GridUnitType.Star);
                cbInstallation.IsEnabled = true;
                cbMounting.IsEnabled = true;
                cbPostState.IsEnabled = true;
                cbSignType.IsEnabled = true;
                cbOption.IsEnabled = true;
                cbPostCellName.IsEnabled = true;
                buttonPost.Visibility = Visibility.Visible;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SetPostModeEdit: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Lays out View mode. With no assembly loaded only the chooser, New and Open are shown;
        /// with one loaded Save, Copy and Edit appear and all sections are read-only. In both cases
        /// the pay item expander ends disabled.
        /// </summary>
        private void SetModeView()
        {
            try
            {
                if (string.IsNullOrWhiteSpace(PeltelinSigns.CurAssembly.Name))
                {
                    tbAssemblies.Visibility = Visibility.Visible;
                    cbAssemblies.Visibility = Visibility.Visible;
                    buttonNew.Visibility = Visibility.Visible;
                    buttonOpen.Visibility = Visibility.Visible;
                    buttonSave.Visibility = Visibility.Collapsed;
                    buttonCopy.Visibility = Visibility.Collapsed;
                    buttonEdit.Visibility = Visibility.Collapsed;
                    buttonCancel.Visibility = Visibility.Collapsed;
                    expAssembly.Visibility = Visibility.Collapsed;
                    expPanel.Visibility = Visibility.Collapsed;
                    expPost.Visibility = Visibility.Collapsed;
                    expPostPayItems.Visibility = Visibility.Collapsed;
                    expPlacement.Visibility = Visibility.Collapsed;
                }
                else
                {
                    tbAssemblies.Visibility = Visibility.Visible;
                    cbAssemblies.Visibility = Visibility.Visible;
                    buttonNew.Visibility = Visibility.Visible;
                    buttonOpen.Visibility = Visibility.Visible;
                    buttonSave.Visibility = Visibility.Visible;
                    buttonCopy.Visibility = Visibility.Visible;
                    buttonEdit.Visibility = Visibility.Visible;
                    buttonCancel.Visibility = Visibility.Collapsed;
                    SetAssemblyModeView();
                    SetPanelModeView(true);
                    SetPostModeView(true);
                    expPlacement.Visibility = Visibility.Collapsed;
                }
                expPostPayItems.IsEnabled = false;
                
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SetModeView: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Lays out Create mode: the chooser and file buttons are hidden, only the assembly header
        /// is open for input, and the later sections stay hidden until buttonAssembly_Click reveals
        /// them. Clearing the assembly selection has no effect on CurAssembly, since
        /// cbAssemblies_SelectionChanged returns early outside View mode.
        /// </summary>
        private void SetModeCreate()
        {
            try
            {
                tbAssemblies.Visibility = Visibility.Collapsed;
                cbAssemblies.Visibility = Visibility.Collapsed;
                buttonNew.Visibility = Visibility.Collapsed;
                buttonOpen.Visibility = Visibility.Collapsed;
                buttonSave.Visibility = Visibility.Collapsed;
                buttonCopy.Visibility = Visibility.Collapsed;
                buttonEdit.Visibility = Visibility.Collapsed;
                buttonCancel.Visibility = Visibility.Visible;
                expAssembly.IsEnabled = true;
                expAssembly.IsExpanded = true;
                expAssembly.Visibility = Visibility.Visible;
                tbAssemblyName.IsEnabled = true;
                cbJustification.IsEnabled = true;
                gridAssembly.RowDefinitions[1].Height = new GridLength(1.0, GridUnitType.Star);
                cbStructure.IsEnabled = true;
                buttonAssembly.Visibility = Visibility.Visible;
                expPanel.Visibility = Visibility.Collapsed;
                expPost.Visibility = Visibility.Collapsed;
                expPlacement.Visibility = Visibility.Collapsed;
                expPostPayItems.IsEnabled = true;
                expPostPayItems.IsExpanded = true;
                expPostPayItems.Visibility = Visibility.Collapsed;
                cbAssemblies.SelectedItem = null;
                RefreshPreviews();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SetModeCreate: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Lays out Edit mode with every section editable at once, placement open, and the Finish
        /// button shown; post placement appears only for panel-and-post assemblies.
        /// </summary>
        private void SetModeEdit()
        {
            try
            {

                tbAssemblies.Visibility = Visibility.Collapsed;
                cbAssemblies.Visibility = Visibility.Collapsed;
                buttonNew.Visibility = Visibility.Collapsed;
                buttonOpen.Visibility = Visibility.Collapsed;
                buttonSave.Visibility = Visibility.Collapsed;
                buttonCopy.Visibility = Visibility.Collapsed;
                buttonEdit.Visibility = Visibility.Collapsed;
                buttonAssembly.Visibility = Visibility.Collapsed;
                buttonCancel.Visibility = Visibility.Visible;
                expAssembly.IsEnabled = true;
                expAssembly.IsExpanded = true;
                expAssembly.Visibility = Visibility.Visible;
                tbAssemblyName.IsEnabled = true;
                gridAssembly.RowDefinitions[1].Height = new GridLength(1.0, GridUnitType.Star);
                cbStructure.IsEnabled = true;
                buttonAssembly.Visibility = Visibility.Visible;
                SetPanelModeEdit(true);
                SetPostModeEdit(true);
                expPlacement.IsEnabled = true;
                expPlacement.IsExpanded = true;
                expPlacement.Visibility = Visibility.Visible;
                expPostPayItems.IsEnabled = false;
                expPostPayItems.IsExpanded = false;
                expPostPayItems.Visibility = Visibility.Collapsed;
                buttonSignPlacement.Visibility = Visibility.Visible;
                if (PeltelinSigns.CurAssembly.IsPanelAndPost)
                    buttonPostPlacement.Visibility = Visibility.Visible;
                else
                    buttonPostPlacement.Visibility = Visibility.Collapsed;
                btnFinish.Visibility = Visibility.Visible;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SetModeEdit: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Loads the chosen assembly into the controls, only in View mode. It resets postDefFilter
        /// to all definitions, makes the assembly and its first panel current, fills the post combo
        /// boxes from the saved post (or from the state defaults when usingDefaultPostSettings is
        /// set), then narrows postDefFilter again and applies View layout.
        /// </summary>
        private void cbAssemblies_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // The transaction is committed on both paths. The early return for other modes
                // keeps the selection from replacing CurAssembly while one is being created or
                // edited.
                using (Transaction trans = Active.Database.TransactionManager.StartTransaction())
                {
                    if (PeltelinSigns.Mode != "View")
                    {
                        trans.Commit();
                        return;
                    }
                    postDefFilter.Clear();
                    postDefFilter = PeltelinSignsXmlPosts.GetPostDefs();
                    if (cbAssemblies.SelectedItem == null)
                    {
                        PeltelinSigns.CurAssembly = new SignAssembly();
                        PeltelinSigns.CurPanel = new SignPanel();
                    }
                    else
                    {
                        PeltelinSigns.CurAssembly = (SignAssembly)cbAssemblies.SelectedItem;
                        if (PeltelinSigns.CurAssembly.Panels.Count != 0)
                        {
                            PeltelinSigns.CurPanel = PeltelinSigns.CurAssembly.Panels[0];
                        }
                        else PeltelinSigns.CurPanel = new SignPanel();
                        // Zooms to and highlights the assembly in the drawing; SelectAssembly and
                        // ConfirmAssembly turn ZoomAndHighlight off around their selections.
                        ZoomAndHighlight.ZoomAndHighlightAssembly(PeltelinSigns.CurAssembly.Name);
                    }
                    string cbInstallationText = PeltelinSigns.CurAssembly.Post.Installation;
                    string cbMountingText = PeltelinSigns.CurAssembly.Post.Mounting;
                    string cbPostStateText = PeltelinSigns.CurAssembly.Post.State;
                    string cbSignTypeText = PeltelinSigns.CurAssembly.Post.SignType;
                    string cbOptionText = PeltelinSigns.CurAssembly.Post.Option;
                    string cbPostCellNameText = PeltelinSigns.CurAssembly.Post.BlockName;
            
                    string cbPayItemName = PeltelinSigns.CurAssembly.Post.PayName;
                    string cbPayItem = PeltelinSigns.CurAssembly.Post.PayItem;

                    if (usingDefaultPostSettings && PeltelinSigns.CurAssembly.Panels.Count > 0)
                    {
                        List<PostDefaults> PostDefaultsConfig = PeltelinSignsXmlPosts.GetPostDefaults;
                        cbMountingText = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).mounting;
                        cbPostStateText = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).state;
                        cbSignTypeText = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).signtype;
                        cbOptionText = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).option;
                        cbPostCellNameText = PeltelinSigns.CurAssembly.Post.BlockName;
                        cbPayItemName = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).payitemname;
                        cbPayItem = PostDefaultsConfig.FirstOrDefault(x => x.state.ToLower().Contains(PeltelinSigns.CurAssembly.Panels[0].State.ToLower())).payitemdesc;

                        if (!cbInstallation.Items.Contains(cbInstallationText)) cbInstallation.Items.Add(cbInstallationText);
                        if (!cbMounting.Items.Contains(cbMountingText)) cbMounting.Items.Add(cbMountingText);
                        // The state counts as present when either its lower-case or upper-case
                        // form is already listed; only then is it not added again.
                        if (!(cbPostState.Items.Contains(cbPostStateText.ToLower()) || cbPostState.Items.Contains(cbPostStateText.ToUpper()))) cbPostState.Items.Add(cbPostStateText);
                        if (!cbSignType.Items.Contains(cbSignTypeText)) cbSignType.Items.Add(cbSignTypeText);
                        if (!cbOption.Items.Contains(cbOptionText)) cbOption.Items.Add(cbOptionText);
                        if (!cbPostCellName.Items.Contains(cbPostCellNameText)) cbPostCellName.Items.Add(cbPostCellNameText);

                        PeltelinSigns.CurAssembly.Post.SignType = cbSignTypeText;
                        PeltelinSigns.CurAssembly.Post.PayName = cbPayItemName;
                        PeltelinSigns.CurAssembly.Post.PayItem = cbPayItem;
                    }
                    else
                    {
                        cbInstallation.Items.Clear();
                        foreach (string str in postDefFilter.Select(a => a.Installation).Distinct().ToList())
                            cbInstallation.Items.Add(str);
                    }

                    // SetComboBoxText picks the first list item containing the saved value, so a
                    // slightly different item can be shown. The combo boxes are filled before
                    // postDefFilter is narrowed again on the next line.
                    cbInstallation.Text = SetComboBoxText(cbInstallation, cbInstallationText);
                    cbMounting.Text = SetComboBoxText(cbMounting, cbMountingText);
                    cbPostState.Text = SetComboBoxText(cbPostState, cbPostStateText);
                    cbSignType.Text = SetComboBoxText(cbSignType, cbSignTypeText);
                    cbOption.Text = SetComboBoxText(cbOption, cbOptionText);
                    cbPostCellName.Text = SetComboBoxText(cbPostCellName, cbPostCellNameText);
                    postDefFilter = xmlPostDefs.Where(a => InRange(PeltelinSigns.CurAssembly.Area, a.AreaMin, a.AreaMax, a.AreaMinType, a.AreaMaxType) && InRange(PeltelinSigns.CurAssembly.Width, a.WidthMin, a.WidthMax, a.WidthMinType, a.WidthMaxType)).ToList<PostDef>();
                    SetMode("View");
                    RefreshPreviews();
                    // Keeps the highlight made above when the drop-down closes right after this
                    // selection.
                    clearHighlight = false;
                    tbStep.Text = string.Empty;
                    trans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbAssemblies_SelectionChanged: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
            
        }
        /// <summary>
        /// Returns the first item whose text contains currentValue, ignoring case, or "" when none
        /// does. Example: "post" matches "Single Post" if that comes before "Post". A null
        /// currentValue throws.
        /// </summary>
        private string SetComboBoxText(ComboBox cb, string currentValue)
        {
            
            foreach (object item in cb.Items)
            {
                if ((item.ToString()).ToLower().Contains(currentValue.ToLower()))
                {
                    return item.ToString();
                }
            }
            return "";
        }
        /// <summary>
        /// Public entry for selecting an assembly by name. Zoom and highlight are off during the
        /// selection, so the drawing view does not move; an unknown name clears the selection.
        /// </summary>
        public void SelectAssembly(string assemblyName)
        {
            try
            {
                ZoomAndHighlight.Enabled = false;
                if (PeltelinSigns.Assemblies.Any(a => a.Name == assemblyName))
                    cbAssemblies.SelectedItem = PeltelinSigns.Assemblies.First(a => a.Name == assemblyName);
                else
                    cbAssemblies.SelectedItem = null;
                ZoomAndHighlight.Enabled = true;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SelectAssembly: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
        
        /// <summary>
        /// Ends create or edit by reloading the assembly from the drawing and resets every grid
        /// location button to plain and enabled.
        /// </summary>
        private void btnFinish_Click(object sender, RoutedEventArgs e)
        {
            ConfirmAssembly();
            ClearAllPositions();
        }

        /// <summary>
        /// Rebuilds the finished assembly from the drawing: the current objects are reset, Mode
        /// goes back to "View", and ImportAssembly and ImportFromDrawing reload the data. The
        /// assembly is then selected again by name, and because Mode is already "View",
        /// cbAssemblies_SelectionChanged fills the controls.
        /// </summary>
        private void ConfirmAssembly()
        {
            try
            {
                using (Transaction trans = Active.Database.TransactionManager.StartTransaction())
                {
                    tbStep.Text = string.Empty;
                    string assemblyName = PeltelinSigns.CurAssembly.Name;
                    PeltelinSigns.CurAssembly = new SignAssembly();
                    PeltelinSigns.CurPanel = new SignPanel();
                    PeltelinSigns.Mode = "View";
                    PeltelinSigns.ImportAssembly(assemblyName);
                    PeltelinSigns.SortAssemblies();
                    ZoomAndHighlight.Enabled = false;
                    PeltelinSigns.ImportFromDrawing();
                    Active.InfoMessage("After importing from drawing : " + PeltelinSigns.CurAssembly.Post.BlockName);
                    // Clearing first makes the reselection below raise SelectionChanged even when
                    // the same assembly was selected before.
                    cbAssemblies.SelectedItem = null;
                    if (PeltelinSigns.Assemblies.Any(a => a.Name == assemblyName))
                    {
                        SignAssembly assembly = PeltelinSigns.Assemblies.First(a => a.Name == assemblyName);
                        cbAssemblies.SelectedItem = assembly;
                    }
                    Active.InfoMessage("Automatically selected assembly we just added: " + PeltelinSigns.CurAssembly.Post.BlockName);

                    ZoomAndHighlight.Enabled = true;
                    RefreshPreviews();
                    PeltelinSigns.SetTabView(true);
                    SetPanelModeView(true);
                    SetPostModeView(true);
                    expAssembly.IsEnabled = true;
                    expAssembly.IsExpanded = true;
                    expAssembly.Visibility = Visibility.Visible;
                    expPanel.IsEnabled = true;
                    expPanel.IsExpanded = true;
                    expPanel.Visibility = Visibility.Visible;
                    expPost.IsEnabled = true;
                    expPost.IsExpanded = true;
                    expPost.Visibility = Visibility.Visible;
                    expPostPayItems.IsEnabled = true;
                    expPostPayItems.IsExpanded = true;
                    // The pay item expander is enabled and expanded but left collapsed, so it
                    // stays out of view after confirming.
                    expPostPayItems.Visibility = Visibility.Collapsed;
                    trans.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SelectAssembly: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Loads an assembly from a file chosen in PeltelinSigns.ShowOpenAssembly, gives it a new
        /// name and creation time, and opens it in Create mode with panels, post and placement all
        /// editable. Cancelling the dialog or a null result from XMLOpen leaves everything
        /// unchanged.
        /// </summary>
        private void buttonOpen_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                tbStep.Text = string.Empty;
                string selectedFile = string.Empty;
                bool isConfigAssembly = false;
                PeltelinSigns.ShowOpenAssembly(ref selectedFile, ref isConfigAssembly);
                if (string.IsNullOrWhiteSpace(selectedFile))
                    return;
                SignAssembly assemblyFromFile = SignAssembly.XMLOpen(selectedFile, isConfigAssembly);
                if (assemblyFromFile == null)
                    return;

                // The "-" suffix goes on before GetNextAssemblyName so the new name is built from
                // "<name>-" and not from the original name.
                assemblyFromFile.Name += "-";
                assemblyFromFile.Name = PeltelinSigns.GetNextAssemblyName(assemblyFromFile.Name);
                assemblyFromFile.CreatedTime = DateTime.Now;
                PeltelinSigns.SetCurAssembly(assemblyFromFile);
                if (PeltelinSigns.CurAssembly.Panels.Count != 0)
                    PeltelinSigns.CurPanel = PeltelinSigns.CurAssembly.Panels[0];
                else
                    PeltelinSigns.CurPanel = new SignPanel();
                // postDefFilter is narrowed before the installation list is filled, so only
                // installations fitting the loaded assembly's area and width are offered.
                postDefFilter = xmlPostDefs.Where(a => InRange(PeltelinSigns.CurAssembly.Area, a.AreaMin, a.AreaMax, a.AreaMinType, a.AreaMaxType) && InRange(PeltelinSigns.CurAssembly.Width, a.WidthMin, a.WidthMax, a.WidthMinType, a.WidthMaxType)).ToList<PostDef>();
                using (Dispatcher.DisableProcessing())
                {
                    string name = PeltelinSigns.CurAssembly.Name;
                    string curStructure = PeltelinSigns.CurAssembly.Structure;
                    string curPostInstallation = PeltelinSigns.CurAssembly.Post.Installation;
                    string curPostMounting = PeltelinSigns.CurAssembly.Post.Mounting;
                    string curPostState = PeltelinSigns.CurAssembly.Post.State;
                    string curPostSignType = PeltelinSigns.CurAssembly.Post.SignType;
                    string curPostOption = PeltelinSigns.CurAssembly.Post.Option;
                    string curPostCellName = PeltelinSigns.CurAssembly.Post.BlockName;
                    cbInstallation.Items.Clear();
                    foreach (string item in postDefFilter.Select<PostDef, string>(a => a.Installation).Distinct<string>().ToList<string>())
                        cbInstallation.Items.Add(item);
                    AddAndSetToComboBox(curPostInstallation, cbInstallation);
                    AddAndSetToComboBox(curPostMounting, cbMounting);
                    AddAndSetToComboBox(curPostSignType, cbSignType);
                    AddAndSetToComboBox(curPostOption, cbOption);
                    AddAndSetToComboBox(curPostCellName, cbPostCellName);

                    // The structure is set only when it equals the content of one of the
                    // ComboBoxItems, so an unknown structure leaves the box as it was.
                    bool containsControl = cbStructure.Items.Cast<ComboBoxItem>().Any(cbi => cbi.Content.Equals(curStructure));
                    if(containsControl) cbStructure.Text = curStructure;
                    tbAssemblyName.Text = name;
                }
                PeltelinSigns.Mode = "Create";

                SetPanelModeEdit(true);
                SetPostModeEdit(true);
                expAssembly.IsEnabled = true;
                expAssembly.IsExpanded = true;
                expAssembly.Visibility = Visibility.Visible;
                expPanel.IsEnabled = true;
                expPanel.IsExpanded = true;
                expPanel.Visibility = Visibility.Visible;
                expPost.IsEnabled = true;
                expPost.IsExpanded = true;
                expPost.Visibility = Visibility.Visible;
                expPostPayItems.IsEnabled = true;
                expPostPayItems.IsExpanded = true;
                expPostPayItems.Visibility = Visibility.Collapsed;
                expPlacement.IsEnabled = true;
                expPlacement.IsExpanded = true;
                expPlacement.Visibility = Visibility.Visible;
                buttonSignPlacement.Visibility = Visibility.Visible;
                if (PeltelinSigns.CurAssembly.IsPanelAndPost)
                    buttonPostPlacement.Visibility = Visibility.Visible;
                else
                    buttonPostPlacement.Visibility = Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonOpen_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Writes the current assembly through SignAssembly.XMLSave; no check is made here that an
        /// assembly is loaded.
        /// </summary>
        private void buttonSave_Click(object sender, RoutedEventArgs e)
        {
            SignAssembly.XMLSave(PeltelinSigns.CurAssembly);
        }

        /// <summary>
        /// Duplicates the current assembly under the next free name and opens it in Create mode.
        /// The parameterless cbOptions_SelectionChanged then rebuilds the post block list and pay
        /// items for the copy from the current combo box choices.
        /// </summary>
        private void buttonCopy_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                SignAssembly assemblyCopy = PeltelinSigns.CurAssembly.Copy();
                assemblyCopy.Name = PeltelinSigns.GetNextAssemblyName(assemblyCopy.Name);
                assemblyCopy.DisplayName = assemblyCopy.Name;
                PeltelinSigns.CurAssembly = assemblyCopy;
                if (PeltelinSigns.CurAssembly.Panels.Count != 0)
                    PeltelinSigns.CurPanel = PeltelinSigns.CurAssembly.Panels[0];
                else
                    PeltelinSigns.CurPanel = new SignPanel();
                PeltelinSigns.Mode = "Create";
                SetAssemblyModeEdit();
                SetPanelModeEdit(true);
                SetPostModeEdit(true);
                expPlacement.IsEnabled = true;
                expPlacement.IsExpanded = true;
                expPlacement.Visibility = Visibility.Visible;
                buttonSignPlacement.Visibility = Visibility.Visible;
                if (PeltelinSigns.CurAssembly.IsPanelAndPost)
                    buttonPostPlacement.Visibility = Visibility.Visible;
                else
                    buttonPostPlacement.Visibility = Visibility.Collapsed;
                cbOptions_SelectionChanged();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonCopy_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// After confirmation, sets the state text of every panel in the assembly to the panel
        /// state box; panel previews are not redrawn here.
        /// </summary>
        private void btnStateAll_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(cbPanelState.Text))
                    return;
                MessageBoxResult messageBoxResult = MessageBox.Show("Set all states to \"" + cbPanelState.Text + "\" ?", "Set States", MessageBoxButton.OKCancel);
                if (messageBoxResult != MessageBoxResult.OK)
                    return;
                foreach (SignPanel curPanel in PeltelinSigns.CurAssembly.Panels)
                    curPanel.State = cbPanelState.Text;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - btnStateAll_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Only changes Mode; the Edit layout is applied by tbMode_TextChanged when that text
        /// changes.
        /// </summary>
        private void buttonEdit_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                PeltelinSigns.Mode = "Edit";
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonEdit_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Both focus calls are made so the filter box gets logical focus within this control as
        /// well as keyboard focus, and typing goes into it at once.
        /// </summary>
        private void popupPanelSearch_Opened(object sender, EventArgs e)
        {
            try
            {
                FocusManager.SetFocusedElement(this, tbPanelFilter);
                Keyboard.Focus(tbPanelFilter);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - popupPanelSearch_Opened: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        private void popupPostSearch_Opened(object sender, EventArgs e)
        {
            try
            {
                FocusManager.SetFocusedElement(this, tbPostFilter);
                Keyboard.Focus(tbPostFilter);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - popupPostSearch_Opened: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Colours and enables the location buttons for the current situation. In relocation the
        /// source is yellow and disabled and every other button stays enabled. In View mode the
        /// current panel is yellow, other panels green and empty locations disabled. In Create and
        /// Edit the same colours apply with every button enabled.
        /// </summary>
        private void SetLocationButtons()
        {
            try
            {
                using (Dispatcher.DisableProcessing())
                {
                    if (panelMode == "Relocate")
                    {
                        foreach (Button btn in btnLocations)
                        {
                            if (relocateLocation == btn.Content.ToString())
                            {
                                btn.IsEnabled = false;
                                btn.BorderBrush = Brushes.Yellow;
                            }
                            else if (PeltelinSigns.CurAssembly.Panels.Any(a => a.Location == btn.Content.ToString()))
                            {
                                btn.IsEnabled = true;
                                btn.BorderBrush = Brushes.Green;
                            }
                            else
                            {
                                btn.IsEnabled = true;
                                btn.ClearValue(System.Windows.Controls.Control.BorderBrushProperty);
                            }
                        }
                    }
                    else if (PeltelinSigns.Mode == "View")
                    {
                        // The explicit enumerator gives each lambda below its own copy of current,
                        // so the Any test reads the button being checked.
                        using (List<Button>.Enumerator enumerator = btnLocations.GetEnumerator())
                        {
                            while (enumerator.MoveNext())
                            {
                                Button current = enumerator.Current;
                                if (PeltelinSigns.CurPanel.Location == current.Content.ToString())
                                {
                                    current.IsEnabled = true;
                                    current.BorderBrush = Brushes.Yellow;
                                }
                                else if (PeltelinSigns.CurAssembly.Panels.Any(a => a.Location == current.Content.ToString()))
                                {
                                    current.IsEnabled = true;
                                    current.BorderBrush = Brushes.Green;
                                }
                                else
                                {
                                    current.IsEnabled = false;
                                    current.ClearValue(System.Windows.Controls.Control.BorderBrushProperty);
                                }
                            }

                        }
                    }
                    else if (PeltelinSigns.Mode == "Create" || PeltelinSigns.Mode == "Edit")
                    {
                        using (List<Button>.Enumerator enumerator = btnLocations.GetEnumerator())
                        {
                            while (enumerator.MoveNext())
                            {
                                Button current = enumerator.Current;
                                if (PeltelinSigns.CurPanel.Location == current.Content.ToString())
                                    current.BorderBrush = Brushes.Yellow;
                                else if (PeltelinSigns.CurAssembly.Panels.Any(a => a.Location == current.Content.ToString()))
                                    current.BorderBrush = Brushes.Green;
                                else
                                    current.ClearValue(System.Windows.Controls.Control.BorderBrushProperty);
                                current.IsEnabled = true;
                            }

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - SetLocationButtons: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Cancelling runs the same reload as Finish, then also clears all drawing highlights.
        /// </summary>
        private void buttonCancel_Click(object sender, RoutedEventArgs e)
        {
            ConfirmAssembly();
            ClearAllPositions();
            ZoomAndHighlight.ClearHighlights();
        }

        /// <summary>
        /// Returns every location button to its default border and enabled state; the brush is
        /// cleared rather than set, so the style's own border shows again.
        /// </summary>
        private void ClearAllPositions()
        {
            foreach (Button btn in btnLocations)
            {
                btn.ClearValue(System.Windows.Controls.Control.BorderBrushProperty);
                btn.IsEnabled = true;
            }
        }

        private void cbJustification_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            RefreshPreviewAssembly();
        }

        private void btn_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            try
            {
                // No relocate or remove in view mode or while already relocating
                if (PeltelinSigns.Mode == "View" || panelMode == "Relocate")
                {
                    e.Handled = true;
                    return;
                }

                // e.Source is the location button whose context menu is opening.
                var btn = (Button)e.Source;
                string location = btn.Content.ToString();
                if (!PeltelinSigns.CurAssembly.Panels.Any(a => a.Location == location))
                {
                    // No options for unoccupied locations
                    e.Handled = true;
                    return;
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - btn_ContextMenuOpening: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Maps Mode to a layout; any value other than "View" or "Create" gets the Edit layout.
        /// </summary>
        private void tbMode_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (PeltelinSigns.Mode == "View")
                SetModeView();
            else if (PeltelinSigns.Mode == "Create")
                SetModeCreate();
            else
                SetModeEdit();
        }

        /// <summary>
        /// Clears the step text and applies a mode. When the mode differs only the property is set,
        /// and the layout methods are not called from here; when it is unchanged they are called
        /// directly, so re-applying the same mode still refreshes the layout.
        /// </summary>
        public void SetMode(string mode)
        {
            lastStep = string.Empty;
            tbStep.Text = string.Empty;
            if (PeltelinSigns.Mode != mode)
                PeltelinSigns.Mode = mode;
            else
            {
                if (PeltelinSigns.Mode == "View")
                    SetModeView();
                else if (PeltelinSigns.Mode == "Create")
                    SetModeCreate();
                else
                    SetModeEdit();
            }
        }

        /// <summary>
        /// Runs for each drop-down item under the mouse and highlights that assembly in the
        /// drawing, but only when the pointer moves to a different assembly than the last one
        /// highlighted.
        /// </summary>
        private void cbAssemblies_MouseMove(object sender, MouseEventArgs e)
        {
            try
            {
                ComboBoxItem cbi = (ComboBoxItem)sender;
                SignAssembly content = (SignAssembly)cbi.Content;
                if (content.Name == highlightedAssembly)
                    return;
                ZoomAndHighlight.ProcessHighlight(content.Name);
                highlightedAssembly = content.Name;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbAssemblies_MouseMove: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Closing the list resets the hover memory and clears the hover highlights unless a
        /// selection was just made, then re-arms clearing for the next close.
        /// </summary>
        private void cbAssemblies_DropDownClosed(object sender, EventArgs e)
        {
            highlightedAssembly = string.Empty;
            if (clearHighlight)
                ZoomAndHighlight.ClearHighlights();
            clearHighlight = true;
        }

        /// <summary>
        /// e.Text holds only the newly typed characters, not the whole box, so this check blocks
        /// any input containing characters other than digits, '-' and '.'. Whole values are checked
        /// later with double.TryParse in the placement handlers.
        /// </summary>
        private void tbAngle_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            try
            {
                double angle = 0;
                string textboxContent = e.Text;
                string validContent = new string(textboxContent.Where(c => char.IsDigit(c) || c == '-' || c == '.').ToArray());
                if (textboxContent != validContent)
                {
                    e.Handled = true;
                    return;
                }
                if (angle <= -360 || angle >= 360)
                {
                    e.Handled = true;
                    return;
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - cbAssemblies_MouseMove: " + ex.Message);
                LoggerUtility.LogEx(ex);
                e.Handled = true;
            }
        }

        private void tbAssemblyName_LostFocus(object sender, RoutedEventArgs e)
        {
            try
            {
                string name = this.tbAssemblyName.Text;
                if (string.IsNullOrWhiteSpace(name))
                    return;
                // A typed name is replaced on leaving the box with the next name PeltelinSigns
                // offers for it.
                this.tbAssemblyName.Text = PeltelinSigns.GetNextAssemblyName(name);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - tbAssemblyName_LostFocus: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Starts relocation of the right-clicked panel: remembers its location and the current
        /// step text, then recolours the grid so the source shows yellow and disabled. The next
        /// location click in buttonLocationSelect_Click completes the move.
        /// </summary>
        private void miRelocate_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                MenuItem menuItem = (MenuItem)sender;
                ContextMenu contextMenu = (ContextMenu)menuItem.Parent;
                Button button = (Button)contextMenu.PlacementTarget;
                relocateLocation = button.Content.ToString();
                lastStep = tbStep.Text;
                tbStep.Text = "Select relocate location.";
                ToolboxCommon.HighlightStep(tbStep, "Foreground.Color", true);
                panelMode = "Relocate";
                SetLocationButtons();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - miRelocate_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Closing the location popup by any route ends relocation and restores the saved step
        /// text.
        /// </summary>
        private void popupLocation_Closed(object sender, EventArgs e)
        {
            tbStep.Text = lastStep;
            panelMode = "Normal";
        }

        /// <summary>
        /// Brings the "Spec" class entry in line with what appSettings now offers for the selected
        /// app: it is inserted in order when newly offered and removed when no longer offered. A
        /// selected Spec class has its name list reloaded, and size and state are cleared.
        /// </summary>
        public void RefreshPanelDefs()
        {
            try
            {
                List<string> stringList = new List<string>();
                if (cbApp.SelectedItem != null)
                {
                    foreach (var className in PeltelinSigns.appSettings.GetClasses(cbApp.SelectedItem.ToString()))
                        stringList.Add(className);
                }
                using (Dispatcher.DisableProcessing())
                {
                    if (stringList.Contains("Spec") && !cbClass.Items.Contains("Spec"))
                    {
                        int index = 0;
                        // The insert index is the first item that CompareTo puts after "Spec".
                        // Example: with items "A" and "Std", "Std" compares greater, so "Spec"
                        // goes to index 1, between them.
                        foreach (string item in cbClass.Items)
                        {
                            if (item.CompareTo("Spec") == 1)
                                break;
                            ++index;
                        }
                        cbClass.Items.Insert(index, "Spec");
                    }
                    else if (!stringList.Contains("Spec") && cbClass.Items.Contains("Spec"))
                    {
                        // A selected "Spec" is cleared before removal, together with size and
                        // state, so the panel does not keep values from a class that is no longer
                        // listed.
                        if (cbClass.SelectedItem != null && cbClass.SelectedItem.ToString() == "Spec")
                        {
                            cbClass.SelectedItem = null;
                            PeltelinSigns.CurPanel.PanelSize = string.Empty;
                            cbPanelState.SelectedItem = null;
                        }
                        cbClass.Items.Remove("Spec");
                    }
                    if (cbClass.SelectedItem != null)
                    {
                        if (cbClass.SelectedItem.ToString() == "Spec")
                        {
                            cbName.Items.Clear();
                            foreach (string panelName in PeltelinSigns.appSettings.GetPanelNames(cbApp.SelectedItem.ToString(), cbClass.SelectedItem.ToString()))
                                cbName.Items.Add(panelName);
                            PeltelinSigns.CurPanel.PanelSize = string.Empty;
                            cbPanelState.SelectedItem = null;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - RefreshPanelDefs: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Recolours the buttons first so the popup opens showing the current occupancy and mode.
        /// </summary>
        private void buttonLocation_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                SetLocationButtons();
                popupLocation.IsOpen = true;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("ToolboxAssembly - buttonLocation_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// A picked cell name becomes the post's block name and the post preview is redrawn.
        /// RefreshPreviewPost can still replace the name with one found for the assembly in the
        /// drawing.
        /// </summary>
        private void cbPostCellName_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!IsInitialized) return;
            if (cbPostCellName.SelectedItem == null)
                return;
            PeltelinSigns.CurAssembly.Post.BlockName = cbPostCellName.SelectedItem.ToString();
            RefreshPreviewPost();

        }

        /// <summary>
        /// Sets the placement angle from two picked points. Degrees are truncated toward zero and
        /// negative results are moved into 0 to 359: points (0,0) then (0,-1) give atan2 of -π/2,
        /// that is -90, shown as 270. Tag keeps the unrounded angle in radians, still between -π
        /// and π.
        /// </summary>
        private void ImageAngleByTwoPoints_MouseDown(object sender, MouseButtonEventArgs e)
        {
            using (Transaction tr = Active.Database.TransactionManager.StartTransaction())
            {
                Autodesk.AutoCAD.Geometry.Point3d pt1, pt2;

                pt1 = GetPoint(tr, "Select first point");
                pt2 = GetPoint(tr, "Select second point");
                int angle = (int)(Math.Atan2((pt2.Y - pt1.Y), (pt2.X - pt1.X)) * 180 / Math.PI);
                if (angle < 0)
                    angle = 360 + angle;
                tbAngle.Text = angle.ToString();
                tbAngle.Tag = Math.Atan2((pt2.Y - pt1.Y), (pt2.X - pt1.X));
            }

        }
        /// <summary>
        /// Shows an AutoCAD point prompt with the given message and returns the Value of the
        /// result.
        /// </summary>
        private Autodesk.AutoCAD.Geometry.Point3d GetPoint(Transaction tran, string message)
        {
            Autodesk.AutoCAD.EditorInput.PromptPointOptions pOpts = new Autodesk.AutoCAD.EditorInput.PromptPointOptions(message);
            Autodesk.AutoCAD.EditorInput.PromptPointResult res = Active.Editor.GetPoint(pOpts);

            return res.Value;
        }

        /// <summary>
        /// The local selAlignment shadows the field; after the prompt the field gets the picked
        /// alignment, or null when the pick was not an alignment.
        /// </summary>
        private void ImageAlignment_MouseDown(object sender, MouseButtonEventArgs e)
        {
            Curve curve = null;
            Alignment selAlignment = null;
            string entMessage = "";
            PromptUserForEntity(ref curve, ref selAlignment, ref entMessage);
            this.selAlignment = selAlignment;
        }

        private void ImageRefresh_MouseDown(object sender, MouseButtonEventArgs e)
        {
            AlignmentUtility.SetAlignmentNames(this);
        }

        /// <summary>
        /// Prompts for one object under a document lock and returns it as a Curve through ref. When
        /// the runtime type name contains ".alignment" it is also returned as an Alignment and
        /// chosen in cbAlignment, which through Alignment_SelectionChanged saves it as the active
        /// alignment.
        /// </summary>
        public void PromptUserForEntity(ref Curve curve, ref Alignment selAlignment, ref string entMessage)
        {
            
            Document doc = Active.Document;
            using (doc.LockDocument())
            {
                using (Transaction trans = Active.Document.TransactionManager.StartTransaction())
                {
                    string entMessage2 = "Select an object";
                    SelectedEntity selectedEntity = PromptForEntityEndingEventHandler.GetEntity(doc, trans, entMessage2);
                    if (selectedEntity == null)
                    {
                        Active.InfoMessage("No entity selected, or selected entity could not be processed.");
                        trans.Dispose();
                        return;
                    }
                   
                    entMessage = selectedEntity.Message;
                    curve = selectedEntity.SelectedObject as Curve;
                    if (curve == null)
                    {
                        Active.InfoMessage("Selected entity could not be converted to curve.");
                        trans.Dispose();
                        return;
                    }
                    else
                    {
                        Active.InfoMessage("Curve Type = " + curve.GetType().ToString());
                        // Alignment is found by type name text, not by an is test; Civil Alignment
                        // objects derive from Curve, so the cast below works for them.
                        if (curve.GetType().ToString().ToLower().Contains(".alignment"))
                        {
                            selAlignment = (Alignment)curve;
                            cbAlignment.SelectedItem = selAlignment.Name;
                        }
                    }
                    
                    Active.InfoMessage("Selected " + entMessage);
                    curve.Highlight();
                    trans.Commit();

                }
            }
        }

        /// <summary>
        /// Saves the chosen alignment name to user settings at once, so it is kept between
        /// sessions.
        /// </summary>
        private void Alignment_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!IsInitialized)
                return;
            if (cbAlignment.SelectedItem != null)
            {

                BelneVel.Properties.Settings.Default.userActiveAlignmentName = cbAlignment.SelectedItem.ToString();
                BelneVel.Properties.Settings.Default.Save();
            }
        }

        /// <summary>
        /// Opens the pay item database window for "Signing". On OK the post's PayItem gets the
        /// chosen item's description and PayName gets its id.
        /// </summary>
        private void buttonPayItem_Click(object sender, RoutedEventArgs e)
        {
            PayItemDatabaseWindow payItemDbWindow = new PayItemDatabaseWindow("Signing");
            payItemDbWindow.ShowDialog();
            if (payItemDbWindow.DialogResult == true)
            {
                PeltelinSigns.CurAssembly.Post.PayItem = payItemDbWindow.SelectedPayItem2.attributes.Description;
                PeltelinSigns.CurAssembly.Post.PayName = payItemDbWindow.SelectedPayItem2.attributes.Id;
            }
        }
        /// <summary>
        /// Removes the pay item at the list's selected index; the index is passed as is, including
        /// -1 when nothing is selected.
        /// </summary>
        private void RemovePayItem_Click(object sender, RoutedEventArgs e)
        {
            PayItemSelectionEvents.RemovePayItem(payItemsListView.SelectedIndex);
        }
        private void AppendPayItem_Click(object sender, RoutedEventArgs e)
        {
            PayItemSelectionEvents.AppendPayItem();
        }

        /// <summary>
        /// A rotation change can affect panel and assembly images, so all three previews are
        /// rebuilt.
        /// </summary>
        private void cbPanelRotation_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!IsInitialized)
                return;
            RefreshPreviews();
        }
    }
}

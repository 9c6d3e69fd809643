using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using Common;
using PavementMarkingToolsCore.Drawing;
using PavementMarkingToolsCore.Utilities;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using acadApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace PavementMarkingToolsCore
{
    /// <summary>
    /// Interaction logic for GreenBikeLane.xaml.
    /// 
    /// ============
    /// GreenBikeLane User Control
    /// Coordinates geometry resolution and paint generation, exposing
    /// options for for picked entities and QTO metadata.
    /// 
    /// Main Features:
    /// - Place green bike lane painting by one of the following methods:
    ///    - FreeForm Line
    ///    - Alignment with offset distances
    ///    - AutoCAD geometry with line, arc, polyline, circle, ellipse, and spline
    ///    - Alignment stations
    /// ============
    /// </summary>
    public partial class GreenBikeLane : UserControl, System.ComponentModel.INotifyPropertyChanged
    {
        #region class properties

        /// <summary>
        /// The curve entity picked by the user.
        /// </summary>
        private Curve curveEntity1 { get; set; }

        /// <summary>
        /// Gets the current Autocad theme.
        /// </summary>
        public static string Theme
        {
            get
            {
                // COLORTHEME value 0 selects the dark resource file; any other value selects the
                // light one.
                int result = int.Parse(acadApp.GetSystemVariable("COLORTHEME").ToString());
                if (result == 0)
                    return Program.DarkTheme;
                return Program.LightTheme;
            }
        }

        /// <summary>
        /// Track connected alignment in the dropdown
        /// </summary>
        public long SelectedAlignmentElementId64 { get; set; }

        /// <summary>
        /// Gets or sets the active alignments
        /// </summary>
        private ObservableCollection<Alignment> alignments;

        /// <summary>
        /// Gets or sets the active alignments
        /// </summary>
        public ObservableCollection<Alignment> Alignments
        {
            get => alignments;
            // Raises PropertyChanged so the AlignmentCombo ItemsSource binding picks up a replaced
            // collection, as when InitAlignments assigns a new one.
            set => SetProperty(ref alignments, value);
        }

        /// <summary>
        /// Standard propertychanged event with the CallerMemberName attribute.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Notifies when the PropertyChanged event gets fired.
        /// </summary>
        /// <param name="propertyName"></param>
        private void NotifyPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Sets the property based on a value change.
        /// <para>
        ///
        /// <see href="https://docs.microsoft.com/en-us/dotnet/communitytoolkit/mvvm/observableobject#inotifypropertychanged">INotifyPropertyChanged Fundamentals</see>
        ///
        /// </para>
        ///
        /// </summary>
        /// <typeparam name="T">The data type of the value.</typeparam>
        /// <param name="storage">The storage variable that is assigned the new value.</param>
        /// <param name="value">The value to be assigned.</param>
        /// <param name="propertyName">The name of the property that is being set.</param>

        private bool SetProperty<T>(ref T storage, T value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = "") => Common.ObservableObjectUtility.SetProperty(ref storage, value, NotifyPropertyChanged, propertyName);

        /// <summary>
        /// Builds the type label shown in the Element field. Null gives an empty label, and a curve
        /// type not listed falls back to its runtime type name.
        /// </summary>
        private static string GetSelectedEntityDisplayName(Curve curve)
        {
            return curve switch
            {
                null => string.Empty,
                Line => "Line",
                Polyline => "Polyline",
                Polyline2d => "2D Polyline",
                Polyline3d => "3D Polyline",
                Arc => "Arc",
                Circle => "Circle",
                Ellipse => "Ellipse",
                Spline => "Spline",
                _ => curve.GetType().Name
            };
        }
        #endregion class properties

        #region Instance properties
        /// <summary>
        /// Gets or sets the BikeLaneAlignmentName
        /// </summary>
        public string BikeLaneAlignmentName { get; set; } = string.Empty;

        /// <summary>
        /// Flag to set when the element should be refreshed.
        /// </summary>
        private bool isRefresh = false;

        /// <summary>
        /// Gets or sets the selectedMatchEntity
        /// </summary>
        public Autodesk.AutoCAD.DatabaseServices.Entity selectedMatchEntity { get; set; } = null;

        /// <summary>
        /// Gets or sets the selectedEntity
        /// </summary>
        public Autodesk.AutoCAD.DatabaseServices.Entity selectedEntity { get; set; } = null;

        /// <summary>
        /// Gets or sets the selectedAlignment
        /// </summary>
        public Alignment SelectedAlignment { get; set; } = null;

        /// <summary>
        /// Flag to set when the UI controls/boxes are initializing.
        /// </summary>
        private bool IsUpdatingUi = false;
        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="GreenBikeLane"/> user control.
        /// </summary>
        public GreenBikeLane()
        {
            // Raised before InitializeComponent so that SelectionChanged events fired while the
            // XAML loads, and while InitAlignments sets SelectedAlignment through the TwoWay
            // binding, return early without highlighting anything or overwriting the saved
            // alignment name.
            IsUpdatingUi = true;

            // Named controls such as BikeLaneComboBox are null until InitializeComponent runs, so
            // every line below depends on it running first.
            InitializeComponent();

            //
            // WPF controls are de-coupled from this class logic.
            // Putting DataContext to itself, which makes this UserControl
            // as its own data-context..so that 'Alignments' property becomes visible
            //
            DataContext = this;

            // create an instance of the pavement marking class
            PavementMarking pm = new PavementMarking();
            // The blank entry always sits at index 0, so the dropdown can show no pay item by
            // default.
            pm.PayitemDisplay = "";
            BikeLaneComboBox.Items.Add(pm);

            // loop to populate the last 25 pay items
            foreach (PavementMarking paintPavementMarking in Program.settings.BikeLanePayItemHistory)
            {
                BikeLaneComboBox.Items.Add(paintPavementMarking);
            }
            // index change event only occurs when we don't have an empty string as the 0 index
            if (BikeLaneComboBox.Items.Count > 0)
            {
                // The blank entry means Count is always at least 1, so the control always opens on
                // the blank entry rather than on a history item.
                BikeLaneComboBox.SelectedIndex = 0;
            }

            // Runs while IsUpdatingUi is still true, so the initial selection does not trigger
            // highlighting.
            InitAlignments();

            IsUpdatingUi = false;
        }

        /// <summary>
        /// Initializes and loads the Alignment collection
        /// </summary>
        private void InitAlignments()
        {
            Alignments = new ObservableCollection<Alignment>();

            AlignmentUtility.SetAlignmentNames(Alignments);

            if (Alignments.Count > 0)
            {
                // SetSelectedAlignmentByIndex indexes Alignments directly, so it must only be
                // called when the collection is non-empty.
                SetSelectedAlignmentByIndex();
            }
            else
            {
                // With no alignments, SelectedAlignment keeps its earlier value (null on first
                // load).
                Active.InfoMessage("Alignments not found. Alignment must be set on each block for QTO.\n");
            }

            // Do not hightliht the alignment by default.
            AlignmentHighlight.SetAlignmentHighlight(SelectedAlignment, false);
        }

        /// <summary>
        /// Updates the bike lane paint information so it is up to date in the UI.
        /// </summary>
        /// <param name="selectedPM"></param>
        private void UpdateBikeLanePaintDropdown(PavementMarking selectedPM)
        {
            //clear the list since we need to re populate it with our updated list
            BikeLaneComboBox.Items.Clear();

            // Create an instance of the pavement marking class
            PavementMarking pm = new PavementMarking();

            // Add blank pay item to the top so at default it's blank
            pm.PayitemDisplay = "";
            BikeLaneComboBox.Items.Add(pm);

            // Loop to populate the last 25 pay items
            foreach (PavementMarking paintPavementMarking in Program.settings.BikeLanePayItemHistory)
            {
                BikeLaneComboBox.Items.Add(paintPavementMarking);
            }
            // Index change event only occurs when we don't have an empty string as the 0 index
            if (BikeLaneComboBox.Items.Count > 1)
            {
                // Index 1 is the first history entry after the blank placeholder. It is selected
                // only when at least one history entry exists.
                BikeLaneComboBox.SelectedIndex = 1;
            }
        }

        /// <summary>
        /// Sets the alignment resources/theme in the dialog for the colors scheme.
        /// </summary>
        public static void SetAlignmentTheme(AlignmentControls uc)
        {
            // Clearing first keeps theme switches from stacking dictionaries, where the later one
            // would win.
            uc.Resources.MergedDictionaries.Clear();
            // Theme supplies the resource file name under Forms/ in this assembly.
            uc.Resources.MergedDictionaries.Add(new ResourceDictionary() { Source = new Uri("pack://application:,,,/PavementMarkingToolsCore;component/Forms/" + Theme, UriKind.Absolute) });
        }

        public void ApplyAlignmentTheme(AlignmentControls uc)
        {
            Document target = acadApp.DocumentManager.MdiActiveDocument;
            Editor editor = target.Editor;
            SetAlignmentTheme(uc);
        }

        /// <summary>
        /// Sets the saved alignment by index of alignments, which returns the selected alignment.
        /// </summary>
        private void SetSelectedAlignmentByIndex()
        {
            // if the value is null here, not set on first use, default to 0
            if (string.IsNullOrWhiteSpace(Properties.Settings.Default.userBikeLaneAlignmentName))
            {
                // On first use, the first alignment's name is stored so later lookups by name find
                // it.
                Properties.Settings.Default.userBikeLaneAlignmentName = this.Alignments[0].Name;
                this.SelectedAlignment = this.Alignments[0];
            }
            else
            {
                int index = AlignmentUtility.GetSelectedAlignmentIndex(this.Alignments, Properties.Settings.Default.userBikeLaneAlignmentName);
                // The returned value is used directly as an index into Alignments.
                this.SelectedAlignment = this.Alignments[index];
            }
        }

        /// <summary>
        /// Reads only the feet part of the width text. For example, "5' 0\"" splits to "5'", trims
        /// to "5" and gives 5. Any inches are ignored. Nothing selected or non-numeric text gives
        /// 0.
        /// </summary>
        internal double GetSelectedWidthFeet()
        {
            var selectedItem = WidthComboBox?.SelectedItem as ComboBoxItem;
            var selectedContent = selectedItem?.Content as string;

            if (string.IsNullOrWhiteSpace(selectedContent))
                return 0;

            // Uses selected text content such as "2' 0\""
            string feetOnlyText = selectedContent.Split(' ')[0].TrimEnd('\''); // extracts "2"

            if (double.TryParse(feetOnlyText, out double widthFeet))
                return widthFeet;

            return 0;
        }

        /// <summary>
        /// Blank, whitespace and non-numeric text all return 0, so callers cannot tell an empty box
        /// from a zero length. The text is read whether or not LengthCheckBox is checked.
        /// </summary>
        internal double GetSelectedLengthFeet()
        {
            string raw = LengthTextBox?.Text;

            if (string.IsNullOrWhiteSpace(raw))
                return 0;

            if (double.TryParse(raw.Trim(), out double lengthFeet))
                return lengthFeet;

            return 0;
        }

        private void FillBikeLane()
        {
            try
            {
                // These strings must match the ModeComboBox item text in the XAML. An unmatched
                // mode falls through every branch and places nothing.
                string selectedMode = GreenBikeLaneHelpers.GetSelectedMode();
                if (string.Equals(selectedMode, "By FreeForm Line", StringComparison.OrdinalIgnoreCase))
                {
                    GreenBikeLanePlacement placement = new GreenBikeLanePlacement(this);
                    placement.StartPlacement();
                    return;
                }
                else if (string.Equals(selectedMode, "By Alignment", StringComparison.OrdinalIgnoreCase))
                {
                    GreenBikeLaneByElementPlacement placement = new GreenBikeLaneByElementPlacement(this);
                    placement.StartPlacement();
                    return;
                }
                else if (string.Equals(selectedMode, "By Element", StringComparison.OrdinalIgnoreCase))
                {
                    GreenBikeElementSelection placement = new GreenBikeElementSelection(this);
                    placement.StartPlacement();
                    return;
                }
                else if (string.Equals(selectedMode, "By Stations", StringComparison.OrdinalIgnoreCase))
                {
                    GreenBikeLaneSelectAlignmentForStations stationPlacement = new GreenBikeLaneSelectAlignmentForStations(this);
                    stationPlacement.StartPlacement();
                    return;
                }
            }
            catch (System.Exception ex)
            {
                // Placement exceptions are logged and not rethrown, so they do not escape the WPF
                // click handler.
                LoggerUtility.LogEx(ex);
            }
        }

        private void DrawBikeLaneBtn_Click(object sender, RoutedEventArgs e)
        {
            FillBikeLane();
        }

        private void GreenBikeLaneBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                //open the paint database
                PayItemDatabaseWindow.TryGetPIDBWindow(out PayItemDatabaseWindow pidbWindow);
                // Closing the pay item window without a choice returns before the history changes.
                if (pidbWindow == null)
                {
                    return;
                }

                PavementMarking selectedPM = new PavementMarking(pidbWindow.SelectedPayItem2);
                mainuserform.AddPavementMarkingHistory(mainuserform.HistoryType.greenBikeLane, selectedPM);

                //update the settings file with the array
                Program.settings.SaveSettings();
                // Reloading after the save means BikeLanePayItemHistory reflects the saved state
                // before the dropdown is rebuilt from it.
                Program.settings.LoadSettings();

                //clear the list since we need to re-populate it with our updated list
                UpdateBikeLanePaintDropdown(selectedPM);
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void ButtonBikeLaneMatch_Click(object sender, RoutedEventArgs e)
        {
            GreenBikeLaneHelpers.MatchCommand(this);
        }

        /// <summary>
        /// Event handler for refreshing the alignments in the list.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ImageRefreshAlignment_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Makes AlignmentCombo_SelectionChanged ignore the selection events raised while the
            // list is rebuilt and SelectedAlignment is reassigned.
            isRefresh = true;

            // The current alignment is unhighlighted before the list is rebuilt, while its
            // reference is still at hand.
            AlignmentHighlight.SetAlignmentHighlight(SelectedAlignment, false);

            //
            // Reset the list of alignments
            AlignmentUtility.SetAlignmentNames(Alignments);

            if (Alignments.Count > 0)
            {
                // Restores the remembered alignment by name, because the rebuilt list may hold
                // different objects.
                SetSelectedAlignmentByIndex();
            }
            else
            {
                //absolutely no Alignments
                Active.InfoMessage("Alignments not found. Alignment must be set on each block for QTO.\n");
            }

            isRefresh = false;
        }

        private void Image_MouseDown(object sender, MouseButtonEventArgs e)
        {
            //
            // Attempting to set alignment selection state - before prompting for new alignment.
            //
            AlignmentHighlight.SetAlignmentHighlight(SelectedAlignment, false);

            if (!AlignmentUtility.PromptUserForAlignment(out Alignment selectedAlignment))
            {
                return;
            }

            // Adding only when absent keeps duplicate entries out of the dropdown.
            if (!Alignments.Contains(selectedAlignment))
            {
                // Add the Name of the Alignment to a list for selection.
                Alignments.Add(selectedAlignment);
            }

            SelectedAlignment = selectedAlignment;

            // Ensure selected alignment is highlighted where user has selected
            AlignmentHighlight.SetAlignmentHighlight(SelectedAlignment, true);

            // Guards the SelectedItem assignment below, so SelectionChanged does not re-run the
            // highlight and settings write already done here.
            isRefresh = true;

            // Save it to our current session, not the settings.
            Properties.Settings.Default.userBikeLaneAlignmentName = this.SelectedAlignment.Name;
            AlignmentCombo.SelectedItem = this.SelectedAlignment;

            isRefresh = false;
        }

        /// <summary>
        /// Event handler to for making each selected alignment from the user available whenever the selection box changes.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void AlignmentCombo_SelectionChanged(
            object sender,
            SelectionChangedEventArgs e)
        {
            // Set during construction while controls and alignments are first loaded.
            if (IsUpdatingUi)
                return;

            // Set while the refresh and pick handlers change the list or selection themselves.
            if (isRefresh)
                return;

            // Turn off highlight on previously selected alignment
            foreach (Alignment removedAlignment in e.RemovedItems.OfType<Alignment>())
            {
                // The alignment being deselected loses its highlight before the new one gains it.
                AlignmentHighlight.SetAlignmentHighlight(removedAlignment, false);
            }

            // Apply the first selected alignment from the combo box
            Alignment selectedAlignment = e.AddedItems.OfType<Alignment>().FirstOrDefault();
            // AddedItems has no Alignment when the selection is cleared, for example when the
            // bound collection is reset.
            if (selectedAlignment == null)
            {
                LoggerUtility.Log("AlignmentCombo_SelectionChanged: Alignment is null. Unable to retreive alignment = " + Properties.Settings.Default.userBikeLaneAlignmentName);
                return;
            }

            SelectedAlignment = selectedAlignment;

            AlignmentHighlight.SetAlignmentHighlight(SelectedAlignment, true);
            // Remembering the name lets SetSelectedAlignmentByIndex restore this choice after a
            // refresh.
            Properties.Settings.Default.userBikeLaneAlignmentName = this.SelectedAlignment.Name;
            AlignmentCombo.SelectedItem = this.SelectedAlignment;
        }

        /// <summary>
        /// Cleans up the stored curve entity and related bike-lane selections.
        /// </summary>
        private void CleanUpCurveEntity()
        {
            // Attempt to clean up current curve entities in use
            Properties.Settings.Default.userBikeLaneEntityId = string.Empty;
            // The Element, Start Point and End Point labels bind to these settings, so clearing
            // them blanks the labels.
            Properties.Settings.Default.userBikeLaneEntityStartPoint = string.Empty;
            Properties.Settings.Default.userBikeLaneEntityEndPoint = string.Empty;

            // Unhighlight must come before Dispose. Setting the field to null afterwards makes the
            // start and end point handlers return early until a new curve is picked.
            if (curveEntity1 != null)
            {
                //guard clause to avoid highligting the curveEntity1 when it is null!
                curveEntity1.Unhighlight();
                curveEntity1.Dispose();
                curveEntity1 = null;
            }
        }

        /// <summary>
        /// Reads the currently selected point and packages it as a display string.
        /// </summary>
        /// <param name="selectedPoint">The currently selected point on the curve.</param>
        /// <returns>A formatted point message.</returns>
        private string GetSelectedPointMessage(out Point3d selectedPoint)
        {
            // Coordinates are rounded to at most two decimals. For example, 12.3456 gives "12.35"
            // and 5.0 gives "5".
            selectedPoint = StripingUtilityDWG.ReadPointFromCurve(curveEntity1);

            string xNicePoint = selectedPoint.X.ToString("0.##");
            string yNicePoint = selectedPoint.Y.ToString("0.##");
            string zNicePoint = selectedPoint.Z.ToString("0.##");
            string selectedPointMessage = $"({xNicePoint}, {yNicePoint}, {zNicePoint})";

            return selectedPointMessage;
        }

        /// <summary>
        /// Simple entity selection to gather attached curve information.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BikeLaneButtonSelectEntity_Click(object sender, RoutedEventArgs e)
        {
            // Cleanup runs first, so the old curve is unhighlighted and the labels cleared even if
            // the new pick is cancelled.
            CleanUpCurveEntity();

            selectedEntity = null;

            Curve tempCurveEntity = null;
            CurveUtility.PromptUserForCurve(ref tempCurveEntity);
            // A cancelled pick leaves tempCurveEntity null, and the previous selection is already
            // cleared.
            if (tempCurveEntity == null)
                return;

            curveEntity1 = tempCurveEntity;

            // Produces a label such as "Line: [1F4]", pairing the type label with the entity
            // handle.
            string curveHandleText = curveEntity1?.Handle.ToString() ?? string.Empty;
            Properties.Settings.Default.userBikeLaneEntityId =
                $"{GetSelectedEntityDisplayName(curveEntity1)}: [{curveHandleText}]";
            // Start and end default to the curve's own endpoints until the point buttons pick
            // other points.
            Properties.Settings.Default.userBikeLaneEntityStartPoint = CurveUtility.FormatCurvePoint(curveEntity1.StartPoint);
            Properties.Settings.Default.userBikeLaneEntityEndPoint = CurveUtility.FormatCurvePoint(curveEntity1.EndPoint);
            // selectedEntity refers to the same object as curveEntity1, so disposing one in
            // CleanUpCurveEntity affects both.
            selectedEntity = curveEntity1;
        }

        /// <summary>
        /// Selects the start point.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ButtonSelectBeginPoint_Click(object sender, RoutedEventArgs e)
        {
            Button button = (Button)sender;
            if (button == null)
                return;

            // No curve has been picked yet, so there is nothing to read a point from.
            if (curveEntity1 == null)
                return;

            string snappedPrettyPoint = GetSelectedPointMessage(out Point3d selectedPoint);

            Properties.Settings.Default.userBikeLaneEntityStartPoint = snappedPrettyPoint;
        }

        /// <summary>
        /// Selects the end station
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ButtonSelectEndStaDWG_Click(object sender, RoutedEventArgs e)
        {
            Button button = (Button)sender;
            if (button == null)
                return;

            // No curve has been picked yet, so there is nothing to read a point from.
            if (curveEntity1 == null)
                return;

            string snappedPrettyPoint = GetSelectedPointMessage(out Point3d selectedPoint);

            Properties.Settings.Default.userBikeLaneEntityEndPoint = snappedPrettyPoint;
        }
    }
}

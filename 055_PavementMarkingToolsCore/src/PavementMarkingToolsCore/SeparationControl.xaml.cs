/*
 * Code-behind for a WPF panel that draws separation stripes between two picked AutoCAD curves and
 * keeps its choices in Settings.Default and Program.settings. The user picks two curves, a start
 * and end point read on the first curve, a pay item and an alignment, and ButtonDrawStripes_Click
 * builds a centerline between the curves and passes it to SeparationStripes.DrawByEntity. It
 * builds that centerline either from the stored points or from points placed interactively with a
 * jig. The fields curveEntity1, curveEntity2, startpoint and endpoint are shared by the selection
 * handlers and the drawing code. The flags IsUpdatingUi and isRefresh make
 * AlignmentCombo_SelectionChanged ignore selection changes that the code itself causes.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Common;
using PavementMarkingToolsCore.Drawing;
using PavementMarkingToolsCore.Properties;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Curve = Autodesk.AutoCAD.DatabaseServices.Curve;
using MessageBox = System.Windows.MessageBox;
using Alignment = Autodesk.Civil.DatabaseServices.Alignment;

namespace PavementMarkingToolsCore
{
    public partial class SeparationControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Alignments from the drawing, used as the alignment choices; SetProperty raises
        /// PropertyChanged only through ObservableObjectUtility.
        /// </summary>
        private ObservableCollection<Alignment> alignments;
        public ObservableCollection<Alignment> Alignments
        {
            get { return alignments; }
            set { SetProperty(ref alignments, value); }
        }

        /// <summary>
        /// Picks a theme from the AutoCAD COLORTHEME system variable: a value of 0 maps to
        /// Program.DarkTheme and any other integer to Program.LightTheme.
        /// </summary>
        public static string Theme
        {
            get
            {
                // int.Parse throws if the variable's text is not an integer, so this getter can
                // throw.
                var colorTheme = (int.Parse(Application.GetSystemVariable("COLORTHEME").ToString()));
                return colorTheme == 0 ? Program.DarkTheme : Program.LightTheme;
            }
        }

        private ObservableCollection<string> alignmentnames;
        public ObservableCollection<string> AlignmentNames
        {
            get { return alignmentnames; }
            set
            {
                // This setter raises PropertyChanged on every assignment, without the old-value
                // comparison that goes through SetProperty.
                alignmentnames = value;
                NotifyPropertyChanged("AlignmentNames");
            }
        }

        private string logFilePath;
        public string LogFilePath
        {
            get { return logFilePath; }
            set { SetProperty(ref logFilePath, value); }
        }

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so each setter above notifies
        /// under its own name without passing a string.
        /// </summary>
        private bool SetProperty<T>(ref T storage, T value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = "")
         => ObservableObjectUtility.SetProperty(ref storage, value, NotifyPropertyChanged, propertyName);

        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// True while the constructor fills the controls, so that AlignmentCombo_SelectionChanged
        /// returns early and neither changes highlighting nor overwrites the stored alignment name.
        /// </summary>
        private bool IsUpdatingUi { get; set; } = false;

        /// <summary>
        /// Set around code that rewrites userSeparationAlignmentName itself, so any
        /// SelectionChanged raised during that write is ignored by AlignmentCombo_SelectionChanged.
        /// </summary>
        private bool isRefresh = false;

        public Alignment Alignment { get; set; } = null;

        public Entity selectedEntity { get; set; } = null;
        public Entity selectedMatchEntity { get; set; } = null;

        public string SeparationAlignmentName { get; set; } = string.Empty;

        /// <summary>
        /// Start and end of the span to stripe. GetCurve1 sets them to the first curve's ends, the
        /// begin and end buttons replace them with points read on that curve, and dynamic placement
        /// overwrites them with the jig's points.
        /// </summary>
        private Point3d startpoint { get; set; }
        private Point3d endpoint { get; set; }
        /// <summary>
        /// The two picked boundary curves. Each is unhighlighted and disposed by its CleanUp method
        /// before it is replaced.
        /// </summary>
        private Curve curveEntity1 { get; set; }
        private Curve curveEntity2 { get; set; }

        public SeparationControl()
        {
            // Set before InitializeComponent so that selection events raised while the controls
            // are built and filled are ignored.
            IsUpdatingUi = true;
            {
                this.InitializeComponent();
                this.DataContext = Program.settings;
                ExpanderSepPointsDWG.Visibility = Visibility.Visible; // default

                // Both curve fields are still null here, so these calls only clear the stored
                // element ids and points left from an earlier session.
                CleanUpCurveEntity1();
                CleanUpCurveEntity2();

                InitAlignments();

                try
                {
                    // Settings are saved and then reloaded before the pay item history is read
                    // into the combo box.
                    Program.settings.SaveSettings();
                    Program.settings.LoadSettings();

                    // The combo box holds a blank PavementMarking first, followed by the separator
                    // history, so index 0 always means no pay item.
                    ComboBoxSeperatorStripe.Items.Clear();
                    // Add an empty item at the start
                    PavementMarking emptyItem = new PavementMarking();
                    emptyItem.PayitemDisplay = "";
                    ComboBoxSeperatorStripe.Items.Add(emptyItem);

                    // Add items from the history
                    foreach (var pm in Program.settings.SeperatorPayItemHistory)
                    {
                        ComboBoxSeperatorStripe.Items.Add(pm);
                    }

                    // Set the selected index to the first item (the empty item) if there are items
                    if (ComboBoxSeperatorStripe.Items.Count > 0)
                    {
                        // Selecting the blank item means no pay item is preselected;
                        // ButtonDrawStripes_Click then rejects the draw until the user picks one.
                        ComboBoxSeperatorStripe.SelectedIndex = 0;
                    }


                }
                catch (Exception ex)
                {
                    LoggerUtility.Log("Exception - SeparationControl: " + ex.Message);
                    LoggerUtility.LogEx(ex);
                }

                // Reached even when the try block fails, so the log path is always set and
                // IsUpdatingUi is always cleared.
                LogFilePath = Program.GetLogFilePath;
                IsUpdatingUi = false;
            }
        }

        private void ButtonAngleByTwoPoints_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // pick two points to set up angle
                var tr = Active.Database.TransactionManager.StartTransaction();
                // The document is locked because the point prompts run from a WPF event handler
                // rather than from an AutoCAD command.
                using (Active.Document.LockDocument())
                using (tr)
                {
                    Point3d firstPoint = StripingUtilityDWG.GetPoint(tr, "Select first point");
                    Point3d secondPoint = StripingUtilityDWG.GetPoint(tr, "Select second point");

                    // what is angle in degrees between firstPoint.X/Y and secondPoint.X/Y
                    double deltaX = secondPoint.X - firstPoint.X;
                    // The angle is taken from the first point to the second, so the order in which
                    // the points are picked sets the direction.
                    double deltaY = secondPoint.Y - firstPoint.Y;

                    // Calculate the angle in radians
                    double angleInRadians = Math.Atan2(deltaY, deltaX);

                    // Convert the angle to degrees
                    int angleInDegrees = (int)(angleInRadians * 180 / Math.PI);

                    // Normalize the angle to the range [0, 360)
                    if (angleInDegrees < 0)
                    {
                        // Atan2 returns a value in (-π, π], and the cast truncates toward zero.
                        // For example, points (0,0) and (1,-1) give -45, which becomes 315. A raw
                        // value of -0.4 truncates to 0 and is left unchanged.
                        angleInDegrees += 360;
                    }

                    // The angle is stored both in settings and in the text box, so both show the
                    // same whole-degree value.
                    Settings.Default.userSeparationAngle = angleInDegrees;
                    TextBoxStripeAngle.Text = angleInDegrees.ToString();

                    tr.Commit();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void ButtonDrawStripes_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Two checks: the first covers an empty list, and the second covers the blank item
                // or typed whitespace.
                if (ComboBoxSeperatorStripe.Items.Count == 0)
                {
                    Active.InfoMessage("Select pay item and try again.");
                    return;
                }
                if (ComboBoxSeperatorStripe.Text.Trim().Length == 0)
                {
                    Active.InfoMessage("Select pay item and try again.");
                    return;
                }

                // The pay item is found by the combo's displayed text in the history, and it is
                // stored in Program.iStripe, where both drawing paths read it.
                Program.iStripe = PavementMarking.GetPavementMarkingFromName(Program.settings.SeperatorPayItemHistory, ComboBoxSeperatorStripe.Text);

                // A missing curve is prompted for here. A curve that was picked earlier is reused
                // as it is.
                if (curveEntity1 == null)
                {
                    GetCurve1();
                }
                if (curveEntity2 == null)
                {
                    GetCurve2();
                }
                // Either prompt may have been cancelled, which leaves its field null; nothing is
                // drawn in that case.
                if (curveEntity1 == null || curveEntity2 == null)
                {
                    return;
                }

                // If dynamic mode, we use the dynamic approach exclusively
                if (Settings.Default.userSeparationMode.Equals("Dynamic Placement", StringComparison.OrdinalIgnoreCase))
                {
                    // The mode string is compared case-insensitively. Any other mode uses the
                    // stored startpoint and endpoint in the else branch.
                    DrawSeparationDynamically();
                }
                else
                {

                    // In this mode the span comes from GetCurve1's defaults or from the begin and
                    // end buttons, not from interactive picking.
                    var centerLine = CenterLineBetween2Plines.GetCenterLineCurve(curveEntity1, curveEntity2, startpoint, endpoint);

                    if (centerLine == null)
                    {
                        LoggerUtility.Log("Separation: Unable to define center path between curves.");
                        return;
                    }

                    SeparationStripes.DrawByEntity(Program.iStripe, centerLine, curveEntity1, curveEntity2, Settings.Default.userSeparationAlignmentName);
                }


            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("Exception - ButtonDrawStripes_Click: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }

        private void DrawSeparationDynamically()
        {
            // The jig previews the placement between the two curves, and the loop below feeds it
            // points until it reports IsComplete.
            SeparationDynamicPlacementJig jig = new SeparationDynamicPlacementJig(curveEntity1, curveEntity2);

            try
            {
                // Prompt loop to collect start and end points
                while (!jig.IsComplete)
                {
                    // Each Drag call collects one point. Any status other than OK (for example,
                    // Escape) returns without drawing, and the finally block still removes the
                    // preview.
                    PromptResult jigResult = Active.Editor.Drag(jig);

                    if (jigResult.Status == PromptStatus.OK)
                    {
                        // AcceptCurrentPoint returns false when the new point equals the one
                        // already accepted; the loop then prompts again without moving to the next
                        // point.
                        bool isValid = jig.AcceptCurrentPoint();
                        if (!isValid)
                        {
                            Active.Editor.WriteMessage("\nThe start and end points must be different.");
                            continue;
                        }
                    }
                    else
                    {
                        // User canceled or error occurred
                        return;
                    }
                }

                // Capture the final points from the jig
                startpoint = jig.StartPoint;
                // The jig's points replace those from GetCurve1 or the begin and end buttons, so a
                // later fixed-mode draw reuses them.
                endpoint = jig.EndPoint;

                // Update saved settings
                Settings.Default.userSeparationStartPoint = CurveUtility.FormatCurvePoint(startpoint);
                // Saving the formatted points keeps the bound point displays in step with what was
                // drawn.
                Settings.Default.userSeparationEndPoint = CurveUtility.FormatCurvePoint(endpoint);

                // Build the final centerline with dynamic placement
                using (Polyline centerLine = CenterLineBetween2Plines.CreateDynamicCenterLineCurve(curveEntity1, curveEntity2, startpoint, endpoint))
                {
                    // The using statement disposes this temporary polyline after DrawByEntity
                    // returns, so DrawByEntity must finish with it before then.
                    if (centerLine == null)
                    {
                        Active.Editor.WriteMessage("\nUnable to define a center path between the selected entities.");
                        return;
                    }

                    // Both paths end in this same call. They differ only in how the centerline is
                    // built.
                    SeparationStripes.DrawByEntity(
                        Program.iStripe,
                        centerLine,
                        curveEntity1,
                        curveEntity2,
                        Settings.Default.userSeparationAlignmentName
                    );
                }
            }
            finally
            {
                // The preview is removed on every exit path: completion, cancel, the
                // null-centerline return or an exception.
                jig.DisposePreview();
            }
        }

        private void ButtonSelectPayItem_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A null window is treated as the user closing the pay item picker without a
                // choice.
                PayItemDatabaseWindow.TryGetPIDBWindow(out var window);

                if (window == null)
                {
                    return;
                }

                // Create a new PavementMarking object
                PavementMarking newPavementMarking = new PavementMarking(window.SelectedPayItem2);

                // Add to the separator pay item history
                mainuserform.AddPavementMarkingHistory(mainuserform.HistoryType.seperator, newPavementMarking);

                // Save changes
                Program.settings.SaveSettings();
                // Saved and reloaded before the dropdown is rebuilt, so the dropdown reads the
                // history that includes the new entry.
                Program.settings.LoadSettings();


                // Update the ComboBox using the helper function
                UpdateSeperationStripingDropdown(newPavementMarking);
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// The dropdown is rebuilt in the same layout the constructor uses: a blank item first,
        /// then every history entry.
        /// </summary>
        private void UpdateSeperationStripingDropdown(PavementMarking selectedPM)
        {
            // Clear the ComboBox items
            ComboBoxSeperatorStripe.Items.Clear();
            // Add an empty item at the start
            PavementMarking emptyItem = new PavementMarking();
            emptyItem.PayitemDisplay = "";
            ComboBoxSeperatorStripe.Items.Add(emptyItem);
            // Add items from the history
            foreach (var pm in Program.settings.SeperatorPayItemHistory)
            {
                ComboBoxSeperatorStripe.Items.Add(pm);
            }

            // Select the first history item if there is one
            if (ComboBoxSeperatorStripe.Items.Count > 1)
            {
                // Index 1 is the first history entry after the blank item. If the history is
                // empty, nothing is selected.
                ComboBoxSeperatorStripe.SelectedIndex = 1;
            }
        }

        private void GetCurve1()
        {
            // The old curve is released before the prompt, so cancelling leaves no first curve and
            // cleared settings rather than the previous pick.
            CleanUpCurveEntity1();

            var resultCurve = (Curve)null;

            // PromptUserForCurve leaves resultCurve null when the user cancels.
            CurveUtility.PromptUserForCurve(ref resultCurve);

            if (resultCurve == null)
            {
                return; // user cancelled
            }

            curveEntity1 = resultCurve;
            // The stored id has the form "<display name>: [<handle>]" and is used only for
            // display.
            var objHandle = $"{curveEntity1?.Handle}";
            Settings.Default.userSeparationElement1Id =
                $"{CurveUtility.GetSelectedEntityDisplayName(curveEntity1)}: [{objHandle}]";
            // A new first curve resets the span to its full length, which undoes earlier begin and
            // end point picks.
            startpoint = resultCurve.StartPoint;
            endpoint = resultCurve.EndPoint;

            Settings.Default.userSeparationStartPoint = CurveUtility.FormatCurvePoint(curveEntity1.StartPoint);
            Settings.Default.userSeparationEndPoint = CurveUtility.FormatCurvePoint(curveEntity1.EndPoint);
        }


        private void SeparationButtonSelectEntity_Click(object sender, RoutedEventArgs e)
        {
            GetCurve1();
        }

        private void GetCurve2()
        {
            // As with the first curve, a cancel here still clears the previous second curve. The
            // span points are not changed.
            CleanUpCurveEntity2();

            var resultCurve = (Curve)null;

            CurveUtility.PromptUserForCurve(ref resultCurve);

            if (resultCurve == null)
            {
                return; // user cancelled
            }

            curveEntity2 = resultCurve;
            var objHandle = $"{curveEntity2?.Handle}";
            // Uses the same "<display name>: [<handle>]" format as the first curve's id.
            Settings.Default.userSeparationElement2Id = $"{CurveUtility.GetSelectedEntityDisplayName(curveEntity2)}: [{objHandle}]";
        }

        private void SeparationButtonSelectEntity2_Click(object sender, RoutedEventArgs e)
        {
            GetCurve2();
        }

        /// <summary>
        /// Rebuilds the alignment list from the drawing and chooses the stored or first alignment,
        /// so Alignment stays null when the drawing has none.
        /// </summary>
        private void InitAlignments()
        {
            Alignment = null;
            Alignments = new ObservableCollection<Alignment>();
            // SetAlignmentNames fills the given collection in place, so the bound list updates
            // through the collection itself.
            AlignmentUtility.SetAlignmentNames(Alignments);

            if (Alignments.Count > 0)
            {
                SetSelectedAlignmentByIndex();
            }
            else
            {
                // Stripes can still be drawn, but the message warns that the quantity takeoff
                // needs an alignment.
                Active.InfoMessage("Alignments not found. Alignment must be set for QTO.");
            }

            // Highlights whichever alignment was chosen above, passing null when none was found.
            AlignmentHighlight.SetAlignmentHighlight(Alignment, true);
        }

        /// <summary>
        /// Set Alignment Name settings and Alignment property based on PavementMarkingToolsCore.Properties.userSeparationAlignmentName settings.
        /// If Alignment name setting is empty, then set to first Alignment in dropdown.
        /// </summary>
        private void SetSelectedAlignmentByIndex()
        {
            // Callers check that Alignments is not empty, so Alignments[0] exists here. The first
            // alignment is also written back as the stored name.
            if (string.IsNullOrWhiteSpace(PavementMarkingToolsCore.Properties.Settings.Default.userSeparationAlignmentName))
            {
                PavementMarkingToolsCore.Properties.Settings.Default.userSeparationAlignmentName = Alignments[0].Name;
                Alignment = Alignments[0];
            }
            else
            {
                // The stored name is turned into a list position by AlignmentUtility, and that
                // position is used directly as the index.
                var index = AlignmentUtility.GetSelectedAlignmentIndex(Alignments, PavementMarkingToolsCore.Properties.Settings.Default.userSeparationAlignmentName);
                Alignment = Alignments[index];
            }
        }


        private void SeparationMatch_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // --- 1) Prompt for a separation stripe ---
                var ed = Active.Document.Editor;
                // Reads the settings stored on an existing stripe back into this panel, so the
                // next draw matches that stripe.
                var peo = new PromptEntityOptions("\nSelect a Separation Stripe:  ");
                peo.SetRejectMessage("\nObject must be a Separation Stripe: ");
                // With exactMatch set to true, only Polyline itself is accepted and classes
                // derived from it are rejected.
                peo.AddAllowedClass(typeof(Polyline), true);

                var per = ed.GetEntity(peo);


                if (per.Status != PromptStatus.OK)
                {
                    // User canceled or error
                    return;
                }

                // --- 2) Open the stripe and highlight it ---
                using (var tr = Active.Database.TransactionManager.StartTransaction())
                {
                    var ent = tr.GetObject(per.ObjectId, OpenMode.ForRead) as Entity;
                    // The entity reference is kept after its transaction commits; this handler
                    // uses it only for the highlight.
                    selectedMatchEntity = ent;
                    GreenBikeLaneHelpers.HighLightEntity(ent);
                    tr.Commit();
                }

                // Two sources are read: the stripe's XData for the pay item, and the "Separation"
                // Xrecord for the drawing parameters.
                var xdata = StripingUtilityDWG.GetStripeXData(per.ObjectId);

                TypedValue[] xrecordVals = GreenBikeLaneHelpers.GetXrecordValues(per.ObjectId, "Separation");


                // get the pay item description from the stripe data
                // find the item in ComboBoxSeperatorStripe which matches the description
                // and select it


                var payItemDescription = string.Empty;
                // XData entry 3 is expected to hold "key=value" text. A shorter array or a null
                // value leaves the pay item selection unchanged.
                if (xdata != null && xdata.Length > 3 && xdata[3].Value != null)
                {
                    var line = xdata[3].Value.ToString();
                    // The limit of 2 splits only at the first '=', so "A=B=C" gives "A" and "B=C".
                    // Text without '=' leaves payItemDescription empty.
                    var parts = line.Split(new[] { '=' }, 2);

                    if (parts.Length > 1)
                        payItemDescription = parts[1].Trim();

                    // The first history item whose description contains the text (ignoring case)
                    // wins. An empty search text matches the first item that has any description.
                    var selectedItem = ComboBoxSeperatorStripe.Items
          .OfType<PavementMarking>()
          .FirstOrDefault(x => 
              !string.IsNullOrWhiteSpace(x.PavementPayItem?.attributes?.Description) &&
              x.PavementPayItem.attributes.Description
                  .Contains(payItemDescription, StringComparison.OrdinalIgnoreCase));

                    // If nothing matches, selectedItem is null and the combo selection is cleared.
                    ComboBoxSeperatorStripe.SelectedItem = selectedItem;
                }


                // Xrecord positions 0 to 3 hold spacing, angle, stripe type and placement mode,
                // read as strings with an empty default.
                var dblSeparationSpacing = GreenBikeLaneHelpers.GetTypedValueString(xrecordVals, 0, string.Empty);
                var dblSeparationAngle = GreenBikeLaneHelpers.GetTypedValueString(xrecordVals, 1, string.Empty);
                var strSeparationType = GreenBikeLaneHelpers.GetTypedValueString(xrecordVals, 2, string.Empty);
                var strSeparationMode = GreenBikeLaneHelpers.GetTypedValueString(xrecordVals, 3, string.Empty);

                Settings.Default.userSeparationSpacing = Convert.ToDouble(dblSeparationSpacing);
                TextBoxDistanceBetweenStripes.Text = dblSeparationSpacing;

                Settings.Default.userSeparationAngle = Convert.ToDouble(dblSeparationAngle);
                TextBoxStripeAngle.Text = dblSeparationAngle;

                Settings.Default.userSeparationType = strSeparationType;
                ComboBoxStripeType.Text = strSeparationType;

                Settings.Default.userSeparationMode = strSeparationMode;
                ComboBoxPlacementMode.Text = strSeparationMode;


                // Refresh Alignment combobox
                isRefresh = true;
                // This rewrites the current alignment's name while isRefresh is set, so any combo
                // SelectionChanged it raises is ignored.
                Settings.Default.userSeparationAlignmentName = Alignment.Name;
                isRefresh = false;
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void AlignmentCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Ignores selections made while the constructor runs or during the refresh blocks,
            // which set these flags themselves.
            if (IsUpdatingUi || isRefresh)
            {
                return;
            }

            // Fade removed alignments
            foreach (var removedItem in e.RemovedItems.OfType<Alignment>())
            {
                // Every deselected alignment is unhighlighted before the new one is highlighted,
                // so only the current choice stays lit.
                AlignmentHighlight.SetAlignmentHighlight(removedItem, false);
            }

            // Highlight the newly selected alignment
            var addedItem = e.AddedItems.OfType<Alignment>().FirstOrDefault();
            // An empty AddedItems collection (for example, after the list is cleared) is logged,
            // and the current Alignment is kept.
            if (addedItem == null)
            {
                LoggerUtility.Log("AlignmentCombo_SelectionChanged: Alignment is null. Unable to retreive alignment = " + Settings.Default.userSeparationAlignmentName);

                return;
            }

            Alignment = addedItem;
            AlignmentHighlight.SetAlignmentHighlight(Alignment, true);

            // The name is stored so that the next InitAlignments or refresh selects this alignment
            // again.
            Settings.Default.userSeparationAlignmentName = Alignment.Name;

        }

        /// <summary>
        /// Clean up CurveEntity1 reference and reset any control references
        /// </summary>
        private void CleanUpCurveEntity1()
        {
            // The first curve owns the span points, so they are cleared together with its id.
            Settings.Default.userSeparationElement1Id = string.Empty;
            Settings.Default.userSeparationStartPoint = string.Empty;
            Settings.Default.userSeparationEndPoint = string.Empty;

            // Unhighlighting before disposing removes the selection highlight from the drawing
            // before the reference is released.
            if (curveEntity1 != null)
            {
                curveEntity1.Unhighlight();
                curveEntity1.Dispose();   // Let AutoCAD release internal references
                curveEntity1 = null;      // Null so we won’t use a stale reference
            }
        }

        /// <summary>
        /// Clean up CurveEntity2 reference and reset any control references
        /// </summary>
        private void CleanUpCurveEntity2()
        {
            // Only the id is cleared, because the span points belong to the first curve.
            Settings.Default.userSeparationElement2Id = string.Empty;

            if (curveEntity2 != null)
            {
                curveEntity2.Unhighlight();
                curveEntity2.Dispose();   // Let AutoCAD release internal references
                curveEntity2 = null;      // Null so we won’t use a stale reference
            }
        }

        private void ButtonSelectBeginPoint_Click(object sender, RoutedEventArgs e)
        {
            // Both begin and end buttons read on curveEntity1, not the second curve.
            Button btn = (Button)sender;

            if (btn == null) return;

            // Start and end points are both read on the first curve, so nothing happens until it
            // is chosen. If the read fails, the current point is kept.
            if (curveEntity1 == null) return;

            Point3d selfRef;
            startpoint = CurveUtility.ReadPointFromCurve(curveEntity1, out selfRef) ? selfRef : startpoint;
            // The point is stored formatted in every case, including when it is left unchanged.
            Settings.Default.userSeparationStartPoint = CurveUtility.FormatCurvePoint(startpoint);

        }

        private void ButtonSelectEndStaDWG_Click(object sender, RoutedEventArgs e)
        {
            Button btn = (Button)sender;

            if (btn == null) return;

            // Like the begin button, this does nothing until a first curve has been chosen. If the
            // read fails, the current end point is kept.
            if (curveEntity1 == null) return;

            Point3d selfRef;
            endpoint = CurveUtility.ReadPointFromCurve(curveEntity1, out selfRef) ? selfRef : endpoint;

            Settings.Default.userSeparationEndPoint = CurveUtility.FormatCurvePoint(endpoint);

        }

        private void btnOpenLogFolder_Click(object sender, RoutedEventArgs e)
        {
            // Opens the log at the path set in the constructor from Program.GetLogFilePath.
            UIUtility.OpenLoggerFile(LogFilePath);
        }

        private void AlignmentButton_Click(object sender, RoutedEventArgs e)
        {
            // Unhighlight old alignment if needed
            AlignmentHighlight.SetAlignmentHighlight(Alignment, false);

            // The old alignment was unhighlighted above, so a cancel here leaves it selected but
            // not highlighted.
            if (!AlignmentUtility.PromptUserForAlignment(out var selectedAlignment))
            {
                return;
            }

            if (!Alignments.Contains(selectedAlignment))
            {
                // A picked alignment that is missing from the list is appended, so the combo can
                // show it.
                Alignments.Add(selectedAlignment);
            }

            // Update
            Alignment = selectedAlignment;
            AlignmentHighlight.SetAlignmentHighlight(Alignment, true);

            // Refresh the combo for show and reselect newly added!
            isRefresh = true;
            // Writing the name under isRefresh reselects the alignment without
            // AlignmentCombo_SelectionChanged repeating the highlight work.
            Settings.Default.userSeparationAlignmentName = Alignment.Name;
            isRefresh = false;
        }

        private void ButtonRefreshAlignmentCombo_Click(object sender, RoutedEventArgs e)
        {
            // Does nothing until an alignment has been chosen.
            if (Alignment == null) return;

            isRefresh = true;

            AlignmentHighlight.SetAlignmentHighlight(Alignment, true);
            // Refills the list from the drawing; the stored name then chooses which entry becomes
            // Alignment.
            AlignmentUtility.SetAlignmentNames(Alignments);

            if (Alignments.Count > 0)
            {
                // Update selection
                SetSelectedAlignmentByIndex();
            }
            else
            {
                Active.InfoMessage("Alignments not found. Alignment must be set for QTO.");
            }

            // Cleared on the normal path only; an exception above would leave isRefresh set and
            // block later combo handling.
            isRefresh = false;
        }
    }
}

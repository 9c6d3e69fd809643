/*
 * A WPF panel for AutoCAD Civil 3D that turns picked arcs into solid-hatched end cap paint areas
 * and tags each hatch with a pay item and an offset distance. The pay item dropdown always starts
 * with a blank entry, followed by the saved end cap history in Program.settings. The draw paths
 * (selectEndCap and selectArcs) read each arc and pass its geometry to DrawNewArc, which builds
 * the offset arc, closing lines, region, hatch and records in model space. EndCapMatch_Click reads
 * those records back from an existing hatch to restore the dropdown selection and offset. The
 * alignment and curve pickers keep their choices in Settings.Default, so the selections survive
 * between sessions.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using Common;
using Microsoft.Win32;
using PavementMarkingToolsCore.Drawing;
using PavementMarkingToolsCore.Properties;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using System.Xml.Serialization;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using Exception = System.Exception;
using Line = Autodesk.AutoCAD.DatabaseServices.Line;
using Object = System.Object;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;

namespace PavementMarkingToolsCore
{
    /// <summary>
    ///     Interaction logic for EcpUC.xaml
    /// </summary>
    public partial class EcpUC : UserControl, INotifyPropertyChanged
    {
        #region UiPreference

        /// <summary>
        /// Reads the COLORTHEME system variable each time it is accessed. A value of 0 selects the
        /// dark theme, and any other value selects the light one. SetAlignmentTheme uses the result
        /// as a file name inside a pack URI.
        /// </summary>
        public static string Theme
        {
            get
            {
                var colorTheme = int.Parse(Application.GetSystemVariable("COLORTHEME").ToString());
                return colorTheme == 0 ? Program.DarkTheme : Program.LightTheme;
            }
        }

        #endregion UiPreference

        public string ECPAlignmentName { get; set; } = string.Empty;
        /// <summary>
        /// Set to true while the alignment picker and refresh handlers change the selection in
        /// code, and reset to false once they finish.
        /// </summary>
        private bool isRefresh = false;
        /// <summary>
        /// True only while the constructor runs InitializeComponent and InitAlignments.
        /// </summary>
        private bool IsUpdatingUi = false;

        #region upper

        /// <summary>
        /// Holds the curve picked in EndCapButtonSelectEntity_Click. CleanUpCurveEntity
        /// unhighlights it, disposes it and sets it to null. While it is null, the begin and end
        /// point buttons do nothing.
        /// </summary>
        private Curve curveEntity1 { get; set; }

        private ObservableCollection<Alignment> alignments;

        /// <summary>
        /// Replacing the collection raises PropertyChanged through SetProperty, so bound controls
        /// pick up the new instance. The refresh handler refills the existing instance instead of
        /// assigning a new one.
        /// </summary>
        public ObservableCollection<Alignment> Alignments
        {
            get => alignments;
            set => SetProperty(ref alignments, value);
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so setters can call this without
        /// passing a string.
        /// </summary>
        private void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Hands the comparison and assignment to ObservableObjectUtility, passing
        /// NotifyPropertyChanged as the callback. It returns whatever bool that utility reports.
        /// </summary>
        private bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = "")
        {
            return ObservableObjectUtility.SetProperty(ref storage, value, NotifyPropertyChanged, propertyName);
        }

        /// <summary>
        /// This is a plain auto-property that raises no change notification. For that reason the
        /// handlers also assign AlignmentCombo.SelectedItem directly.
        /// </summary>
        public Alignment SelectedAlignment { get; set; } = null;
        public Entity selectedEntity { get; set; } = null;
        public Entity selectedMatchEntity { get; set; } = null;

        /// <summary>
        /// ENdCap Alignment Selection
        /// </summary>
        public Alignment Alignment { get; set; } = null;

        /// <summary>
        /// DataContext is set before InitAlignments assigns Alignments, so the setter's
        /// notification reaches controls that are already bound. IsUpdatingUi covers only that
        /// setup and is cleared before the dropdown is filled.
        /// </summary>
        public EcpUC()
        {
            IsUpdatingUi = true;
            InitializeComponent();
            DataContext = this;

            InitAlignments();

            IsUpdatingUi = false;
            // The blank PavementMarking stays at index 0 as the "nothing chosen" entry. selectArcs
            // refuses to draw while SelectedIndex is 0 or lower.
            var item = new PavementMarking();
            item.PayitemDisplay = "";
            EndCapPaintComboBox.Items.Add(item);
            foreach (var i in Program.settings.EndCapPayItemHistory)
                EndCapPaintComboBox.Items.Add(i);
            // The blank entry was just added, so this test always passes. Index 0, the blank
            // entry, is selected at startup.
            if (EndCapPaintComboBox.Items.Count > 0)
                EndCapPaintComboBox.SelectedIndex = 0;
        }

        /// <summary>
        ///     Alignment section
        /// </summary>
        private void InitAlignments()
        {
            // Starts from an empty collection that SetAlignmentNames fills from the drawing.
            Alignments = new ObservableCollection<Alignment>();

            AlignmentUtility.SetAlignmentNames(Alignments);

            // With at least one alignment, SetSelectedAlignmentByIndex restores the saved choice
            // or falls back to the first entry. With none, only a message is shown and
            // SelectedAlignment keeps its previous value, which is null on construction.
            if (Alignments.Count > 0)
            {
                SetSelectedAlignmentByIndex();
            }
            else
            {
                Active.InfoMessage("Alignments not found. Alignment must be set on each block for QTO.\n");
            }

            // Clears any highlight left on the selected alignment when the panel opens.
            AlignmentHighlight.SetAlignmentHighlight(SelectedAlignment, false);
        }

        // update the end cap paint dropdown
        private void UpdateEndCapPaintDropdown(PavementMarking selectedPM)
        {
            // Rebuilds the list from scratch so it matches the history just reloaded. Count > 1
            // means at least one history entry sits behind the blank, and that first history entry
            // is then selected.
            EndCapPaintComboBox.Items.Clear();
            var item = new PavementMarking();
            item.PayitemDisplay = "";
            EndCapPaintComboBox.Items.Add(item);
            foreach (var i in Program.settings.EndCapPayItemHistory)
                EndCapPaintComboBox.Items.Add(i);
            if (EndCapPaintComboBox.Items.Count > 1)
                EndCapPaintComboBox.SelectedIndex = 1;
        }

        /// <summary>
        /// Takes the pay item currently chosen in the pay item database window, records it in the
        /// end cap history, persists the settings and refreshes the dropdown. If the window cannot
        /// be obtained, it returns without changing anything.
        /// </summary>
        private void EndCapPaintBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                PayItemDatabaseWindow.TryGetPIDBWindow(out var pidb);
                if (pidb == null)
                {
                    return;
                }

                var selectedPM = new PavementMarking(pidb.SelectedPayItem2);
                mainuserform.AddPavementMarkingHistory(mainuserform.HistoryType.endCapPaint, selectedPM);
                // Saving before loading makes the in-memory settings match what was written.
                // Loading first would drop the entry that was just added.
                Program.settings.SaveSettings();
                Program.settings.LoadSettings();
                UpdateEndCapPaintDropdown(selectedPM);
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Draws a copy of the arc shrunk by the user offset, then fills the area between that arc
        /// and its chord with a solid hatch. For example, radius 10 with offset 2 gives a radius 8
        /// arc with the same center, normal and angles. The temporary arc and lines are erased
        /// afterwards, while the region and hatch remain.
        /// </summary>
        public void DrawNewArc(double arcStartAngle, double arcEndAngle, double radius, Point3d centerPoint,
            Vector3d norm)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var db = doc.Database;
            var ed = doc.Editor;
            Point3d startPoint;
            Point3d endPoint;
            // userOffsetDistance is stored as a decimal setting and is converted here so it can be
            // used with the double-valued radius.
            var newRadius = radius - Convert.ToDouble(Settings.Default.userOffsetDistance);
            double arcArea;

            // Document locking is required because this runs from a panel event rather than from a
            // command context.
            using (doc.LockDocument())

            {
                using (var transaction = db.TransactionManager.StartTransaction())

                {
                    var bt = transaction.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                    // Model space is opened for write because every new entity is appended to it.
                    var ms = transaction.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                    var centerPointNew = centerPoint;

                    var arc = new Arc(centerPointNew, norm, newRadius, arcStartAngle, arcEndAngle);

                    // The arc is built directly in the plane of the picked arc's normal, so the
                    // transform is the identity.
                    var transform = Matrix3d.Identity;
                    arc.TransformBy(transform);
                    ms.AppendEntity(arc);
                    transaction.AddNewlyCreatedDBObject(arc, true);
                    startPoint = arc.StartPoint;
                    endPoint = arc.EndPoint;
                    arcArea = arc.Area;

                    // The chord runs from the arc's end point back to its start point, closing the
                    // shape so a region can be formed.
                    var line = new Line(endPoint, startPoint);
                    line.TransformBy(transform);
                    ms.AppendEntity(line);
                    transaction.AddNewlyCreatedDBObject(line, true);

                    // Create a second line
                    var line2 = new Line(startPoint, endPoint);
                    ms.AppendEntity(line2);
                    transaction.AddNewlyCreatedDBObject(line2, true);

                    // Create a collection for the arc and lines
                    var boundary = new DBObjectCollection();
                    boundary.Add(arc);
                    boundary.Add(line);
                    boundary.Add(line2);

// Create a region from the lines
                    var newRegionCollection = new DBObjectCollection();
                    // CreateFromCurves returns one region for each closed loop it finds among the
                    // arc and the lines.
                    var regionCollection = Region.CreateFromCurves(boundary);
                    foreach (Region region in regionCollection) newRegionCollection.Add(region);

// Create a hatch using the region
                    if (newRegionCollection.Count >= 1)
                    {
                        foreach (Entity ent in newRegionCollection)
                        {
                            ms.AppendEntity(ent);
                            transaction.AddNewlyCreatedDBObject(ent, true);
                        }

                        // The hatch is filled with the predefined SOLID pattern and AutoCAD color
                        // index 2.
                        var hatch = new Hatch();
                        hatch.SetDatabaseDefaults();
                        hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID");
                        hatch.Color = Color.FromColorIndex(ColorMethod.ByAci, 2);
                        ms.AppendEntity(hatch);
                        transaction.AddNewlyCreatedDBObject(hatch, true);

                        // The records are attached after AppendEntity because they are keyed by
                        // hatch.ObjectId, which only becomes valid once the hatch is in the
                        // database.
                        addEndCapXData(hatch);
                        addExtraxData(hatch);

                        var objectIds = new ObjectIdCollection();
                        foreach (Entity ent in newRegionCollection) objectIds.Add(ent.ObjectId);

                        // The boundary loop references the appended regions by ObjectId, which is
                        // why the regions were added to model space first.
                        hatch.AppendLoop(HatchLoopTypes.Default, objectIds);

                        hatch.EvaluateHatch(true);

                        // Only the construction curves are erased here; the regions that bound the
                        // hatch stay in the drawing.
                        arc.Erase();
                        line.Erase();
                        line2.Erase();
                    }
                    else
                    {
                        ed.WriteMessage("\nNo end cap paint was created.");
                    }

                    transaction.Commit();
                }
            }
        }

        private void DrawEndCapPaintBtn_Click(object sender, RoutedEventArgs e)
        {
            selectEndCap();
        }

        private void EndCapPaintComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (EndCapPaintComboBox.Text == null)
            {
                DrawEndCapPaintBtn.IsEnabled = false;
            }
            else
            {
                DrawEndCapPaintBtn.IsEnabled = true;
            }
        }

        /// <summary>
        /// Lets the user window-select several arcs at once and draws end cap paint for each one.
        /// DrawNewArc locks the document again and starts its own transaction while this one is
        /// still open, so each hatch is created in a nested transaction that commits before this
        /// outer one does.
        /// </summary>
        private void selectEndCap()
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var db = doc.Database;
            var ed = doc.Editor;
            using (doc.LockDocument())
            {
                using (var transaction = db.TransactionManager.StartTransaction())
                {
                    var options = new PromptSelectionOptions();
                    options.MessageForAdding = "\nSelect arcs to process:";
                    options.AllowDuplicates = false;
                    // Filtering on DxfCode.Start with "ARC" restricts the selection set to arc
                    // entities.
                    var filter = new SelectionFilter(new[]
                    {
                        new TypedValue((int)DxfCode.Start, "ARC")
                    });

                    var result = ed.GetSelection(options, filter);

                    // On cancel or an empty selection the method returns, and leaving the using
                    // block disposes the transaction without committing it.
                    if (result.Status != PromptStatus.OK)
                    {
                        ed.WriteMessage("\nNo valid arc selected.");
                        return;
                    }

                    var selectionSet = result.Value;

                    foreach (SelectedObject id in selectionSet)
                    {
                        if (id == null) continue;
                        var arc = transaction.GetObject(id.ObjectId, OpenMode.ForRead) as Arc;
                        if (arc != null)
                        {
                            // Highlights each processed arc so the user can see which arcs have
                            // been handled.
                            arc.Highlight();
                            var startPoint = arc.StartPoint;
                            var endPoint = arc.EndPoint;
                            var centerPoint = arc.Center;
                            var normal = arc.Normal;
                            var startAngle = arc.StartAngle;
                            var endAngle = arc.EndAngle;
                            var totalAngle = arc.TotalAngle;
                            var length = arc.Length;
                            var radius = arc.Radius;
                            var newRadius = radius;
                            // draw the new arc.
                            DrawNewArc(startAngle, endAngle, radius, centerPoint, normal);
                        }
                        else
                        {
                            ed.WriteMessage("\nSelected object is not an arc.");
                        }
                    }

                    transaction.Commit();
                }
            }
        }

        /// <summary>
        /// Stores the selected pay item's description on the hatch under the "PayItem" key. Nothing
        /// is written when the dropdown text is empty or the selected item has no pay item.
        /// Program.iStripe is also updated as a side effect, by looking up the dropdown text by
        /// name in the end cap history.
        /// </summary>
        private void addEndCapXData(Hatch endCapHatch)
        {
            if (!string.IsNullOrEmpty(EndCapPaintComboBox.Text))
            {
                Program.iStripe = PavementMarking.GetPavementMarkingFromName(Program.settings.EndCapPayItemHistory,
                    EndCapPaintComboBox.Text);
            }

            var pm = (PavementMarking)EndCapPaintComboBox.SelectedItem;

            var payItem = pm?.PavementPayItem;
            if (payItem != null && !string.IsNullOrEmpty(EndCapPaintComboBox.Text))
            {
                XDataUtility.AddXrecord(endCapHatch.ObjectId, "PayItem",
                    new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataAsciiString, payItem.Description)));
            }
        }

        /// <summary>
        /// Stores the offset text box value under the "EndCapPaint" key, using an empty string if
        /// the text is null. EndCapMatch_Click later parses this value back as a decimal.
        /// </summary>
        private void addExtraxData(Hatch endCapHatch)
        {
            var strOffSetDistance = OffSetDistanceText.Text;
            XDataUtility.AddXrecord(endCapHatch.ObjectId, "EndCapPaint",
                new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataAsciiString, strOffSetDistance ?? string.Empty)));
        }

        /// <summary>
        /// Repeatedly prompts for single arcs, drawing each one immediately, until the user presses
        /// ESC or the prompt ends. It does nothing until a non-blank pay item is chosen in the
        /// dropdown. Every pick shares one outer transaction, and that transaction is committed
        /// after the loop ends.
        /// </summary>
        private void selectArcs()
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var db = doc.Database;
            var ed = doc.Editor;
            if (EndCapPaintComboBox.SelectedIndex <= 0)
            {
                ed.WriteMessage("\nPlease make an item selection for the end cap paint.");
            }
            else
            {
                using (doc.LockDocument())

                {
                    using (var transaction = db.TransactionManager.StartTransaction())
                    {
                        while (true)
                        {
                            var entityOptions = new PromptEntityOptions("\nClick an arc to process or press ESC to finish:");
                            entityOptions.SetRejectMessage("\nOnly arcs are allowed.");
                            entityOptions.AddAllowedClass(typeof(Arc), true);

                            var result = ed.GetEntity(entityOptions);

                            // Any status other than OK ends the loop, including ESC, a cancel or a
                            // failed pick.
                            if (result.Status != PromptStatus.OK)
                            {
                                ed.WriteMessage("\nSelection ended.");
                                break;
                            }

                            var arc = transaction.GetObject(result.ObjectId, OpenMode.ForRead) as Arc;
                            if (arc != null)
                            {
                                var startPoint = arc.StartPoint;
                                var endPoint = arc.EndPoint;
                                var centerPoint = arc.Center;
                                var normal = arc.Normal;
                                var startAngle = arc.StartAngle;
                                var endAngle = arc.EndAngle;
                                var totalAngle = arc.TotalAngle;
                                var length = arc.Length;
                                var radius = arc.Radius;
                                var newRadius = radius;

                                DrawNewArc(startAngle, endAngle, radius, centerPoint, normal);
                            }
                            else
                            {
                                ed.WriteMessage("\nSelected object is not an arc.");
                            }
                        }

                        transaction.Commit();
                    }
                }
            }
        }

        /// <summary>
        /// The previous merged dictionaries are cleared before the theme is added, so light and
        /// dark resources never stack up. Theme is re-read on every call, so the result follows the
        /// current COLORTHEME.
        /// </summary>
        public static void SetAlignmentTheme(AlignmentControls uc)
        {
            // Clear previous theme if any
            uc.Resources.MergedDictionaries.Clear();

            // Add the new theme
            uc.Resources.MergedDictionaries.Add(new ResourceDictionary
            {
                Source = new Uri($"pack://application:,,,/PavementMarkingToolsCore;component/Forms/{Theme}",
                    UriKind.Absolute)
            });
        }

        /// <summary>
        /// Delegates to SetAlignmentTheme.
        /// </summary>
        public void ApplyAlignmentTheme(AlignmentControls uc)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var ed = doc.Editor;

            SetAlignmentTheme(uc);
        }

        #endregion upper

        /// <summary>
        /// Copies settings from an existing end cap hatch. It highlights the picked hatch, reads
        /// its "PayItem" and "EndCapPaint" records, selects the matching dropdown item and restores
        /// the offset into both the setting and the text box. If the stored offset is empty or not
        /// a number, decimal.Parse throws after the dropdown has already changed, and the exception
        /// is logged.
        /// </summary>
        private void EndCapMatch_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var ed = Active.Document.Editor;

                var peo = new PromptEntityOptions("\nSelect a End Cap Paint:  ");

                peo.SetRejectMessage("\nObject must be a End Cap Paint: ");

                peo.AddAllowedClass(typeof(Hatch), true);

                var per = ed.GetEntity(peo);

                if (per.Status != PromptStatus.OK) return;

                string xDataValue;
                using (var transaction = Active.Database.TransactionManager.StartTransaction())
                {
                    var selectedIdEntity = transaction.GetObject(per.ObjectId, OpenMode.ForRead) as Entity;
                    selectedMatchEntity = selectedIdEntity;

                    selectedIdEntity.HighLightEntity();

                    transaction.Commit();
                }

                var payItemData = per.ObjectId.GetXrecordValues("PayItem");
                var endCapPaintData = per.ObjectId.GetXrecordValues("EndCapPaint");

                var payItemDescription = payItemData.GetTypedValueString(0);
                xDataValue = endCapPaintData.GetTypedValueString(0);

                // Matches by case-insensitive containment rather than equality, and the first item
                // in list order wins. Items with no description are skipped. If nothing matches,
                // the result is null and the dropdown selection is cleared.
                var matchingPm = EndCapPaintComboBox.Items.OfType<PavementMarking>().FirstOrDefault(x =>
                    !string.IsNullOrWhiteSpace(payItemDescription) &&
                    !string.IsNullOrWhiteSpace(x.PavementPayItem?.attributes?.Description) &&
                    x.PavementPayItem.attributes.Description.Contains(payItemDescription,
                        StringComparison.OrdinalIgnoreCase));

                EndCapPaintComboBox.SelectedItem = matchingPm;
                Settings.Default.userOffsetDistance = decimal.Parse(xDataValue);
                OffSetDistanceText.Text = xDataValue;
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        #region Private Methods

        /// <summary>
        /// Callers check that Alignments is non-empty before calling this. With no saved name, the
        /// first alignment is selected and its name is saved. Otherwise AlignmentUtility works out
        /// the index of the saved name.
        /// </summary>
        private void SetSelectedAlignmentByIndex()
        {
            if (string.IsNullOrWhiteSpace(Settings.Default.userEndCapAlignmentName))
            {
                Settings.Default.userEndCapAlignmentName = Alignments[0].Name;
                SelectedAlignment = Alignments[0];
            }
            else
            {
                var index = AlignmentUtility.GetSelectedAlignmentIndex(Alignments,
                    Settings.Default.userEndCapAlignmentName);
                SelectedAlignment = Alignments[index];
            }
        }

        /// <summary>
        /// Unhighlights the current alignment, lets the user pick one from the drawing and, if a
        /// pick is made, makes it the selected and highlighted alignment. If the pick is cancelled,
        /// the old alignment stays selected but is no longer highlighted.
        /// </summary>
        private void AlignmentImage_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // 1. Unhighlight the currently selected alignment if there is one:
            AlignmentHighlight.SetAlignmentHighlight(SelectedAlignment, false);

            // 2. Prompt to pick a new alignment from the drawing:
            if (!AlignmentUtility.PromptUserForAlignment(out var alignment))
            {
                return;
            }

            // 3. Check if the newly picked alignment already exists in Alignments:
            if (!Alignments.Contains(alignment))
            {
                Alignments.Add(alignment);
            }

            // 4. Highlight the newly picked alignment and update Alignment UI controls:
            SelectedAlignment = alignment;
            AlignmentHighlight.SetAlignmentHighlight(SelectedAlignment, true);

            // Assigning SelectedItem below raises AlignmentCombo_SelectionChanged, and isRefresh
            // brackets that programmatic change.
            isRefresh = true;
            Settings.Default.userEndCapAlignmentName = SelectedAlignment.Name;
            AlignmentCombo.SelectedItem = SelectedAlignment;
            isRefresh = false;
        }

        /// <summary>
        /// Re-reads alignment names from the drawing into the existing collection and restores the
        /// saved selection. If no alignments remain, only a message is shown.
        /// </summary>
        private void ImageRefreshAlignment_MouseDown(object sender, MouseButtonEventArgs e)
        {
            isRefresh = true;
            // Unhighlight the currently selected alignment:
            AlignmentHighlight.SetAlignmentHighlight(SelectedAlignment, false);

            AlignmentUtility.SetAlignmentNames(Alignments);
            if (Alignments.Count > 0)
            {
                SetSelectedAlignmentByIndex();
            }
            else
            {
                Active.InfoMessage("Alignments not found. Alignment must be set on each block for QTO.\n");
            }

            isRefresh = false;
        }

        /// <summary>
        /// Keeps the highlight and the saved name in step with the combo box. Every removed
        /// alignment is unhighlighted, and the first added one becomes selected and highlighted.
        /// When nothing is added, for example when the list is cleared, the event is logged and the
        /// previous SelectedAlignment is kept.
        /// </summary>
        private void AlignmentCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            foreach (var item in e.RemovedItems.OfType<Alignment>())
            {
                AlignmentHighlight.SetAlignmentHighlight(item, false);
            }

            var newAlignment = e.AddedItems.OfType<Alignment>().FirstOrDefault();
            if (newAlignment == null)
            {
                LoggerUtility.Log("AlignmentCombo_SelectionChanged: Alignment is null. Unable to retreive alignment = " +
                                  Settings.Default.userEndCapAlignmentName);
                return;
            }

            SelectedAlignment = newAlignment;
            AlignmentHighlight.SetAlignmentHighlight(SelectedAlignment, true);
            Settings.Default.userEndCapAlignmentName = SelectedAlignment.Name;

            AlignmentCombo.SelectedItem = SelectedAlignment;
        }

        /// <summary>
        /// Builds a readable label for a curve. For example, a Polyline3d gives "3D Polyline". Any
        /// type not listed falls back to its class name, and null gives an empty string.
        /// </summary>
        private static string GetSelectedEntityDisplayName(Curve curve)
        {
            if (curve == null)
            {
                return string.Empty;
            }

            return curve switch
            {
                Line => nameof(Line),
                Polyline => nameof(Polyline),
                Polyline2d => "2D Polyline",
                Polyline3d => "3D Polyline",
                Arc => nameof(Arc),
                Circle => nameof(Circle),
                Ellipse => nameof(Ellipse),
                Spline => nameof(Spline),
                _ => curve?.GetType().Name ?? string.Empty
            };
        }

        /// <summary>
        /// Clears the saved entity id and both saved points, then releases the held curve by
        /// unhighlighting and disposing it.
        /// </summary>
        private void CleanUpCurveEntity()
        {
            Settings.Default.userEndCapEntityId = string.Empty;
            Settings.Default.userEndCapEntityStartPoint = string.Empty;
            Settings.Default.userEndCapEntityEndPoint = string.Empty;

            if (curveEntity1 != null)
            {
                curveEntity1.Unhighlight();
                curveEntity1.Dispose();
                curveEntity1 = null;
            }
        }

        /// <summary>
        /// Reads a point from curveEntity1 and formats each coordinate with up to two decimals. For
        /// example, (12.3456, 7, 0) becomes "(12.35, 7, 0)". Formatting uses the current culture's
        /// decimal separator.
        /// </summary>
        private string GetSelectedPointMessage(out Point3d selectedPoint)
        {
            selectedPoint = StripingUtilityDWG.ReadPointFromCurve(curveEntity1);
            const string formats = "({0}, {1}, {2})";
            return string.Format(formats, selectedPoint.X.ToString("0.##"), selectedPoint.Y.ToString("0.##"),
                selectedPoint.Z.ToString("0.##"));
        }

        #endregion Private Methods

        /// <summary>
        /// Cleanup runs before the prompt, so the old curve and its saved values are gone even if
        /// the user cancels. A successful pick saves a label such as "Arc: [2F]", where the
        /// bracketed part is the entity handle in hexadecimal, along with the curve's start and end
        /// points.
        /// </summary>
        private void EndCapButtonSelectEntity_Click(object sender, RoutedEventArgs e)
        {
            CleanUpCurveEntity();
            selectedEntity = null;
            Curve curve = null;

            CurveUtility.PromptUserForCurve(ref curve);
            if (curve == null)
            {
                return;
            }

            curveEntity1 = curve;
            var curveHandle = curveEntity1?.Handle.ToString() ?? string.Empty;

            Settings.Default.userEndCapEntityId =
                $"{GetSelectedEntityDisplayName(curveEntity1)}: [{curveHandle}]";
            Settings.Default.userEndCapEntityStartPoint = CurveUtility.FormatCurvePoint(curveEntity1.StartPoint);
            Settings.Default.userEndCapEntityEndPoint = CurveUtility.FormatCurvePoint(curveEntity1.EndPoint);

            selectedEntity = curveEntity1;
        }

        /// <summary>
        /// Replaces the saved start point with a point read from the held curve. It does nothing
        /// when no curve has been picked.
        /// </summary>
        private void ButtonSelectBeginPoint_Click(object sender, RoutedEventArgs e)
        {
            var button = (Button)sender;

            if (button == null)
            {
                return;
            }

            if (curveEntity1 == null)
            {
                return;
            }

            var result = GetSelectedPointMessage(out var selectedPoint);
            Settings.Default.userEndCapEntityStartPoint = result;
        }

        /// <summary>
        /// Same as the begin point handler, but it writes the end point setting.
        /// </summary>
        private void ButtonSelectEndStaDWG_Click(object sender, RoutedEventArgs e)

        {
            var button = (Button)sender;

            if (button == null)
            {
                return;
            }

            if (curveEntity1 == null)
            {
                return;
            }

            var result = GetSelectedPointMessage(out var selectedPoint);
            Settings.Default.userEndCapEntityEndPoint = result;
        }
    }
}

/*
 * Lets the user pick two curves, an alignment and a chevron pay item in the drawing, then draws
 * diverge chevron stripes between the two curves. The draw button prompts for any curve not yet
 * chosen. It then either runs a drag jig ("Dynamic Placement" mode) or builds a center curve from
 * the stored start and end points, and hands that curve to DivergeStripes.Draw. curveEntity1/2 and
 * startpoint/endpoint are the shared state, and they are mirrored into Properties.Settings.Default
 * strings for display. DivergeMatch_Click copies the pay item, spacing, type and mode from an
 * existing diverge polyline.
 */
namespace PavementMarkingToolsCore
{
	public partial class DivergeControl : System.Windows.Controls.UserControl, System.ComponentModel.INotifyPropertyChanged
	{
		/// <summary>
		/// Currently chosen alignment, highlighted while selected; set from the saved name, the
		/// combo box or a drawing prompt, and passed by name to the stripe drawing.
		/// </summary>
		public Autodesk.Civil.DatabaseServices.Alignment Alignment { get; set; } = null;
		/// <summary>
		/// Narrow-end point used to bound the center curve; defaults to the start of curve 1, or is
		/// picked on curve 1 or by the jig.
		/// </summary>
		private Autodesk.AutoCAD.Geometry.Point3d startpoint { get; set; }
		/// <summary>
		/// Wide-end point; defaults to the end of curve 1, or is picked on curve 1 or by the jig.
		/// </summary>
		private Autodesk.AutoCAD.Geometry.Point3d endpoint { get; set; }
		public Autodesk.AutoCAD.DatabaseServices.Entity selectedEntity { get; set; } = null;
		/// <summary>
		/// Polyline picked by DivergeMatch_Click whose stored data was copied into the form.
		/// </summary>
		public Autodesk.AutoCAD.DatabaseServices.Entity selectedMatchEntity { get; set; } = null;
		/// <summary>
		/// First bounding curve; held by this control and unhighlighted and disposed in
		/// CleanUpCurveEntity1.
		/// </summary>
		private Autodesk.AutoCAD.DatabaseServices.Curve curveEntity1 { get; set; } = null;
		private Autodesk.AutoCAD.DatabaseServices.Curve curveEntity2 { get; set; } = null;
		/// <summary>
		/// Gives a short label for a curve's type: null gives an empty string, and any unlisted
		/// curve type falls back to its runtime class name.
		/// </summary>
		private static string GetSelectedEntityDisplayName(Autodesk.AutoCAD.DatabaseServices.Curve curve)
		{
			if (curve == null)
				return string.Empty;

			return curve switch
			{
				Autodesk.AutoCAD.DatabaseServices.Line => "Line",
				Autodesk.AutoCAD.DatabaseServices.Polyline => "Polyline",
				Autodesk.AutoCAD.DatabaseServices.Polyline2d => "2D Polyline",
				Autodesk.AutoCAD.DatabaseServices.Polyline3d => "3D Polyline",
				Autodesk.AutoCAD.DatabaseServices.Arc => "Arc",
				Autodesk.AutoCAD.DatabaseServices.Circle => "Circle",
				Autodesk.AutoCAD.DatabaseServices.Ellipse => "Ellipse",
				Autodesk.AutoCAD.DatabaseServices.Spline => "Spline",
				_ => curve?.GetType().Name ?? string.Empty,
			};
		}

		#region Observable Fields

		private System.Collections.ObjectModel.ObservableCollection<Autodesk.Civil.DatabaseServices.Alignment> alignments;
		public System.Collections.ObjectModel.ObservableCollection<Autodesk.Civil.DatabaseServices.Alignment> Alignments
		{
			get => alignments;
			set => SetProperty(ref alignments, value);
		}

		private string logFilePath;
		public string LogFilePath
		{
			get => logFilePath;
			set => SetProperty(ref logFilePath, value);
		}

		#endregion Observable Fields

		/// <summary>
		/// COLORTHEME value 0 selects Program.DarkTheme; any other number selects
		/// Program.LightTheme.
		/// </summary>
		public static string Theme =>
			int.Parse(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("COLORTHEME").ToString()) == 0 ? Program.DarkTheme : Program.LightTheme;

		#region NotifyProperty Method

		/// <summary>
		/// Passes NotifyPropertyChanged to the shared utility as the change callback;
		/// CallerMemberName supplies the calling property's name.
		/// </summary>
		private bool SetProperty<T>(ref T storage, T value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = "") => Common.ObservableObjectUtility.SetProperty(ref storage, value, NotifyPropertyChanged, propertyName);
		public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

		private void NotifyPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = "")
		{
			PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
		}

		#endregion	NotifyProperty Method

		#region Private fields

		/// <summary>
		/// While true, AlignmentCombo_SelectionChanged ignores selection changes, so filling the
		/// list during construction does not rewrite the saved alignment name or highlights.
		/// </summary>
		private bool IsUpdatingUi = false;

		public string DivergeAlignmentName { get; set; } = string.Empty;

		private Autodesk.Civil.DatabaseServices.Alignment selAlignment1 = null;
		private Autodesk.Civil.DatabaseServices.Alignment selAlignment2 = null;
		/// <summary>
		/// Like IsUpdatingUi, but set around a refresh or a settings write so the combo handler
		/// skips the selection changes they cause.
		/// </summary>
		private bool isRefresh = false;
		#endregion Private Fields

		#region Constructor

		/// <summary>
		/// Sets up bindings, clears any earlier curve selection, loads alignments, then fills the
		/// chevron pay item dropdown from the saved history.
		/// </summary>
		public DivergeControl()
		{
			// Set true temporarily
			IsUpdatingUi = true;

			InitializeComponent();
			// XAML bindings resolve against the shared settings object, so UI fields such as the
			// element ids and points follow the Properties.Settings writes made here.
			DataContext = Program.settings;

			// Set default visibility
			ExpanderDivPointsDWG.Visibility = System.Windows.Visibility.Visible;

			// Initialize Curve entity1
			CleanUpCurveEntity1();

			// Initialize Curve entity2
			CleanUpCurveEntity2();

			InitAlignments();

			IsUpdatingUi = false;

			try
			{
				// Settings are saved and then reloaded before ChevronPayItemHistory is read below.
				Program.settings.SaveSettings();
				Program.settings.LoadSettings();

				// A blank item is placed first and selected, so no pay item is chosen until the
				// user picks one.
				ComboBoxChevronStripe.Items.Clear();
				var emptyPayItem = new PavementMarking();
				emptyPayItem.PayitemDisplay = "";
				ComboBoxChevronStripe.Items.Add(emptyPayItem);

				foreach (PavementMarking payItem in Program.settings.ChevronPayItemHistory)
				{
					ComboBoxChevronStripe.Items.Add(payItem);
				}

				if (ComboBoxChevronStripe.Items.Count > 0)
				{
					ComboBoxChevronStripe.SelectedIndex = 0;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.LogEx(ex);
			}

			LogFilePath = Program.GetLogFilePath;

			IsUpdatingUi = false;
		}

		#endregion Constructor

		#region Form Events

		/// <summary>
		/// Validates the pay item, obtains any missing curve by prompting, then draws either by jig
		/// or from the stored points; any exception is logged rather than shown.
		/// </summary>
		private void ButtonDrawChevrons_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			try
			{

				if (ComboBoxChevronStripe.Items.Count == 0)
				{
					Active.InfoMessage("Select pay item and try again.");
					return;
				}

				// Catches the blank first entry, whose display text is empty.
				if (ComboBoxChevronStripe.Text.Trim().Length == 0)
				{
					Active.InfoMessage("Select pay item and try again.");
					return;
				}

				// Resolves the displayed text back to a marking from the chevron history.
				Program.iStripe = PavementMarking.GetPavementMarkingFromName(Program.settings.ChevronPayItemHistory, ComboBoxChevronStripe.Text);
				if (curveEntity1 is null)
				{
					GetCurve1();
				}

				if (curveEntity2 is null)
				{
					GetCurve2();
				}

				// If the user cancels either curve prompt, nothing is drawn and no message is
				// shown.
				if (curveEntity1 is null || curveEntity2 is null)
					return;

				// Mode is compared case-insensitively; every other mode uses startpoint and
				// endpoint as already set by the curve selection or the point buttons.
				if (Properties.Settings.Default.userDivergeMode.Equals("Dynamic Placement", System.StringComparison.OrdinalIgnoreCase))
				{
					DrawChevronsDynamically();
					return;
				}

				// Calc center polyline
				var centerCurve = Drawing.CenterLineBetween2Plines.GetCenterLineCurve(curveEntity1, curveEntity2, startpoint, endpoint);
				if (centerCurve == null)
				{
					LoggerUtility.Log("Diverge: Unable to define center path between curves.");
					return;
				}

				// Pass center polyline and begin/end points to DivergeStripes.Draw
				Drawing.DivergeStripes.Draw(Program.iStripe, centerCurve, curveEntity1, curveEntity2, Properties.Settings.Default.userDivergeAlignmentName);
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("Exception - DivergeControl: " + ex.Message);
				LoggerUtility.LogEx(ex);
			}
		}


		/// <summary>
		/// Repeats the drag until the jig holds both ends. A rejected point (same as the first)
		/// prints a message and the loop continues. A cancel returns without drawing, and the
		/// preview is disposed either way.
		/// </summary>
		private void DrawChevronsDynamically()
		{
			var jig = new Drawing.DivergeDynamicPlacementJig(curveEntity1, curveEntity2);

			try
			{
				while (!jig.IsComplete)
				{
					var pr = Active.Editor.Drag(jig);

					if (pr.Status != Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
						return;

					if (!jig.AcceptCurrentPoint())
					{
						Active.Editor.WriteMessage("\nThe narrow-end and wide-end points must be different.");
					}
				}

				// The accepted jig points replace the stored ends and are shown in the settings
				// fields.
				startpoint = jig.StartPoint;
				endpoint = jig.EndPoint;

				Properties.Settings.Default.userDivergeStartPoint = Drawing.CurveUtility.FormatCurvePoint(startpoint);
				Properties.Settings.Default.userDivergeEndPoint = Drawing.CurveUtility.FormatCurvePoint(endpoint);

				// The center curve is disposed when this method ends, after DivergeStripes.Draw
				// has used it.
				using var centerCurve = Drawing.CenterLineBetween2Plines.CreateDynamicCenterLineCurve(
					curveEntity1,
					curveEntity2,
					startpoint,
					endpoint);

				if (centerCurve == null)
				{
					Active.Editor.WriteMessage("\nUnable to define a center path between the selected entities.");
					return;
				}

				Drawing.DivergeStripes.Draw(
					Program.iStripe,
					centerCurve,
					curveEntity1,
					curveEntity2,
					Properties.Settings.Default.userDivergeAlignmentName);
			}
			finally
			{
				jig.DisposePreview();
			}
		}

		/// <summary>
		/// Opens the pay item database window, adds the chosen item to the chevron history, saves
		/// and reloads settings, then rebuilds the dropdown.
		/// </summary>
		private void ButtonSelectPayItem_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			try
			{
				PayItemDatabaseWindow.TryGetPIDBWindow(out var window);
				if (window == null)
				{
					return;
				}

				PavementMarking item = new PavementMarking(window.SelectedPayItem2);
				mainuserform.AddPavementMarkingHistory(mainuserform.HistoryType.chevron, item);
				Program.settings.SaveSettings();

				//Reload the settings
				Program.settings.LoadSettings();

				//Update ComboBox
				UpdateChevronStripingDropdown(item);
			}
			catch (System.Exception ex)
			{
				LoggerUtility.LogEx(ex);
			}
		}

		/// <summary>
		/// Rebuilds the list with the blank entry first and selects index 1, the first history
		/// entry; with only the blank entry present nothing is selected.
		/// </summary>
		private void UpdateChevronStripingDropdown(PavementMarking selectedPM)
		{
			ComboBoxChevronStripe.Items.Clear();
			var emptyPayItem = new PavementMarking();
			emptyPayItem.PayitemDisplay = "";
			ComboBoxChevronStripe.Items.Add(emptyPayItem);

			foreach (PavementMarking payItem in Program.settings.ChevronPayItemHistory)
			{
				ComboBoxChevronStripe.Items.Add(payItem);
			}

			if (ComboBoxChevronStripe.Items.Count > 1)
			{
				ComboBoxChevronStripe.SelectedIndex = 1;
			}
		}

		/// <summary>
		/// Replaces the alignment collection, fills it with the drawing's alignments and selects
		/// one from the saved name; an empty list only shows a message.
		/// </summary>
		private void InitAlignments()
		{
			Alignments = new System.Collections.ObjectModel.ObservableCollection<Autodesk.Civil.DatabaseServices.Alignment>();
			Common.AlignmentUtility.SetAlignmentNames(Alignments);
			if (Alignments.Count > 0)
			{
				SetSelectedAlignmentByIndex();
			}
			else
			{
				Active.InfoMessage("Alignments not found. Alignment must be set on each block for QTO.\n");
			}

			AlignmentHighlight.SetAlignmentHighlight(Alignment, true);
		}

		/// <summary>
		/// Needs a non-empty Alignments list. An empty saved name selects the first alignment and
		/// saves its name; otherwise the saved name is looked up by index.
		/// </summary>
		private void SetSelectedAlignmentByIndex()
		{
			if (string.IsNullOrWhiteSpace(Properties.Settings.Default.userDivergeAlignmentName) == true)
			{
				Properties.Settings.Default.userDivergeAlignmentName = Alignments[0].Name;
				Alignment = Alignments[0];
			}
			else
			{
				var index = Common.AlignmentUtility.GetSelectedAlignmentIndex(Alignments, Properties.Settings.Default.userDivergeAlignmentName);
				Alignment = Alignments[index];
			}
		}

		/// <summary>
		/// Re-reads alignment names and reselects from the saved name while isRefresh keeps the
		/// combo handler inactive; it does nothing when no alignment is selected.
		/// </summary>
		private void ButtonRefreshAlignmentCombo_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			isRefresh = true;
			if (Alignment == null)
			{ isRefresh = false; return; }

			AlignmentHighlight.SetAlignmentHighlight(Alignment, false);
			Common.AlignmentUtility.SetAlignmentNames(Alignments);

			if (Alignments.Count > 0)
			{
				SetSelectedAlignmentByIndex();
			}
			else
			{
				Active.InfoMessage("Alignments not found. Alignment must be set for QTO.");
			}

			isRefresh = false;
		}

		/// <summary>
		/// Replaces the selection with an alignment picked in the drawing, adding it to the list if
		/// absent; cancelling the prompt leaves the old one unhighlighted.
		/// </summary>
		private void AlignmentButton_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			AlignmentHighlight.SetAlignmentHighlight(Alignment, false);

			// Prompt user for alignment
			if (!Common.AlignmentUtility.PromptUserForAlignment(out var alignment))
			{
				return;
			}

			if (!Alignments.Contains(alignment))
			{
				Alignments.Add(alignment);
			}

			Alignment = alignment;
			AlignmentHighlight.SetAlignmentHighlight(Alignment, true);
			// isRefresh surrounds the settings write so any combo selection change it triggers is
			// ignored by AlignmentCombo_SelectionChanged.
			isRefresh = true;
			Properties.Settings.Default.userDivergeAlignmentName = Alignment.Name;
			isRefresh = false;
		}

		/// <summary>
		/// Unhighlights every deselected alignment, highlights the first newly selected one and
		/// saves its name.
		/// </summary>
		private void AlignmentCombo_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
		{
			if (IsUpdatingUi || isRefresh)
			{
				return;
			}

			foreach (var alignment in e.RemovedItems.OfType<Autodesk.Civil.DatabaseServices.Alignment>())
			{
				AlignmentHighlight.SetAlignmentHighlight(alignment, false);
			}

			Autodesk.Civil.DatabaseServices.Alignment alignment1 = e.AddedItems.OfType<Autodesk.Civil.DatabaseServices.Alignment>().FirstOrDefault(); ;

			if (alignment1 == null)
			{
				LoggerUtility.Log("AlignmentCombo_SelectionChanged: Alignment is null. Unable to retreive alignment = " + Properties.Settings.Default.userDivergeAlignmentName);
				return;
			}

			Alignment = alignment1;
			AlignmentHighlight.SetAlignmentHighlight(Alignment, true);

			Properties.Settings.Default.userDivergeAlignmentName = Alignment.Name;

		}
		#endregion Form Events

		/// <summary>
		/// Copies settings from an existing diverge: stripe xdata entry 3 chooses the pay item, and
		/// the "Diverge" xrecord values 0, 1 and 2 give spacing, type and mode.
		/// </summary>
		private void DivergeMatch_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			try
			{
				var ed = Active.Document.Editor;

				var peo = new Autodesk.AutoCAD.EditorInput.PromptEntityOptions("\nSelect Diverge:  ");
				peo.SetRejectMessage("\nObject must be a Diverge: ");
				peo.AddAllowedClass(typeof(Autodesk.AutoCAD.DatabaseServices.Polyline), true);

				// Select the divergence
				var res = ed.GetEntity(peo);
				if (res.Status != Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
					return;

				using (var tr = Active.Database.TransactionManager.StartTransaction())
				{
					var selectedEntity = tr.GetObject(res.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Entity;
					this.selectedMatchEntity = selectedEntity;

					GreenBikeLaneHelpers.HighLightEntity(selectedEntity);
					tr.Commit();
				}

				var stripeData = Drawing.StripingUtilityDWG.GetStripeXData(res.ObjectId);
				var divergeData = GreenBikeLaneHelpers.GetXrecordValues(res.ObjectId, "Diverge");

				string payItemDescription = string.Empty;
				if (stripeData != null && stripeData.Length > 3 && stripeData[3].Value != null)
				{
					string aplDValue = stripeData[3].Value.ToString();
					// If format is like "1=Description of pay item", try to extract description after '='
					string[] parts = aplDValue.Split(new[] { '=' }, 2);
					if (parts.Length > 1)
						payItemDescription = parts[1].Trim();

					// Find the pay item in the dropdown by description
					var matchingPayItem = ComboBoxChevronStripe.Items
						.OfType<PavementMarkingToolsCore.PavementMarking>()
						.FirstOrDefault(x => !string.IsNullOrWhiteSpace(x.PavementPayItem?.attributes?.Description) &&
											 x.PavementPayItem.attributes.Description.Contains(payItemDescription, System.StringComparison.OrdinalIgnoreCase));

					ComboBoxChevronStripe.SelectedItem = matchingPayItem;
				}


				string divergeDist = GreenBikeLaneHelpers.GetTypedValueString(divergeData, 0, string.Empty);
				string divergeType = GreenBikeLaneHelpers.GetTypedValueString(divergeData, 1, string.Empty);
				string divergeMode = GreenBikeLaneHelpers.GetTypedValueString(divergeData, 2, string.Empty);

				// An empty or non-numeric spacing throws FormatException here; it is caught below,
				// and type and mode are left unchanged.
				Properties.Settings.Default.userDivergeSpacing = System.Convert.ToDouble(divergeDist);
				TextBoxDistanceBetweenStripes.Text = divergeDist;

				Properties.Settings.Default.userDivergeType = divergeType;
				ComboBoxChevronType.Text = divergeType;

				Properties.Settings.Default.userDivergeMode = divergeMode;
				ComboBoxPlacementMethod.Text = divergeMode;
			}
			catch (System.Exception ex)
			{
				LoggerUtility.LogEx(ex);
			}
		}

		/// <summary>
		/// Clears the first curve's id and both point fields, then unhighlights and disposes the
		/// curve.
		/// </summary>
		private void CleanUpCurveEntity1()
		{
			Properties.Settings.Default.userDivergeElement1Id = string.Empty;
			Properties.Settings.Default.userDivergeStartPoint = string.Empty;
			Properties.Settings.Default.userDivergeEndPoint = string.Empty;

			if (curveEntity1 != null)
			{
				curveEntity1.Unhighlight();
				curveEntity1.Dispose();
				curveEntity1 = null;
			}
		}

		/// <summary>
		/// Only the second curve's id is cleared, because the points belong to curve 1.
		/// </summary>
		private void CleanUpCurveEntity2()
		{
			Properties.Settings.Default.userDivergeElement2Id = string.Empty;

			if (curveEntity2 != null)
			{
				curveEntity2.Unhighlight();
				curveEntity2.Dispose();
				curveEntity2 = null;
			}
		}

		/// <summary>
		/// The old curve is released before prompting, so cancelling leaves no first curve. A new
		/// curve resets both end points to its own ends.
		/// </summary>
		private void GetCurve1()
		{
			CleanUpCurveEntity1();

			// New curve
			Autodesk.AutoCAD.DatabaseServices.Curve curve = null;
			Drawing.CurveUtility.PromptUserForCurve(ref curve);

			if (curve == null)
				return;

			curveEntity1 = curve;

			// Update UI with selected entity's handle
			Properties.Settings.Default.userDivergeElement1Id = Drawing.CurveUtility.GetSelectedEntityDisplayName(curveEntity1) + ": [" + (curveEntity1?.Handle.ToString() ?? string.Empty) + "]";

			// Update startpoint and endpoint
			startpoint = curve.StartPoint;
			endpoint = curve.EndPoint;

			// Update UI
			Properties.Settings.Default.userDivergeStartPoint = Drawing.CurveUtility.FormatCurvePoint(curveEntity1.StartPoint);
			Properties.Settings.Default.userDivergeEndPoint = Drawing.CurveUtility.FormatCurvePoint(curveEntity1.EndPoint);
		}

		private void DivergeButtonSelectEntity_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			GetCurve1();
		}

		/// <summary>
		/// Same as GetCurve1 for the second curve, but the end points are left unchanged.
		/// </summary>
		private void GetCurve2()
		{
			CleanUpCurveEntity2();

			// New curve
			Autodesk.AutoCAD.DatabaseServices.Curve curve = null;
			Drawing.CurveUtility.PromptUserForCurve(ref curve);

			if (curve == null)
				return;

			curveEntity2 = curve;

			// Update UI with selected entity's handle
			Properties.Settings.Default.userDivergeElement2Id = Drawing.CurveUtility.GetSelectedEntityDisplayName(curveEntity2) + ": [" + (curveEntity2?.Handle.ToString() ?? string.Empty) + "]";
		}

		private void DivergeButtonSelectEntity2_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			GetCurve2();
		}

		/// <summary>
		/// Picks the narrow-end point on curve 1; it does nothing until curve 1 is chosen or when
		/// the pick fails.
		/// </summary>
		private void ButtonSelectBeginPoint_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			var button = (System.Windows.Controls.Button)sender;
			if (button == null) return;

			if (curveEntity1 == null) return;

			// Use the extracted method to read the point
			if (!Drawing.CurveUtility.ReadPointFromCurve(curveEntity1, out var p)) return;
			startpoint = p;

			// Update the settings
			Properties.Settings.Default.userDivergeStartPoint = Drawing.CurveUtility.FormatCurvePoint(startpoint);
		}

		/// <summary>
		/// Picks the wide-end point on curve 1 under the same conditions as the begin point.
		/// </summary>
		private void ButtonSelectEndStaDWG_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			var button = (System.Windows.Controls.Button)sender;
			if (button == null) return;

			if (curveEntity1 == null) return;

			// Use the extracted method to read the point
			if (!Drawing.CurveUtility.ReadPointFromCurve(curveEntity1, out var p)) return;
			endpoint = p;

			// Update the settings
			Properties.Settings.Default.userDivergeEndPoint = Drawing.CurveUtility.FormatCurvePoint(endpoint);
		}

		/// <summary>
		/// Opens the log file whose path was set in the constructor.
		/// </summary>
		private void btnOpenLogFolder_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			UIUtility.OpenLoggerFile(LogFilePath);
		}
	}
}

/*
 * Drives a panel that builds a group of up to three blocks (upstream, center and downstream) and
 * draws that group along a picked curve or alignment. Each slot holds either a standard pay-item
 * block or a custom block taken from a library drawing. User choices live in
 * Properties.Settings.Default behind notifying wrapper properties, the Last*Block members hold
 * each slot's block, and curveEntity1 and selAlignment hold the drawing path. The *BlockLoader
 * methods fill a slot, and DrawPattern stamps a fresh group number on the blocks and runs Draw.
 * editBtn_Click then updateBtn_Click reload a placed group by that number, erase it and redraw it,
 * while isUpdatingUi and isRefresh keep handlers quiet during programmatic changes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using PlaceBlockGroupCore.Drawing;

namespace PlaceBlockGroupCore
{	
    public partial class PlaceBlockGroupForm : System.Windows.Controls.UserControl, INotifyPropertyChanged 
    {	
		/// <summary>
		/// Bound list of alignments. InitAlignments and ImageRefresh_MouseDown fill it through
		/// Common.AlignmentUtility.SetAlignmentNames, and ImageAlignment_MouseDown appends a picked
		/// alignment that is not already present. SetSelectedAlignmentByIndex indexes straight into
		/// it, so it must hold at least one item before that call; both callers check Count first.
		/// </summary>
		private System.Collections.ObjectModel.ObservableCollection<Autodesk.Civil.DatabaseServices.Alignment> alignments;
        public System.Collections.ObjectModel.ObservableCollection<Autodesk.Civil.DatabaseServices.Alignment> Alignments
        {
            get { return alignments; }
            set { SetProperty(ref alignments, value, nameof(Alignments)); }
        }
		public Autodesk.Civil.DatabaseServices.Alignment? Alignment { get; set; } = null;
		/// <summary>
		/// Alignment used for station math, and used as the drawing path when userEnableAlignment
		/// is set. It is assigned by SetSelectedAlignmentByIndex, TryUpdateAlignment, the combo and
		/// pick handlers and TryRestoreSourceEntityFromBlock. It stays null when the drawing has no
		/// alignments, and the station handlers check for that before using it.
		/// </summary>
		private Autodesk.Civil.DatabaseServices.Alignment? selAlignment { get; set; } = default;
		/// <summary>
		/// Curve the group is drawn along: a picked entity, an alignment's BaseCurve set by
		/// OnAlignmentSelected, or a curve recovered from a stored handle. DrawPattern validates it
		/// before doing anything else. CleanUpCurveEntity unhighlights it, disposes it and sets it
		/// to null, so a new selection either calls CleanUpCurveEntity first or overwrites this
		/// field directly.
		/// </summary>
		private Autodesk.AutoCAD.DatabaseServices.Curve? curveEntity1 { get; set; } = default;
		private Autodesk.AutoCAD.DatabaseServices.Curve? lastSelectedCurve = null;
		/// <summary>
		/// Insertion point of the block chosen in editBtn_Click. When updateBtn_Click redraws with
		/// hasUpdatePoint true and userSelectSide is off, DrawPattern uses this point as the
		/// side-of-curve point instead of prompting. The redrawn group therefore lands on the same
		/// side as the block that was edited.
		/// </summary>
		private Autodesk.AutoCAD.Geometry.Point3d updatePoint { get; set; } = default;
		/// <summary>
		/// Persisted enable flag for the upstream slot. The equality check keeps repeated writes
		/// from raising PropertyChanged. The setter does not rebuild the justification or spacing
		/// lists, so code that changes the flag is expected to call SetCollectionsForEnabledState
		/// or UpdateVisibilityAndState afterwards.
		/// </summary>
		public bool UpstreamCellEnableState
		{
            get => PlaceBlockGroupCore.Properties.Settings.Default.userEnableUpstreamCell;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userEnableUpstreamCell == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userEnableUpstreamCell = value;
                NotifyPropertyChanged();
            }
        }
		/// <summary>
		/// Raised for the whole of the constructor and of LoadPayItemsFromExternal. The combo and
		/// field LostFocus handlers, the block-name and station handlers and
		/// AlignmentCombo_SelectionChanged all return at once while it is true.
		/// </summary>
		private bool isUpdatingUi { get; set; } = false;  // Flag to suppress event handlers during UI updates
		/// <summary>
		/// True only when editBtn_Click read an insertion point from the chosen block.
		/// updateBtn_Click passes it to DrawPattern as FromUpdate, which decides whether
		/// updatePoint may replace the side prompt.
		/// </summary>
		private bool hasUpdatePoint { get; set; } = false;
		/// <summary>
		/// Group number read from the GroupNumber XData entry of the block chosen for edit.
		/// updateBtn_Click erases every entity carrying this number before redrawing, and refuses
		/// to run while it is blank.
		/// </summary>
		private string matchedGroupNumber = string.Empty;
		private bool hasMatch = false;
		/// <summary>
		/// Exposed to bindings to show that a placed group is loaded for update. editBtn_Click
		/// clears it first and sets it only after the group's blocks are loaded. Loading pay items
		/// and a finished update clear it again.
		/// </summary>
		public bool HasMatch
		{
			get { return hasMatch; }
			set { SetProperty(ref hasMatch, value, nameof(HasMatch)); }
		}
		/// <summary>
		/// Downstream counterpart of UpstreamCellEnableState. The same rule applies: rebuilding the
		/// lists is left to the caller.
		/// </summary>
		public bool DownstreamCellEnableState
		{
            get => PlaceBlockGroupCore.Properties.Settings.Default.userEnableDownstreamCell;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userEnableDownstreamCell == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userEnableDownstreamCell = value;
                NotifyPropertyChanged();
            }
        }
		/// <summary>
		/// Derived enable flags read from the SpacingStyle and AngleType helpers. They have no
		/// setters, so bound controls refresh only because the SelectedSpacingStyle and
		/// SelectedAngleType setters raise these names after storing a new value.
		/// </summary>
		public bool JustificationsEndabled => SpacingStyle.IsIncrement || SpacingStyle.IsOnce;
        public bool StyleTextIsEnabled => SpacingStyle.IsIncrement || SpacingStyle.IsEven || SpacingStyle.IsMaxSpacing;
        public bool BufferDistanceIsEnabled => SpacingStyle.IsIncrement || SpacingStyle.IsEven || SpacingStyle.IsMaxSpacing;
        public bool AngleTextIsEnabled => AngleType.IsAbsolute || AngleType.IsRelative;
        /// <summary>
        /// Slot type stored as a string; Standard and Custom are the only two values this code
        /// writes. The loaders and the Custom*_Click handlers set it together with the matching
        /// pair of Visibility properties, and InitializeControlFormState resets all three slots to
        /// Standard.
        /// </summary>
        public string CenterBlockType
		{
            get => PlaceBlockGroupCore.Properties.Settings.Default.CenterBlockType;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.CenterBlockType == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.CenterBlockType = value;
                NotifyPropertyChanged();
            }
        }
        /// <summary>
        /// Upstream slot type, with the same Standard or Custom values and the same equality check
        /// before notifying.
        /// </summary>
        public string UpstreamBlockType
		{
            get => PlaceBlockGroupCore.Properties.Settings.Default.UpstreamBlockType;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.UpstreamBlockType == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.UpstreamBlockType = value;
                NotifyPropertyChanged();
            }
        }
        /// <summary>
        /// Downstream slot type, set alongside the downstream panel visibilities.
        /// </summary>
        public string DownstreamBlockType
		{
            get => PlaceBlockGroupCore.Properties.Settings.Default.DownstreamBlockType;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.DownstreamBlockType == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.DownstreamBlockType = value;
                NotifyPropertyChanged();
            }
        }
        /// <summary>
        /// Boolean views of the panel Visibility properties. They raise no change events of their
        /// own, so a binding to them does not refresh when the Visibility changes.
        /// </summary>
        public bool IsCenterVisible => CenterVisibility == Visibility.Visible;
		public bool IsUpstreamVisible => UpstreamVisibility == Visibility.Visible;
		public bool IsDownstreamVisible => DownstreamVisibility == Visibility.Visible;
		public bool IsCustomCenterVisible => CenterCustomVisibility == Visibility.Visible;
        public bool IsCustomUpstreamVisible => UpstreamCustomVisibility == Visibility.Visible;
        public bool IsCustomDownstreamVisible => DownstreamCustomVisibility == Visibility.Visible;
        /// <summary>
        /// Each slot has a standard panel and a custom panel. Every path in this class that makes
        /// one of a pair Visible collapses the other, so at most one panel per slot shows.
        /// UpdateVisibilityAndState collapses both panels for a disabled side.
        /// </summary>
        public Visibility CenterVisibility
		{
			get { return centerVisibility; }
			set { SetProperty(ref centerVisibility, value, nameof(CenterVisibility)); }
		}
		public Visibility UpstreamVisibility
		{
			get { return upstreamVisibility; }
			set { SetProperty(ref upstreamVisibility, value, nameof(UpstreamVisibility)); }
		}
		public Visibility DownstreamVisibility
		{
			get { return downstreamVisibility; }
			set { SetProperty(ref downstreamVisibility, value, nameof(DownstreamVisibility)); }
		}
		public Visibility CenterCustomVisibility
		{
			get { return centerCustomVisibility; }
			set { SetProperty(ref centerCustomVisibility, value, nameof(CenterCustomVisibility)); }
		}
		public Visibility UpstreamCustomVisibility
		{
			get { return upstreamCustomVisibility; }
			set { SetProperty(ref upstreamCustomVisibility, value, nameof(UpstreamCustomVisibility)); }
		}
		public Visibility DownstreamCustomVisibility
		{
			get { return downstreamCustomVisibility; }
			set { SetProperty(ref downstreamCustomVisibility, value, nameof(DownstreamCustomVisibility)); }
		}
		/// <summary>
		/// HasCenterField stores the Visibility returned by
		/// Common.BlockUtility.HasAttributeReferencesByBlockName, so Visible means the block has
		/// attribute references and the field text applies to it. The setter notifies on every
		/// write, even when the value is unchanged. The loaders clear the block's Field whenever
		/// this comes back Collapsed.
		/// </summary>
		private bool isCenterFieldVisible => HasCenterField == Visibility.Visible;
		public Visibility HasCenterField
        {
            get { return hasCenterField; }
            set
			{
				hasCenterField = value;
				NotifyPropertyChanged(nameof(HasCenterField));
			}
        }
        /// <summary>
        /// Upstream version of the field visibility, recomputed whenever a standard upstream block
        /// is loaded or shown again.
        /// </summary>
        private bool isUpstreamFieldVisible => HasUpstreamField == Visibility.Visible;
		public Visibility HasUpstreamField
        {
            get { return hasUpstreamField; }
            set
			{
				hasUpstreamField = value;
				NotifyPropertyChanged(nameof(HasUpstreamField));
			}
        }
        /// <summary>
        /// Downstream version of the field visibility, recomputed on the same events as the
        /// upstream one.
        /// </summary>
        private bool isDownstreamFieldVisible => HasDownstreamField == Visibility.Visible;
		public Visibility HasDownstreamField
        {
            get { return hasDownstreamField; }
            set
			{
				hasDownstreamField = value;
				NotifyPropertyChanged(nameof(HasDownstreamField));
			}
        }
        /// <summary>
        /// Custom-slot field visibilities. The custom loaders, the CellSelector handlers, the
        /// block-name LostFocus handlers and the type-switch buttons set them after the custom
        /// block changes.
        /// </summary>
        private bool isCustomUpstreamFieldVisible => HasCustomUpstreamField == Visibility.Visible;
		public Visibility HasCustomUpstreamField
        {
            get { return hasCustomUpstreamField; }
            set
			{
				hasCustomUpstreamField = value;
				NotifyPropertyChanged(nameof(HasCustomUpstreamField));
			}
        }
        private bool isCustomCenterFieldVisible => HasCustomCenterField == Visibility.Visible;
		public Visibility HasCustomCenterField
        {
            get { return hasCustomCenterField; }
            set
			{
				hasCustomCenterField = value;
				NotifyPropertyChanged(nameof(HasCustomCenterField));
			}
        }
        private bool isCustomDownstreamFieldVisible => HasCustomDownstreamField == Visibility.Visible;
		public Visibility HasCustomDownstreamField
        {
            get { return hasCustomDownstreamField; }
            set
			{
				hasCustomDownstreamField = value;
				NotifyPropertyChanged(nameof(HasCustomDownstreamField));
			}
        }
        /// <summary>
        /// All panels and field boxes start Collapsed. InitVisibilityPropsAndControlStates then
        /// shows only the standard center panel.
        /// </summary>
        private Visibility centerVisibility = Visibility.Collapsed;
		private Visibility upstreamVisibility = Visibility.Collapsed;
		private Visibility downstreamVisibility = Visibility.Collapsed;
		private Visibility centerCustomVisibility = Visibility.Collapsed;
		private Visibility upstreamCustomVisibility = Visibility.Collapsed;
		private Visibility downstreamCustomVisibility = Visibility.Collapsed;
		private Visibility hasCenterField = Visibility.Collapsed;
		private Visibility hasUpstreamField = Visibility.Collapsed;
		private Visibility hasDownstreamField = Visibility.Collapsed;
		private Visibility hasCustomUpstreamField = Visibility.Collapsed;
		private Visibility hasCustomCenterField = Visibility.Collapsed;
		private Visibility hasCustomDownstreamField = Visibility.Collapsed;
		/// <summary>
		/// Preview images produced by BuildPreviews.BuildPreview. The standard and custom block of
		/// a slot share one image property, so whichever loader or handler ran last decides the
		/// picture. Null clears the preview.
		/// </summary>
		private System.Windows.Media.Imaging.BitmapImage upstreamImageSource;
		public System.Windows.Media.Imaging.BitmapImage UpstreamImageSource
        {
            get { return upstreamImageSource; }
            set { SetProperty(ref upstreamImageSource, value, nameof(UpstreamImageSource)); }
		}
		private System.Windows.Media.Imaging.BitmapImage centerImageSource;
		public System.Windows.Media.Imaging.BitmapImage CenterImageSource
        {
            get { return centerImageSource; }
            set { SetProperty(ref centerImageSource, value, nameof(CenterImageSource)); }
		}
		private System.Windows.Media.Imaging.BitmapImage downstreamImageSource;
		public System.Windows.Media.Imaging.BitmapImage DownstreamImageSource
        {
            get { return downstreamImageSource; }
            set { SetProperty(ref downstreamImageSource, value, nameof(DownstreamImageSource)); }
		}
        /// <summary>
        /// Unit of measure for the custom upstream block, kept in settings.
        /// CustomUpstreamBlockForPlacement copies it onto the block before a draw or save.
        /// </summary>
        public string CustomUpstreamUOM
		{
            get => PlaceBlockGroupCore.Properties.Settings.Default.userCustomUpstreamUOM;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userCustomUpstreamUOM == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userCustomUpstreamUOM = value;
                NotifyPropertyChanged();
            }
        }
        public string CustomCenterUOM
		{
            get => PlaceBlockGroupCore.Properties.Settings.Default.userCustomCenterUOM;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userCustomCenterUOM == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userCustomCenterUOM = value;
                NotifyPropertyChanged();
            }
        }
        public string CustomDownstreamUOM
		{
            get => PlaceBlockGroupCore.Properties.Settings.Default.userCustomDownstreamUOM;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userCustomDownstreamUOM == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userCustomDownstreamUOM = value;
                NotifyPropertyChanged();
            }
        }
        private System.Collections.ObjectModel.ObservableCollection<string> uomItems;
		/// <summary>
		/// Unit choices for the custom blocks, built on first read. When the field is null or
		/// empty, the getter puts a new collection in place and appends the fixed codes without
		/// raising PropertyChanged. Later reads return that same filled list.
		/// </summary>
		public System.Collections.ObjectModel.ObservableCollection<string> UOMItems
		{
			get
			{
				if (uomItems != null && uomItems.Count > 0) { return uomItems; }
				if (uomItems == null || uomItems.Count < 1) { uomItems = new System.Collections.ObjectModel.ObservableCollection<string>(); }
				uomItems.Add("EA");
				uomItems.Add("AS");
				uomItems.Add("SF");
				uomItems.Add("LF");
				uomItems.Add("AC");
				uomItems.Add("CF");
				uomItems.Add("CY");
				uomItems.Add("DA");
				uomItems.Add("ED");
				uomItems.Add("GA");
				uomItems.Add("GM");
				uomItems.Add("HR");
				uomItems.Add("LB");
				uomItems.Add("LO");
				uomItems.Add("LS");
				uomItems.Add("LU");
				uomItems.Add("MB");
				uomItems.Add("MH");
				uomItems.Add("MI");
				uomItems.Add("MO");
				uomItems.Add("NM");
				uomItems.Add("EA");
				uomItems.Add("PI");
				uomItems.Add("SY");
				uomItems.Add("TN");
				return uomItems;
			}
			set { SetProperty(ref uomItems, value, nameof(UOMItems)); }
		}
		private System.Collections.ObjectModel.ObservableCollection<string> justificationCellItems;
		/// <summary>
		/// Choices for which block the group is justified on. UpdateJustificationCellItems clears
		/// and refills this list in place whenever the enabled sides change.
		/// </summary>
		public System.Collections.ObjectModel.ObservableCollection<string> JustificationCellItems
		{
			get { return justificationCellItems; }
			set { SetProperty(ref justificationCellItems, value, nameof(JustificationCellItems)); }
		}
		/// <summary>
		/// Persisted cell justification. After each rebuild, UpdateJustificationCellItems forces it
		/// back to a member of JustificationCellItems.
		/// </summary>
		public string BlockJustificationType
        {
            get => PlaceBlockGroupCore.Properties.Settings.Default.userJustificationCell;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userJustificationCell == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userJustificationCell = value;
                NotifyPropertyChanged();
            }
        }
		private System.Collections.ObjectModel.ObservableCollection<string> justificationEdgeItems;
		/// <summary>
		/// Edge justification choices, rebuilt in place by UpdateJustificationEdgeItems.
		/// </summary>
		public System.Collections.ObjectModel.ObservableCollection<string> JustificationEdgeItems
		{
			get { return justificationEdgeItems; }
			set { SetProperty(ref justificationEdgeItems, value, nameof(JustificationEdgeItems)); }
		}
		public string EdgeJustificationType
        {
            get => PlaceBlockGroupCore.Properties.Settings.Default.userJustificationEdge;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userJustificationEdge == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userJustificationEdge = value;
                NotifyPropertyChanged();
            }
        }
		/// <summary>
		/// Current standard block and current custom block for each slot. InitLocalBlockBindings
		/// replaces all six with new empty Blocks, so they are non-null after a reset. The matching
		/// IsLast*Valid checks also demand a non-blank Name before a block is reused for previews
		/// or renaming.
		/// </summary>
		public Common.Block LastUpstreamBlock { get; set; } = null;
        private bool IsLastUpstreamBlockValid => LastUpstreamBlock != null && !string.IsNullOrWhiteSpace(LastUpstreamBlock.Name);
		public Common.Block LastCenterBlock { get; set; } = null;
        private bool IsLastCenterBlockValid => LastCenterBlock != null && !string.IsNullOrWhiteSpace(LastCenterBlock.Name);
		public Common.Block LastDownstreamBlock { get; set; } = null;
        private bool IsLastDownstreamBlockValid => LastDownstreamBlock != null && !string.IsNullOrWhiteSpace(LastDownstreamBlock.Name);
		public Common.Block LastCustomUpstreamBlock { get; set; } = null;
        private bool IsLastCustomUpstreamBlockValid => LastCustomUpstreamBlock != null && !string.IsNullOrWhiteSpace(LastCustomUpstreamBlock.Name);
		public Common.Block LastCustomCenterBlock { get; set; } = null;
        private bool IsLastCustomCenterBlockValid => LastCustomCenterBlock != null && !string.IsNullOrWhiteSpace(LastCustomCenterBlock.Name);
		public Common.Block LastCustomDownstreamBlock { get; set; } = null;
        private bool IsLastCustomDownstreamBlockValid => LastCustomDownstreamBlock != null && !string.IsNullOrWhiteSpace(LastCustomDownstreamBlock.Name);
		/// <summary>
		/// Field text for the standard upstream block, persisted in settings. The setter also
		/// raises HasUpstreamField so controls bound to that visibility re-read it.
		/// </summary>
		public string UpstreamBlockFieldValue
        {
            get => PlaceBlockGroupCore.Properties.Settings.Default.userUpstreamField;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userUpstreamField == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userUpstreamField = value;
                NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(HasUpstreamField));
            }
        }
        /// <summary>
        /// Field text for the custom upstream block. A custom loader copies this onto the block
        /// only while the custom field box is Visible.
        /// </summary>
        public string CustomUpstreamBlockFieldValue
        {
            get => PlaceBlockGroupCore.Properties.Settings.Default.CustomUpstreamField;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.CustomUpstreamField == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.CustomUpstreamField = value;
                NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(HasCustomUpstreamField));
            }
        }
        /// <summary>
        /// Field text for the standard center block. It is copied onto the block by the loaders, by
        /// TextBoxCenterField_LostFocus and by DrawPattern.
        /// </summary>
        public string CenterBlockFieldValue
        {
            get => PlaceBlockGroupCore.Properties.Settings.Default.userCenterField;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userCenterField == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userCenterField = value;
                NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(HasCenterField));
            }
        }
        /// <summary>
        /// Field text for the custom center block. CustomCenterBlockForPlacement copies it onto the
        /// block before drawing or saving.
        /// </summary>
        public string CustomCenterBlockFieldValue
        {
            get => PlaceBlockGroupCore.Properties.Settings.Default.CustomCenterField;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.CustomCenterField == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.CustomCenterField = value;
                NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(HasCustomCenterField));
            }
        }
        /// <summary>
        /// Field text for the standard downstream block, handled like the upstream field.
        /// </summary>
        public string DownstreamBlockFieldValue
        {
            get => PlaceBlockGroupCore.Properties.Settings.Default.userDownstreamField;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userDownstreamField == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userDownstreamField = value;
                NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(HasDownstreamField));
            }
        }
		/// <summary>
		/// Field text for the custom downstream block.
		/// </summary>
		public string CustomDownstreamBlockFieldValue
        {
            get => PlaceBlockGroupCore.Properties.Settings.Default.CustomDownstreamField;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.CustomDownstreamField == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.CustomDownstreamField = value;
                NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(HasCustomDownstreamField));
            }
        }
		private System.Collections.ObjectModel.ObservableCollection<Common.Block> upstreamBlockCollection;
		/// <summary>
		/// Combo source for standard upstream blocks. The setter notifies on every assignment.
		/// Loaders called with fillCombo true refill the collection through
		/// Common.BlockUtility.FillComboList.
		/// </summary>
		public System.Collections.ObjectModel.ObservableCollection<Common.Block> UpStreamBlockCollection
		{
			get { return upstreamBlockCollection; }
			set 
			{ 
				upstreamBlockCollection = value;
				NotifyPropertyChanged(nameof(UpStreamBlockCollection));
				NotifyPropertyChanged(nameof(UpStreamBlockCollection));
				NotifyPropertyChanged(nameof(HasUpstreamField));
			}
		}
		/// <summary>
		/// Display member of the chosen standard upstream block, persisted in settings. The loaders
		/// write the block's BlockDisplayMember here.
		/// </summary>
		public string SelectedUpstreamBlock
		{
			get => PlaceBlockGroupCore.Properties.Settings.Default.userUpstreamDisplayMember;
			set
			{
				if (PlaceBlockGroupCore.Properties.Settings.Default.userUpstreamDisplayMember == value) { return; }
				PlaceBlockGroupCore.Properties.Settings.Default.userUpstreamDisplayMember = value;
				NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(HasUpstreamField));
			}
		}
		private System.Collections.ObjectModel.ObservableCollection<Common.Block> centerBlockCollection;
		/// <summary>
		/// Combo source for standard center blocks, refilled the same way when a loader runs with
		/// fillCombo true.
		/// </summary>
		public System.Collections.ObjectModel.ObservableCollection<Common.Block> CenterBlockCollection
		{
			get { return centerBlockCollection; }
			set 
			{ 
				centerBlockCollection = value;
				NotifyPropertyChanged(nameof(CenterBlockCollection));
				NotifyPropertyChanged(nameof(CenterBlockCollection));
				NotifyPropertyChanged(nameof(HasCenterField));
			}
		}
		/// <summary>
		/// Display member of the chosen standard center block. InitPRPBindings clears it directly
		/// in settings, without a notification.
		/// </summary>
		public string SelectedCenterBlock
		{
			get => PlaceBlockGroupCore.Properties.Settings.Default.userCenterDisplayMember;
			set
			{
				if (PlaceBlockGroupCore.Properties.Settings.Default.userCenterDisplayMember == value) { return; }
				PlaceBlockGroupCore.Properties.Settings.Default.userCenterDisplayMember = value;
				NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(HasCenterField));
			}
		}
		private System.Collections.ObjectModel.ObservableCollection<Common.Block> downstreamBlockCollection;
		/// <summary>
		/// Combo source for standard downstream blocks.
		/// </summary>
		public System.Collections.ObjectModel.ObservableCollection<Common.Block> DownStreamBlockCollection
		{
			get { return downstreamBlockCollection; }
			set
			{
				downstreamBlockCollection = value;
				NotifyPropertyChanged(nameof(DownStreamBlockCollection));
				NotifyPropertyChanged(nameof(DownStreamBlockCollection));
				NotifyPropertyChanged(nameof(HasDownstreamField));
			}
		}
		/// <summary>
		/// Display member of the chosen standard downstream block.
		/// </summary>
		public string SelectedDownstreamBlock
		{
			get => PlaceBlockGroupCore.Properties.Settings.Default.userDownstreamDisplayMember;
			set
			{
				if (PlaceBlockGroupCore.Properties.Settings.Default.userDownstreamDisplayMember == value) { return; }
				PlaceBlockGroupCore.Properties.Settings.Default.userDownstreamDisplayMember = value;
				NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(HasDownstreamField));
			}
		}
		private System.Collections.ObjectModel.ObservableCollection<string> spacingStyleItems;
		/// <summary>
		/// Spacing choices. SetSpacingStyleCollections sometimes clears and refills this collection
		/// in place and sometimes replaces it with a new one, so bindings must follow the property
		/// rather than hold on to an old instance.
		/// </summary>
		public System.Collections.ObjectModel.ObservableCollection<string> SpacingStyleItems
		{
			get { return spacingStyleItems; }
			set { SetProperty(ref spacingStyleItems, value, nameof(SpacingStyleItems)); }
		}
		
		/// <summary>
		/// Persisted spacing distance. The setter compares doubles exactly, so any different value,
		/// however small, notifies.
		/// </summary>
		public double SpacingDistance
        {
            get => PlaceBlockGroupCore.Properties.Settings.Default.userSpacing;
            set
			{
                if (PlaceBlockGroupCore.Properties.Settings.Default.userSpacing == value) { return; }
                PlaceBlockGroupCore.Properties.Settings.Default.userSpacing = value;
                NotifyPropertyChanged();
            }
        }
		/// <summary>
		/// Persisted spacing style. Besides its own name, the setter raises StyleTextIsEnabled,
		/// BufferDistanceIsEnabled and JustificationsEndabled, which are derived from the spacing
		/// style.
		/// </summary>
		public string SelectedSpacingStyle
		{
			get => PlaceBlockGroupCore.Properties.Settings.Default.userSpacingStyle;
			set
			{
				if (PlaceBlockGroupCore.Properties.Settings.Default.userSpacingStyle == value) { return; }
				PlaceBlockGroupCore.Properties.Settings.Default.userSpacingStyle = value;
				NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(StyleTextIsEnabled));
				NotifyPropertyChanged(nameof(BufferDistanceIsEnabled));
				NotifyPropertyChanged(nameof(JustificationsEndabled));
			}
		}
		private System.Collections.ObjectModel.ObservableCollection<string> angleTypeItems;
        /// <summary>
        /// Angle type choices, replaced whole by PopulateAngleTypesCollections.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<string> AngleTypeItems
		{
			get { return angleTypeItems; }
			set { SetProperty(ref angleTypeItems, value, nameof(AngleTypeItems)); }
		}
		/// <summary>
		/// Persisted angle type. The setter also raises AngleTextIsEnabled.
		/// </summary>
		public string SelectedAngleType
		{
			get => PlaceBlockGroupCore.Properties.Settings.Default.userAngleType;
			set
			{
				if (PlaceBlockGroupCore.Properties.Settings.Default.userAngleType == value) { return; }
				PlaceBlockGroupCore.Properties.Settings.Default.userAngleType = value;
				NotifyPropertyChanged();
				NotifyPropertyChanged(nameof(AngleTextIsEnabled));
			}
		}
		private string centerLibraryName;
		/// <summary>
		/// File name of the standard center library. It is taken from the block's LibraryFileName,
		/// or for patterns from the file part of the stored LibraryFilePath.
		/// </summary>
		public string CenterLibraryName
		{
			get { return centerLibraryName; }
            set { SetProperty(ref centerLibraryName, value, nameof(CenterLibraryName)); }
		}
		/// <summary>
		/// Computed on each read by joining Program.GetStateKitBlocksFolder with the library name.
		/// After InitLocalLibraryBindings the name is empty, so the result is the folder itself.
		/// </summary>
		private string centerLibraryPath => System.IO.Path.Combine(Program.GetStateKitBlocksFolder, CenterLibraryName);
		private string upstreamLibraryName;
		/// <summary>
		/// File name of the standard upstream library, set by the upstream loader.
		/// </summary>
		public string UpstreamLibraryName
        {
            get { return upstreamLibraryName; }
            set { SetProperty(ref upstreamLibraryName, value, nameof(UpstreamLibraryName)); }
        }
		private string upstreamLibraryPath => System.IO.Path.Combine(Program.GetStateKitBlocksFolder, UpstreamLibraryName);
		private string downstreamLibraryName;
		public string DownstreamLibraryName
        {
            get { return downstreamLibraryName; }
            set { SetProperty(ref downstreamLibraryName, value, nameof(DownstreamLibraryName)); }
        }
		private string downstreamLibraryPath => System.IO.Path.Combine(Program.GetStateKitBlocksFolder, DownstreamLibraryName);
		private string customCenterLibraryName;
		/// <summary>
		/// Custom slots keep both the library file name and the full path, because CellSelector can
		/// return a library from any folder. The Custom*BlockForPlacement methods copy both values
		/// onto the block.
		/// </summary>
		public string CustomCenterLibraryName
        {
            get { return customCenterLibraryName; }
            set { SetProperty(ref customCenterLibraryName, value, nameof(CustomCenterLibraryName)); }
        }
		private string customCenterLibraryPath;
		/// <summary>
		/// Full path of the custom center library. It is set from the pattern, the loaded block or
		/// the CellSelector result, and cleared by InitLocalLibraryBindings.
		/// </summary>
		public string CustomCenterLibraryPath
        {
            get { return customCenterLibraryPath; }
            set { SetProperty(ref customCenterLibraryPath, value, nameof(CustomCenterLibraryPath)); }
        }
		private string customUpstreamLibraryName;
		public string CustomUpstreamLibraryName
        {
            get { return customUpstreamLibraryName; }
            set { SetProperty(ref customUpstreamLibraryName, value, nameof(CustomUpstreamLibraryName)); }
        }
		private string customUpstreamLibraryPath;
		public string CustomUpstreamLibraryPath
        {
            get { return customUpstreamLibraryPath; }
            set { SetProperty(ref customUpstreamLibraryPath, value, nameof(CustomUpstreamLibraryPath)); }
        }

        private string customDownstreamLibraryName;
		public string CustomDownstreamLibraryName
        {
            get { return customDownstreamLibraryName; }
            set { SetProperty(ref customDownstreamLibraryName, value, nameof(CustomDownstreamLibraryName)); }
        }
		private string customDownstreamLibraryPath;
		public string CustomDownstreamLibraryPath
        {
            get { return customDownstreamLibraryPath; }
            set { SetProperty(ref customDownstreamLibraryPath, value, nameof(CustomDownstreamLibraryPath)); }
        }
		private List<MiniPayItem> _payitems;
		/// <summary>
		/// Pay items handed in by the caller. They are set only from a non-empty list, and
		/// InitializeControlFormState reads them to seed the slots.
		/// </summary>
		public List<MiniPayItem> Payitems
		{			
			get { return _payitems; }
			set { SetProperty(ref _payitems, value, nameof(Payitems)); }
		}
		private string logFilePath;
		/// <summary>
		/// Path of the log file. It is set from Program.GetLogFilePath during initialisation and
		/// opened by BtnBrowseFolder_Click.
		/// </summary>
		public string LogFilePath
		{
			get { return logFilePath; }
			set { SetProperty(ref logFilePath, value, nameof(LogFilePath)); }
		}
		/// <summary>
		/// Passes the storage, the value and NotifyPropertyChanged to
		/// Common.ObservableObjectUtility.SetProperty, which decides whether to store and notify.
		/// Callers pass the property name explicitly.
		/// </summary>
		private bool SetProperty<T>(ref T storage, T value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = "")
			=> Common.ObservableObjectUtility.SetProperty(ref storage, value, this.NotifyPropertyChanged, propertyName);		
		public event PropertyChangedEventHandler PropertyChanged;
		/// <summary>
		/// When called without an argument from a setter, CallerMemberName supplies that setter's
		/// property name. No event is raised when nothing is subscribed.
		/// </summary>
		private void NotifyPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = "")
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
        /// <summary>
        /// PlaceBlockGroup UI constructors and Events
        /// </summary>
        /// <param name="payitems"></param>
        public PlaceBlockGroupForm(List<MiniPayItem> payitems)
        {
            // Set before InitializeComponent so that handlers raised while the XAML loads return
            // early. On either early return below, the flag is left true and
            // InitializeControlFormState is skipped.
            isUpdatingUi = true;
            InitializeComponent();

            // Creates the pay item database object, then checks PayItemDBUtility.pid. A null there
            // ends construction after a message box and a log entry.
            PayItemDBUtility.PID = new Common.PayitemDatabase();
            if (PayItemDBUtility.pid == null)
            {
                string message = "Pay item database (PID) is unavailable. PID is usually found in the projects folder. Use Entity Manager to build new PIDs";
                System.Windows.MessageBox.Show(message, "Pay Item Database Error", MessageBoxButton.OK, MessageBoxImage.Error);
                LoggerUtility.Log("PlaceBlockGroupForm Constructor: " + message);
                return;
            }

            // The merge database is loaded into Program.aecdb. A null result ends construction in
            // the same way, naming the expected file path.
            Program.aecdb = PayItemDBUtility.InitializeAECMergeDatabase();
            if (Program.aecdb == null)
            {
                string message = "AECMerge database not found. Expected location is " + Program.GetAECMergePathAndFileName + ".";
                System.Windows.MessageBox.Show(message + " Contact support for help.", "AECMerge Database Error", MessageBoxButton.OK, MessageBoxImage.Error);
                LoggerUtility.Log("PELTELIN SIGNS Command: " + message);
                return;
            }

            // A null or empty list leaves Payitems unset, which makes InitializeControlFormState
            // skip seeding the slots.
            if (payitems != null && payitems.Count > 0)
            {	
				Payitems = payitems;
			}

            InitializeControlFormState();
			
			isUpdatingUi = false;
        }
		/// <summary>
		/// Releases the selected curve and clears the element and point text settings when the
		/// control unloads.
		/// </summary>
		private void UI_Unloaded(object sender, RoutedEventArgs e)
        {
            CleanUpCurveEntity();
        }
		/// <summary>
		/// Parses with double.TryParse under the current culture; null, empty or unreadable text
		/// gives 0. For example "2.5" yields 2.5 and "abc" yields 0, so a missing offset or spacing
		/// string becomes zero rather than an error.
		/// </summary>
		private static double ParseOrZero(string? text) => double.TryParse(text, out double value) ? value : 0d;
		/// <summary>
		/// Logging helpers for the two ways a slot is skipped in InitFromPayItemNumber: the pay
		/// item lookup returned null, or BuildPIBlock did.
		/// </summary>
		private void LogNullPayitemFromEMX(int count, string positionName)
			=> LoggerUtility.Log($"InitFromPayItemNumber: Common.GetPayItem returned a null payitem from pid. [Pay Item Count:{count}, Block Position:{positionName}]");
		private void LogNullBlockForEMX(int count, string positionName)
			=> LoggerUtility.Log($"InitFromPayItemNumber: BuildPIBlock returned null. [Pay Item Count:{count}, Block Position:{positionName}]");
		/// <summary>
		/// Reloads the form from pay items passed in by an external caller.
		/// </summary>
		public void LoadPayItemsFromExternal(List<MiniPayItem> payitems)
		{
			// Null or empty input is ignored, and the current form state is kept.
			if (payitems == null || payitems.Count == 0) { return; }

			// Resets blocks, library names and setting strings, builds the lists with both sides
			// off, loads the slots (the loaders enable sides as they go), then rebuilds the lists
			// so they match the sides that ended up enabled. The finally block clears isUpdatingUi
			// even when InitFromPayItemNumber throws.
			isUpdatingUi = true;
			try
			{
				Payitems = payitems;
				ResetAllBindings();
				SetCollectionsForEnabledState();
				UpstreamCellEnableState = false;
				DownstreamCellEnableState = false;
				InitVisibilityPropsAndControlStates();
				InitFromPayItemNumber(Payitems);
				SetCollectionsForEnabledState();
				// Pay items loaded this way are not a placed group, so any match from an earlier
				// edit is dropped.
				HasMatch = false;
			}
			finally
			{
				isUpdatingUi = false;
			}
		}
		/// <summary>
		/// Builds and loads a block for each pay item according to the load plan.
		/// </summary>
		private void InitFromPayItemNumber(List<MiniPayItem> minipayitems)
		{
			// InitializeControlFormState and LoadPayItemsFromExternal pass only non-empty lists,
			// so this throw covers any other call.
			if (minipayitems == null)
			{
				throw new System.Exception("InitFromPayItemNumber: PayItems is null. EMX did not pass any payitems to us.");
			}

			// The loop walks the plan, not the list, so items past the third are ignored. Five pay
			// items give a plan of upstream, center and downstream for items 0, 1 and 2.
			var loadPlan = GetEmxLoadPlan(minipayitems.Count);
			for (int planIndex = 0; planIndex < loadPlan.Count; planIndex++)
			{
				var (payItemIndex, positionName, loader) = loadPlan[planIndex];
				MiniPayItem miniPayItem = minipayitems[payItemIndex];

				// Looks up the full pay item by number and description. A miss is logged and only
				// that slot is skipped; the other slots still load.
				Common.PayItem payItem = PayItemDBUtility.pid.GetPayItem(miniPayItem.PayItemNumber, miniPayItem.PayItemDescription);
				if (payItem == null)
				{
					LogNullPayitemFromEMX(minipayitems.Count, positionName);
					continue;
				}

				// The position string is chosen by plan index. A lone item is given index 1, the
				// index a center entry has in a longer plan, so a single center item gets the same
				// position string as any other center item.
				string position = Common.BlockPositions.Positions[planIndex];
				if (minipayitems.Count == 1) { position = Common.BlockPositions.Positions[1]; }

				Common.Block block = Common.BlockUtility.BuildPIBlock(payItem, position);
				if (block == null)
				{
					LogNullBlockForEMX(minipayitems.Count, positionName);
					continue;
				}
				// The loaders run with fillCombo and isFromPIWindow true, isEdit false and no
				// pattern, so each takes its plain branch. The display member and library name are
				// set, while the saved offsets and spacings stay as they were.
				loader(block, true, true, false, null);
			}
		}
		/// <summary>
		/// A single pay item goes to the center; otherwise up to three go to upstream, center and downstream.
		/// </summary>
		private List<(int PayItemIndex, string PositionName, Action<Common.Block, bool, bool, bool, Pattern> Loader)> GetEmxLoadPlan(int payItemCount)
		{
			// A single item goes to the center only. Otherwise the three-entry list is cut with
			// Take: two items give upstream and center with no downstream, three or more give all
			// three, and a count of zero gives an empty plan.
			if (payItemCount == 1)
			{
				return new List<(int, string, Action<Common.Block, bool, bool, bool, Pattern>)>
				{
					(0, "Center", CenterBlockLoader)
				};
			}

			return new List<(int PayItemIndex, string PositionName, Action<Common.Block, bool, bool, bool, Pattern> Loader)>
			{
				(0, "Upstream", UpstreamBlockLoader),
				(1, "Center", CenterBlockLoader),
				(2, "Downstream", DownstreamBlockLoader)
			}.Take(Math.Min(payItemCount, 3)).ToList();
		}
		/// <summary>
		/// Puts a standard block into the upstream slot. It records the block, shows the standard
		/// panel, enables the side, writes the name to settings and optionally refills the combo.
		/// Values then come from the pattern, from the block itself when editing, or otherwise only
		/// its display member and library. Field handling and the preview come last because both
		/// depend on the attribute check.
		/// </summary>
		private void UpstreamBlockLoader(Common.Block upstreamBlock, bool fillCombo, bool isFromPIWindow, bool isEdit, Pattern pat = null)
		{
			// A null block, such as an empty combo selection or a picker that returned nothing,
			// leaves the slot unchanged.
			if (upstreamBlock == null) { return; }

			var settings = PlaceBlockGroupCore.Properties.Settings.Default;
			LastUpstreamBlock = upstreamBlock;
			UpstreamVisibility = Visibility.Visible;
			UpstreamCustomVisibility = Visibility.Collapsed;
			// The side is enabled here, but the justification and spacing lists are not rebuilt.
			// Callers that need them current call SetCollectionsForEnabledState or
			// UpdateVisibilityAndState afterwards.
			UpstreamCellEnableState = true;
			UpstreamBlockType = "Standard";
			settings.userUpstreamCell = LastUpstreamBlock.Name;

			if (fillCombo) { Common.BlockUtility.FillComboList(LastUpstreamBlock, UpStreamBlockCollection, "Upstream"); }

			// Pattern values apply only when the pattern has the upstream side enabled. The
			// library name is the file part of the stored path, so a path ending in blocks.dwg
			// gives blocks.dwg.
			if (pat != null)
			{
				if (pat.UpstreamCellEnableState)
				{
					settings.userUpstreamCell = pat.UpstreamBlock.Name;
					SelectedUpstreamBlock = pat.UpstreamBlock.BlockDisplayMember;
					settings.userUpstreamOffset = ParseOrZero(pat.UpstreamBlock.Offset);
					settings.userUpstreamSpacing = ParseOrZero(pat.UpstreamBlock.Spacing);
					UpstreamBlockFieldValue = pat.UpstreamBlock.Field;
					UpstreamLibraryName = System.IO.Path.GetFileName(pat.UpstreamBlock.LibraryFilePath);
				}
			}
			else if (isEdit)
			{
				// An edit reads offset and spacing back from the placed block's strings through
				// ParseOrZero, so a missing value becomes 0.
				SelectedUpstreamBlock = LastUpstreamBlock.BlockDisplayMember;
				settings.userUpstreamOffset = ParseOrZero(LastUpstreamBlock.Offset);
				settings.userUpstreamSpacing = ParseOrZero(LastUpstreamBlock.Spacing);
				UpstreamBlockFieldValue = LastUpstreamBlock.Field;
				UpstreamLibraryName = LastUpstreamBlock.LibraryFileName;
			}
			else
			{
				// A fresh pick keeps the saved offset, spacing and field text; only the display
				// member and the library change.
				SelectedUpstreamBlock = LastUpstreamBlock.BlockDisplayMember;
				UpstreamLibraryName = LastUpstreamBlock.LibraryFileName;
			}

			// Visible means the block has attribute references, and the block then takes the
			// current field text. Otherwise both the block's Field and the setting are cleared, so
			// no text from an earlier block is carried over.
			HasUpstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastUpstreamBlock.Name, LastUpstreamBlock.LibraryFilePath);
			if (isUpstreamFieldVisible) { LastUpstreamBlock.Field = UpstreamBlockFieldValue; }
			else
			{
				LastUpstreamBlock.Field = string.Empty;
				UpstreamBlockFieldValue = string.Empty;
			}
			// Built last so the preview reflects the settled Field.
			UpstreamImageSource = BuildPreviews.BuildPreview(block: LastUpstreamBlock, includeField: isUpstreamFieldVisible);
		}
		/// <summary>
		/// Center counterpart of UpstreamBlockLoader. It has no enable flag and no spacing, and its
		/// pattern branch runs whenever a pattern is given, because ButtonLoadPattern_Click refuses
		/// patterns without a center block.
		/// </summary>
		private void CenterBlockLoader(Common.Block centerBlock, bool fillCombo, bool isFromPIWindow, bool isEdit, Pattern pat = null)
		{
			if (centerBlock == null) { return; }

			var settings = PlaceBlockGroupCore.Properties.Settings.Default;
			LastCenterBlock = centerBlock;
			CenterVisibility = Visibility.Visible;
			CenterCustomVisibility = Visibility.Collapsed;
			CenterBlockType = "Standard";
			settings.userCenterCell = LastCenterBlock.Name;

			if (fillCombo) { Common.BlockUtility.FillComboList(LastCenterBlock, CenterBlockCollection, "Center"); }

			if (pat != null)
			{
				settings.userCenterCell = pat.CenterBlock.Name;
				SelectedCenterBlock = LastCenterBlock.BlockDisplayMember;
				settings.userCenterOffset = ParseOrZero(pat.CenterBlock.Offset);
				CenterBlockFieldValue = pat.CenterBlock.Field;
				CenterLibraryName = System.IO.Path.GetFileName(pat.CenterBlock.LibraryFilePath);
			}
			else if (isEdit)
			{
				SelectedCenterBlock = LastCenterBlock.BlockDisplayMember;
				settings.userCenterOffset = ParseOrZero(LastCenterBlock.Offset);
				CenterBlockFieldValue = LastCenterBlock.Field;
				CenterLibraryName = LastCenterBlock.LibraryFileName;
			}
			else
			{
				SelectedCenterBlock = LastCenterBlock.BlockDisplayMember;
				CenterLibraryName = LastCenterBlock.LibraryFileName;
			}

			// Same field rule as the upstream slot: without attribute references, the center field
			// text is cleared on the block and in settings.
			HasCenterField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCenterBlock.Name, LastCenterBlock.LibraryFilePath);
			if (isCenterFieldVisible) { LastCenterBlock.Field = CenterBlockFieldValue; }
			else
			{
				LastCenterBlock.Field = string.Empty;
				CenterBlockFieldValue = string.Empty;
			}
			CenterImageSource = BuildPreviews.BuildPreview(block: LastCenterBlock, includeField: isCenterFieldVisible);
		}
		/// <summary>
		/// Downstream counterpart of UpstreamBlockLoader, with the same branches, the same enable
		/// rule and the same field handling.
		/// </summary>
		private void DownstreamBlockLoader(Common.Block downstreamBlock, bool fillCombo, bool isFromPIWindow, bool isEdit, Pattern pat = null)
		{
			if (downstreamBlock == null) { return; }

			var settings = PlaceBlockGroupCore.Properties.Settings.Default;
			LastDownstreamBlock = downstreamBlock;
			DownstreamVisibility = Visibility.Visible;
			DownstreamCustomVisibility = Visibility.Collapsed;
			DownstreamCellEnableState = true;
			DownstreamBlockType = "Standard";
			settings.userDownstreamCell = LastDownstreamBlock.Name;

			if (fillCombo) { Common.BlockUtility.FillComboList(LastDownstreamBlock, DownStreamBlockCollection, "Downstream"); }

			if (pat != null)
			{
				if (pat.DownstreamCellEnableState)
				{
					settings.userDownstreamCell = pat.DownstreamBlock.Name;
					SelectedDownstreamBlock = pat.DownstreamBlock.BlockDisplayMember;
					settings.userDownstreamOffset = ParseOrZero(pat.DownstreamBlock.Offset);
					settings.userDownstreamSpacing = ParseOrZero(pat.DownstreamBlock.Spacing);
					DownstreamBlockFieldValue = pat.DownstreamBlock.Field;
					DownstreamLibraryName = System.IO.Path.GetFileName(pat.DownstreamBlock.LibraryFilePath);
				}
			}
			else if (isEdit)
			{
				SelectedDownstreamBlock = LastDownstreamBlock.BlockDisplayMember;
				settings.userDownstreamOffset = ParseOrZero(LastDownstreamBlock.Offset);
				settings.userDownstreamSpacing = ParseOrZero(LastDownstreamBlock.Spacing);
				DownstreamBlockFieldValue = LastDownstreamBlock.Field;
				DownstreamLibraryName = LastDownstreamBlock.LibraryFileName;
			}
			else
			{
				SelectedDownstreamBlock = LastDownstreamBlock.BlockDisplayMember;
				DownstreamLibraryName = LastDownstreamBlock.LibraryFileName;
			}

			HasDownstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastDownstreamBlock.Name, LastDownstreamBlock.LibraryFilePath);
			if (isDownstreamFieldVisible) { LastDownstreamBlock.Field = DownstreamBlockFieldValue; }
			else
			{
				LastDownstreamBlock.Field = string.Empty;
				DownstreamBlockFieldValue = string.Empty;
			}
			DownstreamImageSource = BuildPreviews.BuildPreview(block: LastDownstreamBlock, includeField: isDownstreamFieldVisible);
		}
		/// <summary>
		/// Puts a custom block into the upstream slot. It marks the block non-standard and swaps to
		/// the custom panel without touching any combo. Outside a pattern, the pay item number,
		/// description and unit always come from the block, while offset and spacing come from it
		/// only when editing. The full library path is kept because custom libraries can live in
		/// any folder.
		/// </summary>
		private void CustomUpstreamBlockLoader(Common.Block upstreamBlock, bool isEdit, Pattern pat = null)
		{
			if (upstreamBlock == null) { return; }

			var settings = PlaceBlockGroupCore.Properties.Settings.Default;
			LastCustomUpstreamBlock = upstreamBlock;
			LastCustomUpstreamBlock.IsStandardBlock = false;
			UpstreamBlockType = "Custom";
			UpstreamCustomVisibility = Visibility.Visible;
			UpstreamVisibility = Visibility.Collapsed;
			UpstreamCellEnableState = true;
			settings.userCustomUpstreamCellName = LastCustomUpstreamBlock.Name;

			if (pat != null)
			{
				// Pattern values apply only when the pattern has the upstream side enabled. The
				// UOM goes through the notifying wrapper, while the pay item number and
				// description are written straight to settings.
				if (pat.UpstreamCellEnableState)
				{
					settings.userCustomUpstreamCellName = pat.UpstreamBlock.Name;
					settings.userCustomUpstreamPayItemNumber = pat.UpstreamBlock.Id;
					settings.userCustomUpstreamPayItemDesc = pat.UpstreamBlock.Description;
					CustomUpstreamUOM = pat.UpstreamBlock.UnitOfMeasure;
					settings.customUpstreamOffset = ParseOrZero(pat.UpstreamBlock.Offset);
					settings.customUpstreamSpacing = ParseOrZero(pat.UpstreamBlock.Spacing);
					CustomUpstreamLibraryName = System.IO.Path.GetFileName(pat.UpstreamBlock.LibraryFilePath);
					CustomUpstreamLibraryPath = pat.UpstreamBlock.LibraryFilePath;
					CustomUpstreamBlockFieldValue = pat.UpstreamBlock.Field;
				}
			}
			else
			{
				settings.userCustomUpstreamPayItemNumber = LastCustomUpstreamBlock.Id;
				settings.userCustomUpstreamPayItemDesc = LastCustomUpstreamBlock.Description;
				CustomUpstreamUOM = LastCustomUpstreamBlock.UnitOfMeasure;
				// A fresh custom block keeps the saved offset and spacing; an edited one takes
				// them from the placed block.
				if (isEdit)
				{
					settings.customUpstreamOffset = ParseOrZero(LastCustomUpstreamBlock.Offset);
					settings.customUpstreamSpacing = ParseOrZero(LastCustomUpstreamBlock.Spacing);
				}
				CustomUpstreamLibraryName = LastCustomUpstreamBlock.LibraryFileName;
				CustomUpstreamLibraryPath = LastCustomUpstreamBlock.LibraryFilePath;
				CustomUpstreamBlockFieldValue = LastCustomUpstreamBlock.Field;
			}

			// Same field rule as the standard loaders: without attribute references, the custom
			// field text is cleared on the block and in settings.
			HasCustomUpstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomUpstreamBlock.Name, LastCustomUpstreamBlock.LibraryFilePath);
			if (isCustomUpstreamFieldVisible) { LastCustomUpstreamBlock.Field = CustomUpstreamBlockFieldValue; }
			else
			{
				LastCustomUpstreamBlock.Field = string.Empty;
				CustomUpstreamBlockFieldValue = string.Empty;
			}
			UpstreamImageSource = BuildPreviews.BuildPreview(block: LastCustomUpstreamBlock, includeField: isCustomUpstreamFieldVisible);
		}
		/// <summary>
		/// Custom center counterpart. Like the standard center loader it has no enable flag or
		/// spacing, and its pattern branch runs whenever a pattern is given.
		/// </summary>
		private void CustomCenterBlockLoader(Common.Block centerBlock, bool isEdit, Pattern pat = null)
		{
			if (centerBlock == null) { return; }

			var settings = PlaceBlockGroupCore.Properties.Settings.Default;
			LastCustomCenterBlock = centerBlock;
			LastCustomCenterBlock.IsStandardBlock = false;
			CenterBlockType = "Custom";
			CenterCustomVisibility = Visibility.Visible;
			CenterVisibility = Visibility.Collapsed;
			settings.userCustomCenterCellName = LastCustomCenterBlock.Name;

			if (pat != null)
			{
				settings.userCustomCenterCellName = pat.CenterBlock.Name;
				settings.userCustomCenterPayItemNumber = pat.CenterBlock.Id;
				settings.userCustomCenterPayItemDesc = pat.CenterBlock.Description;
				settings.customCenterOffset = ParseOrZero(pat.CenterBlock.Offset);
				CustomCenterUOM = pat.CenterBlock.UnitOfMeasure;
				CustomCenterLibraryName = System.IO.Path.GetFileName(pat.CenterBlock.LibraryFilePath);
				CustomCenterLibraryPath = pat.CenterBlock.LibraryFilePath;
				CustomCenterBlockFieldValue = pat.CenterBlock.Field;
			}
			else
			{
				settings.userCustomCenterPayItemNumber = LastCustomCenterBlock.Id;
				settings.userCustomCenterPayItemDesc = LastCustomCenterBlock.Description;
				CustomCenterUOM = LastCustomCenterBlock.UnitOfMeasure;
				if (isEdit)
				{
					settings.customCenterOffset = ParseOrZero(LastCustomCenterBlock.Offset);
				}
				CustomCenterLibraryName = LastCustomCenterBlock.LibraryFileName;
				CustomCenterLibraryPath = LastCustomCenterBlock.LibraryFilePath;
				CustomCenterBlockFieldValue = LastCustomCenterBlock.Field;
			}

			HasCustomCenterField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomCenterBlock.Name, LastCustomCenterBlock.LibraryFilePath);
			if (isCustomCenterFieldVisible) { LastCustomCenterBlock.Field = CustomCenterBlockFieldValue; }
			else
			{
				LastCustomCenterBlock.Field = string.Empty;
				CustomCenterBlockFieldValue = string.Empty;
			}
			CenterImageSource = BuildPreviews.BuildPreview(block: LastCustomCenterBlock, includeField: isCustomCenterFieldVisible);
		}
		/// <summary>
		/// Custom downstream counterpart of CustomUpstreamBlockLoader, gated on the pattern's
		/// downstream enable state.
		/// </summary>
		private void CustomDownstreamBlockLoader(Common.Block downstreamBlock, bool isEdit, Pattern pat = null)
		{
			if (downstreamBlock == null) { return; }

			var settings = PlaceBlockGroupCore.Properties.Settings.Default;
			LastCustomDownstreamBlock = downstreamBlock;
			LastCustomDownstreamBlock.IsStandardBlock = false;
			DownstreamBlockType = "Custom";
			DownstreamCustomVisibility = Visibility.Visible;
			DownstreamVisibility = Visibility.Collapsed;
			DownstreamCellEnableState = true;
			settings.userCustomDownstreamCellName = LastCustomDownstreamBlock.Name;

			if (pat != null)
			{
				if (pat.DownstreamCellEnableState)
				{
					settings.userCustomDownstreamCellName = pat.DownstreamBlock.Name;
					settings.userCustomDownstreamPayItemNumber = pat.DownstreamBlock.Id;
					settings.userCustomDownstreamPayItemDesc = pat.DownstreamBlock.Description;
					CustomDownstreamUOM = pat.DownstreamBlock.UnitOfMeasure;
					settings.customDownstreamOffset = ParseOrZero(pat.DownstreamBlock.Offset);
					settings.customDownstreamSpacing = ParseOrZero(pat.DownstreamBlock.Spacing);
					CustomDownstreamLibraryName = System.IO.Path.GetFileName(pat.DownstreamBlock.LibraryFilePath);
					CustomDownstreamLibraryPath = pat.DownstreamBlock.LibraryFilePath;
					CustomDownstreamBlockFieldValue = pat.DownstreamBlock.Field;
				}
			}
			else
			{
				settings.userCustomDownstreamPayItemNumber = LastCustomDownstreamBlock.Id;
				settings.userCustomDownstreamPayItemDesc = LastCustomDownstreamBlock.Description;
				CustomDownstreamUOM = LastCustomDownstreamBlock.UnitOfMeasure;
				if (isEdit)
				{
					settings.customDownstreamOffset = ParseOrZero(LastCustomDownstreamBlock.Offset);
					settings.customDownstreamSpacing = ParseOrZero(LastCustomDownstreamBlock.Spacing);
				}
				CustomDownstreamLibraryName = LastCustomDownstreamBlock.LibraryFileName;
				CustomDownstreamLibraryPath = LastCustomDownstreamBlock.LibraryFilePath;
				CustomDownstreamBlockFieldValue = LastCustomDownstreamBlock.Field;
			}

			HasCustomDownstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomDownstreamBlock.Name, LastCustomDownstreamBlock.LibraryFilePath);
			if (isCustomDownstreamFieldVisible) { LastCustomDownstreamBlock.Field = CustomDownstreamBlockFieldValue; }
			else
			{
				LastCustomDownstreamBlock.Field = string.Empty;
				CustomDownstreamBlockFieldValue = string.Empty;
			}
			DownstreamImageSource = BuildPreviews.BuildPreview(block: LastCustomDownstreamBlock, includeField: isCustomDownstreamFieldVisible);
		}
		/// <summary>
		/// Single call to initialize control state on form
		/// </summary>
		private void InitializeControlFormState()
        {
            // DataContext is set first so the collection assignments below reach the bindings.
            DataContext = this;

            // Cell collections
            UpStreamBlockCollection = new System.Collections.ObjectModel.ObservableCollection<Common.Block>();
            CenterBlockCollection = new System.Collections.ObjectModel.ObservableCollection<Common.Block>();
            DownStreamBlockCollection = new System.Collections.ObjectModel.ObservableCollection<Common.Block>();

            // Clears blocks, library names and the cell and pay item strings left over in
            // Properties.Settings.Default, since those values live in settings rather than in the
            // form.
            ResetAllBindings();
			// Fills the alignment list and picks the saved or first alignment before any station
			// handling can run.
			InitAlignments();

            // Both sides start disabled and every slot starts as Standard, so the first list build
            // offers only center-related choices.
            UpstreamCellEnableState = false;
            DownstreamCellEnableState = false;
            CenterBlockType = "Standard";
            UpstreamBlockType = "Standard";
            DownstreamBlockType = "Standard";

            // Spacing / Angle / Just initialization
            SpacingStyleItems = new System.Collections.ObjectModel.ObservableCollection<string>();
            JustificationCellItems = new System.Collections.ObjectModel.ObservableCollection<string>();
            JustificationEdgeItems = new System.Collections.ObjectModel.ObservableCollection<string>();
			// The three collections must exist before this call, because it clears them in place.
			SetCollectionsForEnabledState();
			PopulateAngleTypesCollections();

			// Visibility is reset before the pay items load, so the visibility changes made by the
			// loaders are the ones that remain.
			InitVisibilityPropsAndControlStates();

			// Drops any selected curve, along with the element and point text settings persisted
			// from a previous session.
			CleanUpCurveEntity();

            // Init from PayItemNumber / Description if from EMX
            if (Payitems != null && Payitems.Count > 0) { InitFromPayItemNumber(Payitems); SetCollectionsForEnabledState(); }

            // Nothing placed is loaded yet, so no group is available for update.
            HasMatch = false;

            LogFilePath = Program.GetLogFilePath;
        }
		/// <summary>
		/// Resets the block slots, the library names and the persisted cell and pay item strings,
		/// in that order.
		/// </summary>
		private void ResetAllBindings()
        {
			InitLocalBlockBindings();
			InitLocalLibraryBindings();
			InitPRPBindings();
        }
		private void InitLocalBlockBindings()
        {
			// New empty Blocks are used rather than null, so code that reads these slots finds an
			// object. The IsLast*Valid checks still treat them as unset until they carry a
			// non-blank Name.
			LastUpstreamBlock = new Common.Block();
			LastCenterBlock= new Common.Block();
			LastDownstreamBlock = new Common.Block();
			LastCustomCenterBlock= new Common.Block();
			LastCustomDownstreamBlock= new Common.Block();
			LastCustomUpstreamBlock= new Common.Block();
        }
		private void InitLocalLibraryBindings()
        {
            // Empty names make the derived standard library paths resolve to the blocks folder
            // itself.
            UpstreamLibraryName = string.Empty;
            CenterLibraryName = string.Empty;
            DownstreamLibraryName = string.Empty;
            CustomUpstreamLibraryName = string.Empty;
            CustomUpstreamLibraryPath = string.Empty;
            CustomCenterLibraryName = string.Empty;
            CustomCenterLibraryPath = string.Empty;
            CustomDownstreamLibraryName = string.Empty;
            CustomDownstreamLibraryPath = string.Empty;
        }
		private void InitPRPBindings()
        {
			// Writes settings directly rather than through the wrapper properties, so no
			// PropertyChanged is raised for the cleared display members or custom units.
			PlaceBlockGroupCore.Properties.Settings.Default.userUpstreamCell = string.Empty;
			PlaceBlockGroupCore.Properties.Settings.Default.userUpstreamDisplayMember = string.Empty;
			PlaceBlockGroupCore.Properties.Settings.Default.userCenterCell = string.Empty;
			PlaceBlockGroupCore.Properties.Settings.Default.userCenterDisplayMember = string.Empty;
			PlaceBlockGroupCore.Properties.Settings.Default.userDownstreamCell = string.Empty;
			PlaceBlockGroupCore.Properties.Settings.Default.userDownstreamDisplayMember = string.Empty;
			PlaceBlockGroupCore.Properties.Settings.Default.userCustomDownstreamCellName = string.Empty;
			PlaceBlockGroupCore.Properties.Settings.Default.userCustomCenterCellName = string.Empty;
            PlaceBlockGroupCore.Properties.Settings.Default.userCustomUpstreamCellName = string.Empty;
            PlaceBlockGroupCore.Properties.Settings.Default.userCustomUpstreamPayItemNumber = string.Empty;
            PlaceBlockGroupCore.Properties.Settings.Default.userCustomUpstreamPayItemDesc = string.Empty;
            PlaceBlockGroupCore.Properties.Settings.Default.userCustomCenterPayItemNumber = string.Empty;
            PlaceBlockGroupCore.Properties.Settings.Default.userCustomCenterPayItemDesc = string.Empty;
            PlaceBlockGroupCore.Properties.Settings.Default.userCustomDownstreamPayItemNumber = string.Empty;
            PlaceBlockGroupCore.Properties.Settings.Default.userCustomDownstreamPayItemDesc = string.Empty;
            PlaceBlockGroupCore.Properties.Settings.Default.userCustomUpstreamUOM = string.Empty;
            PlaceBlockGroupCore.Properties.Settings.Default.userCustomCenterUOM = string.Empty;
            PlaceBlockGroupCore.Properties.Settings.Default.userCustomDownstreamUOM = string.Empty;
        }
		/// <summary>
		/// Builds a new alignment collection and fills it. When none are found, selAlignment keeps
		/// its current value (null on first load) and the user is told that an alignment must be
		/// set on each block.
		/// </summary>
		private void InitAlignments()
        {
            // Align collections
            Alignments = new System.Collections.ObjectModel.ObservableCollection<Autodesk.Civil.DatabaseServices.Alignment>();

            // Get Alignment Entities
            Common.AlignmentUtility.SetAlignmentNames(Alignments);

            // Set the default alignment
            if (Alignments.Count > 0)
			{
				SetSelectedAlignmentByIndex();
            }
            else
            {
                Active.InfoMessage("Alignments not found. Alignment must be set on each block for QTO.\n");
            }
        }
        /// <summary>
        /// Sets the selected alignment by index.
		/// Sets Alignments and Selected Alignment
        /// </summary>
        private void SetSelectedAlignmentByIndex()
        {
            // Set the selected alignment
            if (string.IsNullOrWhiteSpace(PlaceBlockGroupCore.Properties.Settings.Default.userSelectedAlignment))
            {
                // Precondition: Alignments is non-empty, which both callers check. A blank saved
                // name falls back to the first alignment and saves its name. Otherwise the index
                // comes from Common.AlignmentUtility.GetSelectedAlignmentIndex and is used
                // directly.
                PlaceBlockGroupCore.Properties.Settings.Default.userSelectedAlignment = Alignments[0].Name;
				selAlignment = Alignments[0];
            }
            else
            {
                // Get the index of the alignment
                int index = Common.AlignmentUtility.GetSelectedAlignmentIndex(Alignments, PlaceBlockGroupCore.Properties.Settings.Default.userSelectedAlignment);
                // Remember the last selected alignment index
                selAlignment = Alignments[index];
            }
        }
        /// <summary>
        /// Ensures Justification and Spacing style combo boxes are populated based on whether justification edge and cell styles are enabled or not.
        /// </summary>
        private void SetCollectionsForEnabledState()
        {
            // Rebuilds the edge list, then the cell list, then the spacing list. Each reads the
            // current enable flags, so run this after the flags change.
            UpdateJustificationEdgeItems();
            UpdateJustificationCellItems();
			SetSpacingStyleCollections();            
        }
        /// <summary>
        /// Updated JustificationEdgeItems based on upstream and downstream Cell flags
        /// </summary>
        private void UpdateJustificationEdgeItems()
        {
            // Remember the last stored value
            string lastValue = string.Empty;
            // The current choice is captured before the list is cleared, so it can be restored
            // afterwards.
            if (!string.IsNullOrWhiteSpace(EdgeJustificationType)) { lastValue = EdgeJustificationType; }

            JustificationEdgeItems.Clear();

            // Origin is always present. Upstream Edge goes before it and Downstream Edge after it,
            // each only when that side is enabled.
            if (UpstreamCellEnableState) { JustificationEdgeItems.Add("Upstream Edge"); }

            JustificationEdgeItems.Add("Origin");

            if (DownstreamCellEnableState) { JustificationEdgeItems.Add("Downstream Edge"); }

            //Preserve current value if still valid
            EdgeJustificationType = JustificationEdgeItems.Contains("Origin")
                ? "Origin"
                : JustificationEdgeItems.FirstOrDefault() ?? string.Empty;

			// The default is Origin, replaced by the previous choice when it is still offered. For
			// example, a saved Downstream Edge with the downstream side now disabled falls back to
			// Origin. Because Origin is always added, the FirstOrDefault fallback is never
			// reached.
			if (JustificationEdgeItems.Contains(lastValue)) { EdgeJustificationType = lastValue; }
		}
        /// <summary>
        /// Update JustificationCellItems based on enabled state flags
        /// </summary>
        private void UpdateJustificationCellItems()
        {
            // Remember the last stored value
            string lastValue = string.Empty;
            // Same capture, rebuild and restore steps as the edge list, with Center Block as the
            // item that is always present and the default.
            if (!string.IsNullOrWhiteSpace(BlockJustificationType)) { lastValue = BlockJustificationType; }

            JustificationCellItems.Clear();

            if (UpstreamCellEnableState) { JustificationCellItems.Add("Upstream Block"); }

            JustificationCellItems.Add("Center Block");

            if (DownstreamCellEnableState) { JustificationCellItems.Add("Downstream Block"); }

            BlockJustificationType = JustificationCellItems.Contains("Center Block")
                ? "Center Block"
                : JustificationCellItems.FirstOrDefault() ?? string.Empty;

			// Example: a saved Upstream Block choice survives only while the upstream side is
			// enabled; otherwise the choice becomes Center Block.
			if (JustificationCellItems.Contains(lastValue)) { BlockJustificationType = lastValue; }
        }
        /// <summary>
        /// Valid spacing styles for no enabled cells are all of SpacingStyle.Names.All
        /// If any cells are enabled, only Increment or Once are valid.
        /// </summary>
        private void SetSpacingStyleCollections()
        {
            string lastValue = string.Empty;
            if (!string.IsNullOrWhiteSpace(SelectedSpacingStyle)) { lastValue = SelectedSpacingStyle; }
            SpacingStyleItems.Clear();
            // With either side enabled, only Increment and Once are offered, filled into the
            // existing collection. With both sides off, the property is replaced by a new
            // collection holding every name in SpacingStyle.Names.All.
            if (UpstreamCellEnableState || DownstreamCellEnableState)
            {
                SpacingStyleItems.Add("Increment");
                SpacingStyleItems.Add("Once");
            }
            else
            {
                SpacingStyleItems = new System.Collections.ObjectModel.ObservableCollection<string>(SpacingStyle.Names.All);
            }
            
            // Defaults to Increment when offered, else the first item, else an empty string, and
            // then restores the previous style if it is still offered. A saved style other than
            // Increment or Once therefore becomes Increment as soon as a side is enabled.
            SelectedSpacingStyle = SpacingStyleItems.Contains("Increment")
                ? "Increment"
                : SpacingStyleItems.FirstOrDefault() ?? string.Empty;
			if (SpacingStyleItems.Contains(lastValue)) { SelectedSpacingStyle = lastValue; }
        }
		private void PopulateAngleTypesCollections()
        {
            // Angle types do not depend on the enabled sides. The list always holds all names,
            // defaults to Absolute when present, and keeps a previous choice that is still listed.
            string lastValue = string.Empty;
            if (!string.IsNullOrWhiteSpace(SelectedAngleType)) { lastValue = SelectedAngleType; }

            AngleTypeItems = new System.Collections.ObjectModel.ObservableCollection<string>(AngleType.Names.All);
                        
			SelectedAngleType = AngleTypeItems.Contains("Absolute")
                ? "Absolute"
                : AngleTypeItems.FirstOrDefault() ?? string.Empty;
			if (AngleTypeItems.Contains(lastValue)) { SelectedAngleType = lastValue; }
        }
        /// <summary>
        /// Initial Visibilty Properties and Image Sources
        /// </summary>
        private void InitVisibilityPropsAndControlStates()
        {
            // Initial Visibility Setup           
            CenterVisibility = Visibility.Visible;
            // After this only the standard center panel is visible, and all previews are cleared.
            UpstreamVisibility = Visibility.Collapsed;
            DownstreamVisibility = Visibility.Collapsed;
            CenterCustomVisibility = Visibility.Collapsed;
            UpstreamCustomVisibility = Visibility.Collapsed;
            DownstreamCustomVisibility = Visibility.Collapsed;

            // Initial Image Source setup
            UpstreamImageSource = null;
            CenterImageSource = null;
            DownstreamImageSource = null;            
        }
        /// <summary>
        /// Load saved Pattern XML file.
        /// </summary>
        private void ButtonLoadPattern_Click(object sender, RoutedEventArgs e)
        {            
            // Pattern.Open reports a failed read by leaving the out value null.
            Pattern loadedPattern = new Pattern();
            Pattern.Open(out loadedPattern);

            string message = string.Empty;
            if (loadedPattern == null)
            {
                message = "Unable to load pattern. There was a problem reading the pattern file.";
                Active.InfoMessage(message);
                LoggerUtility.Log("ButtonLoadPattern_Click: " + message);
                return;
            }

            // A pattern needs a center block; without one, nothing on the form changes.
            if (loadedPattern.CenterBlock == null)
            {
                message = "Unable to load pattern. Missing center block.";
                Active.InfoMessage(message);
                LoggerUtility.Log("ButtonLoadPattern_Click: " + message);
                return;
            }

            // Abort on cel files.
            try
            {
                // Library names containing .cel in any letter case are rejected. If the check
                // itself throws, for example on a null LibraryFileName, the exception is logged
                // and loading continues.
                if (loadedPattern.CenterBlock.LibraryFileName.Contains(".cel", StringComparison.CurrentCultureIgnoreCase))
                {
                    message = "Pattern load failed: XML file must be a Civil 3d Pattern.";
                    Active.InfoMessage(message);
                    LoggerUtility.Log("ButtonLoadPattern_Click: " + message);
                    return;
                }
            }
            catch (System.Exception loadEx)
            {
                LoggerUtility.Log("ButtonLoadPattern_Click: " + loadEx.Message);
                LoggerUtility.LogEx(loadEx);
            }

            // Upstream
            UpstreamCellEnableState = loadedPattern.UpstreamCellEnableState;
            // The enable state is copied before loading, so a side that is off in the pattern is
            // not loaded and its slot keeps its earlier block. IsStandardBlock picks between the
            // standard and the custom loader.
            if (loadedPattern.UpstreamCellEnableState)
            {
                // If loadedPattern.UpstreamBlock==null the Upstream should be disabled and we should never make it here.
                if (loadedPattern.UpstreamBlock != null)
                {
                    if (loadedPattern.UpstreamBlock.IsStandardBlock)
                        UpstreamBlockLoader(upstreamBlock: loadedPattern.UpstreamBlock, fillCombo: true, isFromPIWindow: false, isEdit: false, pat: loadedPattern);
                    else
                        CustomUpstreamBlockLoader(upstreamBlock: loadedPattern.UpstreamBlock, isEdit: false, pat: loadedPattern);
                }
            }
                        
            // Center
            if (loadedPattern.CenterBlock.IsStandardBlock)
                CenterBlockLoader(centerBlock: loadedPattern.CenterBlock, fillCombo: true, isFromPIWindow: false, isEdit: false, pat: loadedPattern);
            else
                CustomCenterBlockLoader(centerBlock: loadedPattern.CenterBlock, isEdit: false, pat: loadedPattern);

            // Downstream
            DownstreamCellEnableState = loadedPattern.DownstreamCellEnableState;
            // Downstream follows the same rule as upstream.
            if (loadedPattern.DownstreamCellEnableState)
            {
                // If loadedPattern.DownstreamBlock==null the Downstream should be disabled and we should never make it here.
                if (loadedPattern.DownstreamBlock != null)
                {
                    if (loadedPattern.DownstreamBlock.IsStandardBlock)
                        DownstreamBlockLoader(downstreamBlock: loadedPattern.DownstreamBlock, fillCombo: true, isFromPIWindow: false, isEdit: false, pat: loadedPattern);
                    else
                        CustomDownstreamBlockLoader(downstreamBlock: loadedPattern.DownstreamBlock, isEdit: false, pat: loadedPattern);
                }
            }
            // Collapses disabled sides, picks the panel for each slot's type and rebuilds the
            // justification and spacing lists for the loaded enable states.
            UpdateVisibilityAndState();
        }
        /// <summary>
        /// Save Pattern XML file.
        /// </summary>
        private void ButtonSavePattern_Click(object sender, RoutedEventArgs e)
        {
            // Disabled sides stay null and are saved that way in the pattern context.
            Common.Block upstreamBlock = null;
            Common.Block centerBlock = null;
            Common.Block downstreamBlock = null;

            // Get the center block
            if (BlockType.IsCenterStandard) { centerBlock = LastCenterBlock; }
            else
            {
                // A custom center is rebuilt from settings and the custom library properties
                // before validation, so the saved block matches what the custom fields currently
                // show.
                CustomCenterBlockForPlacement(LastCustomCenterBlock);
                centerBlock = LastCustomCenterBlock;
            }

            // Center is required, enabled state not required
            if (!Common.BlockUtility.IsBlockDrawable(centerBlock, verbose: true))
            {
                string message = "SavePattern: User has not defined a valid center block.";
                System.Windows.MessageBox.Show(message + " Unable to save pattern.", "Save Pattern Error", MessageBoxButton.OK, MessageBoxImage.Error);
                LoggerUtility.Log(message);
                return;
            }
            // Only check the other cells for valid blocks if enabled.
            if (UpstreamCellEnableState)
            {
                // Side blocks are chosen and checked only when their side is enabled. Any failure
                // aborts the save with a message box and a log entry.
                if (BlockType.IsUpstreamStandard) { upstreamBlock = LastUpstreamBlock; }
                else
                {
                    CustomUpstreamBlockForPlacement(LastCustomUpstreamBlock);
                    upstreamBlock = LastCustomUpstreamBlock;
                }

                if (!Common.BlockUtility.IsBlockDrawable(upstreamBlock, verbose: true))
                {
                    string message = "SavePattern:  Upstream is enabled but user has not defined a valid up stream block.";
                    System.Windows.MessageBox.Show(message + " Unable to save pattern.", "Save Pattern Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    LoggerUtility.Log(message);
                    return;
                }
            }
            if (DownstreamCellEnableState)
            {
                if (BlockType.IsDownstreamStandard) { downstreamBlock = LastDownstreamBlock; }
                else
                {
                    CustomDownstreamBlockForPlacement(LastCustomDownstreamBlock);
                    downstreamBlock = LastCustomDownstreamBlock;
                }
                if (!Common.BlockUtility.IsBlockDrawable(downstreamBlock, verbose: true))
                {
                    string message = "SavePattern: Downstream is enabled but user has not defined a valid down stream block.";
                    System.Windows.MessageBox.Show(message + " Unable to save pattern.", "Save Pattern Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    LoggerUtility.Log(message);
                    return;
                }
            }
            // Build the pattern context from the selected blocks
            PatternContext context = new PatternContext()
            {
                UpstreamBlock = upstreamBlock,
                UpstreamEnableState = PlaceBlockGroupCore.Properties.Settings.Default.userEnableUpstreamCell,
                CenterBlock = centerBlock,
                DownstreamBlock = downstreamBlock,
                DownstreamEnableState = PlaceBlockGroupCore.Properties.Settings.Default.userEnableDownstreamCell
            };


            // The enable states come straight from settings, the same values the enable properties
            // wrap.
            Pattern pattern = new Pattern(context);
            pattern.Save();
        }
        /// <summary>
        /// Display the information window.
        /// </summary>
        private void ButtonInfo_Click(object sender, RoutedEventArgs e)
		{
			InformationWindow window = new InformationWindow();
			window.ShowDialog();
		}
		/// <summary>
		/// Sets panel visibility from the enable flags and slot types, then rebuilds the dependent
		/// lists. A disabled side hides both of its panels, an enabled side shows the standard
		/// panel unless its type is custom, and the center always shows one of its two panels.
		/// </summary>
		private void UpdateVisibilityAndState()
        {
            //If Upstream block is disabled, completely collapse and exit
            if (!UpstreamCellEnableState)
            {
                UpstreamVisibility = Visibility.Collapsed;
                UpstreamCustomVisibility = Visibility.Collapsed;
            }
            else //Upstream Block is enabled, set visibility accordingly
            {
                UpstreamVisibility = Visibility.Visible;
                UpstreamCustomVisibility = Visibility.Collapsed;

                // Only pay item combo boxes have changed
                if (BlockType.IsUpstreamCustom)
                {
                    UpstreamCustomVisibility = Visibility.Visible;
                    UpstreamVisibility = Visibility.Collapsed;
                }
            }

            // Center Block
            CenterCustomVisibility = Visibility.Collapsed;
            CenterVisibility = Visibility.Visible;
            // Only pay item combo boxes have changed
            if (BlockType.IsCenterCustom)
            {
                CenterCustomVisibility = Visibility.Visible;
                CenterVisibility = Visibility.Collapsed;
            }

            // Downstream Block
            if (!DownstreamCellEnableState)
            {
                DownstreamVisibility = Visibility.Collapsed;
                DownstreamCustomVisibility = Visibility.Collapsed;
            }
            else
            {
                DownstreamVisibility = Visibility.Visible;
                DownstreamCustomVisibility = Visibility.Collapsed;

                // Only pay item combo boxes have changed
                if (BlockType.IsDownstreamCustom)
                {
                    DownstreamCustomVisibility = Visibility.Visible;
                    DownstreamVisibility = Visibility.Collapsed;
                }
            }
            SetCollectionsForEnabledState();
        }
        /// <summary>
        /// Both enable checkboxes re-derive visibility and lists from the stored enable flags.
        /// </summary>
        private void CheckBoxEnableUpstreamCell_Click(object sender, RoutedEventArgs e)
        {
            UpdateVisibilityAndState();
		}
		private void CheckBoxEnableDownstreamCell_Click(object sender, RoutedEventArgs e)
		{
            UpdateVisibilityAndState();
		}
		/// <summary>
		/// One handler serves two buttons, told apart by reference: customButton switches the
		/// center to Standard and PayitemDButton switches it to Custom. Each branch swaps the
		/// panels and, when that type's last block has a name, recomputes field visibility and
		/// rebuilds the preview. Otherwise the previous preview stays on screen.
		/// </summary>
		private void CustomCenter_Click(object sender, RoutedEventArgs e)
        {
            Button? button = sender as Button;
            if (button == customButton)
            {
                CenterBlockType = "Standard";
                CenterVisibility = Visibility.Visible;
                CenterCustomVisibility = Visibility.Collapsed;

                // Rebuild from last known good standard block.
                if (IsLastCenterBlockValid)
                {
                    HasCenterField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCenterBlock.Name, LastCenterBlock.LibraryFilePath);
                    
                    CenterImageSource = BuildPreviews.BuildPreview(block: LastCenterBlock, includeField: isCenterFieldVisible);
                }
            }
            else if (button == PayitemDButton)
            {
                CenterBlockType = "Custom";
                CenterVisibility = Visibility.Collapsed;
                CenterCustomVisibility = Visibility.Visible;
                
                // Rebuild from last known custom block.
                if (IsLastCustomCenterBlockValid)
                {
                    HasCustomCenterField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomCenterBlock.Name, LastCustomCenterBlock.LibraryFilePath);
                    CenterImageSource = BuildPreviews.BuildPreview(block: LastCustomCenterBlock, includeField: isCustomCenterFieldVisible);
                }
            }
        }
        /// <summary>
        /// Upstream version: customUpstreamButton selects Standard and PayitemDButtonUpstream
        /// selects Custom, with the same rebuild rule.
        /// </summary>
        private void CustomUpstream_Click(object sender, RoutedEventArgs e)
        {
            Button? button = sender as Button;
            if (button == customUpstreamButton)
            {
                UpstreamBlockType = "Standard";
                UpstreamVisibility = Visibility.Visible;
                UpstreamCustomVisibility = Visibility.Collapsed;

                // Rebuild from last known good standard block.
                if (IsLastUpstreamBlockValid)
                {
                    HasUpstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastUpstreamBlock.Name, LastUpstreamBlock.LibraryFilePath);
                    UpstreamImageSource = BuildPreviews.BuildPreview(block: LastUpstreamBlock, includeField: isUpstreamFieldVisible);
                }
            }
            else if (button == PayitemDButtonUpstream)
            {
                UpstreamBlockType = "Custom";
                UpstreamVisibility = Visibility.Collapsed;
                UpstreamCustomVisibility = Visibility.Visible;

                // Rebuild from last known custom block.
                if (IsLastCustomUpstreamBlockValid)
                {                    
                    HasCustomUpstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomUpstreamBlock.Name, LastCustomUpstreamBlock.LibraryFilePath);
                    
                    UpstreamImageSource = BuildPreviews.BuildPreview(block: LastCustomUpstreamBlock, includeField: isCustomUpstreamFieldVisible);
                }
            }
        }

        /// <summary>
        /// Downstream version: customButtonDownsteam selects Standard and PayitemDButtonDownstream
        /// selects Custom, with the same rebuild rule.
        /// </summary>
        private void CustomDownstream_Click(object sender, RoutedEventArgs e)
        {
            Button? button = sender as Button;
            if (button == customButtonDownsteam)
            {
                DownstreamBlockType = "Standard";
                DownstreamVisibility = Visibility.Visible;
                DownstreamCustomVisibility = Visibility.Collapsed;
                // Rebuild from last known good standard block.
                if (IsLastDownstreamBlockValid)
                {
                    HasDownstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastDownstreamBlock.Name, LastDownstreamBlock.LibraryFilePath);
                    DownstreamImageSource = BuildPreviews.BuildPreview(block: LastDownstreamBlock, includeField: isDownstreamFieldVisible);
                }
            }
            else if (button == PayitemDButtonDownstream)
            {
                DownstreamBlockType = "Custom";
                DownstreamVisibility = Visibility.Collapsed;
                DownstreamCustomVisibility = Visibility.Visible;
                // Rebuild from last known custom block.
                if (IsLastCustomDownstreamBlockValid)
                {
                    HasCustomDownstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomDownstreamBlock.Name, LastCustomDownstreamBlock.LibraryFilePath);
                    DownstreamImageSource = BuildPreviews.BuildPreview(block: LastCustomDownstreamBlock, includeField: isCustomDownstreamFieldVisible);
                }
            }
        }
		/// <summary>
        /// Returns the custom library path stored in the settings.
        /// </summary>
        private string AdjustCustomLibraryPathForPW()
        {
            // Returns userCustomLibrary from settings without changing it.
            string adjustedPath = PlaceBlockGroupCore.Properties.Settings.Default.userCustomLibrary;
            return adjustedPath;
        }
		/// <summary>
		/// Opens the Pay Item Database Window help selecting a block/pay item combination. 
		/// </summary>
        private void BrowseUpstreamCell_Click(object sender, RoutedEventArgs e)
        {
			// A null window ends the handler. Otherwise its SelectedBlock goes to the loader,
			// which ignores a null block.
			PayItemDatabaseWindow.TryGetPIDBWindow(out PayItemDatabaseWindow? window, "Upstream");
			if (window == null) { return; }
            UpstreamBlockLoader(upstreamBlock: window.SelectedBlock, fillCombo: true, isFromPIWindow: true, isEdit: false, pat: null);
		}
		private void BrowseCenterCell_Click(object sender, RoutedEventArgs e)
        {
			PayItemDatabaseWindow.TryGetPIDBWindow(out PayItemDatabaseWindow? window, "Center");
			if (window == null) { return; }
            CenterBlockLoader(centerBlock: window.SelectedBlock, fillCombo: true, isFromPIWindow: true, isEdit: false, pat: null);
		}
		private void BrowseDownstreamCell_Click(object sender, RoutedEventArgs e)
        {
			PayItemDatabaseWindow.TryGetPIDBWindow(out PayItemDatabaseWindow? window, "Downstream");
			if (window == null) { return; }
            DownstreamBlockLoader(downstreamBlock: window.SelectedBlock, fillCombo: true, isFromPIWindow: true, isEdit: false, pat: null);
		}
		/// <summary>
		/// Shows the picker through the AutoCAD modal window helper and acts only on DialogResult
		/// true. It stores the library file name, full path and cell name, builds the custom block
		/// with position Custom Upstream, then refreshes field visibility and the preview. The slot
		/// type and panels are left as they are.
		/// </summary>
		private void CellSelectorUpstream_Click(object sender, RoutedEventArgs e)
		{
			CellSelector wind = new CellSelector();
            Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(wind);
			if (wind.DialogResult == true)
			{
				CustomUpstreamLibraryName = System.IO.Path.GetFileName(wind.CustomLibrary);
                CustomUpstreamLibraryPath = wind.CustomLibrary;
				Properties.Settings.Default.userCustomUpstreamCellName = wind.CustomCellName;

                // Get the cell name from the library
                LastCustomUpstreamBlock = Common.BlockUtility.CreateCustomBlock(wind.CustomLibrary, wind.CustomCellName, "Custom Upstream");
				HasCustomUpstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomUpstreamBlock.Name, LastCustomUpstreamBlock.LibraryFilePath);
                UpstreamImageSource = BuildPreviews.BuildPreview(block: LastCustomUpstreamBlock, includeField: isCustomUpstreamFieldVisible);
			}
		}
		/// <summary>
		/// Center version of the library picker, building the block with position Custom Center.
		/// </summary>
		private void CellSelectorCenter_Click (object sender, RoutedEventArgs e)
		{
			CellSelector wind = new CellSelector();
            Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(wind);
			if (wind.DialogResult == true)
			{
				CustomCenterLibraryName = System.IO.Path.GetFileName(wind.CustomLibrary);
				Properties.Settings.Default.userCustomCenterCellName = wind.CustomCellName;
                CustomCenterLibraryPath = wind.CustomLibrary;
                // Get the cell name from the library
                LastCustomCenterBlock = Common.BlockUtility.CreateCustomBlock(wind.CustomLibrary, wind.CustomCellName, "Custom Center");
				HasCustomCenterField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomCenterBlock.Name, LastCustomCenterBlock.LibraryFilePath);
				CenterImageSource = BuildPreviews.BuildPreview(block: LastCustomCenterBlock, includeField: isCustomCenterFieldVisible);
			}
        }

		/// <summary>
		/// Downstream version of the library picker, building the block with position Custom
		/// Downstream.
		/// </summary>
		private void CellSelectorDown_Click(object sender,RoutedEventArgs e)
        {
			CellSelector wind = new CellSelector();
            Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(wind);
			if (wind.DialogResult == true)
			{
				CustomDownstreamLibraryName = System.IO.Path.GetFileName(wind.CustomLibrary);
				Properties.Settings.Default.userCustomDownstreamCellName = wind.CustomCellName;
                CustomDownstreamLibraryPath = wind.CustomLibrary;

				// Get the cell name from the library
				LastCustomDownstreamBlock = Common.BlockUtility.CreateCustomBlock(wind.CustomLibrary, wind.CustomCellName, "Custom Downstream");
				HasCustomDownstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomDownstreamBlock.Name, LastCustomDownstreamBlock.LibraryFilePath);
				DownstreamImageSource = BuildPreviews.BuildPreview(block: LastCustomDownstreamBlock, includeField: isCustomDownstreamFieldVisible);
			}
        }
		
		/// <summary>
		/// Overwrites every placement member of the given block from the custom upstream settings
		/// and properties, so drawing or saving uses what the custom fields hold now, however the
		/// block was loaded. Scale is fixed at 1.0, UseAlignment is off, and the group and source
		/// handle are blank; DrawPattern sets those three after this call. Offset and spacing go
		/// back to strings with ToString, so 2.5 becomes "2.5", which ParseOrZero can read later.
		/// </summary>
		private void CustomUpstreamBlockForPlacement(Common.Block block)
		{
			block.Name = Properties.Settings.Default.userCustomUpstreamCellName;
			block.Id = Properties.Settings.Default.userCustomUpstreamPayItemNumber;
			block.Description = Properties.Settings.Default.userCustomUpstreamPayItemDesc;
			block.LibraryFileName = CustomUpstreamLibraryName;
			block.LibraryFilePath = CustomUpstreamLibraryPath;
			block.UnitOfMeasure = Properties.Settings.Default.userCustomUpstreamUOM;
			block.AlignmentForXData = Common.BlockUtility.AlignmentNameFromUI;
			block.UseAlignment = false;
			block.SourceEntityHandle = string.Empty;
			block.GroupNameForXData = string.Empty;
			block.Scale = new Scale3d(1.0);
			block.IsStandardBlock = false;
			block.Offset = Properties.Settings.Default.customUpstreamOffset.ToString();
			block.Spacing = Properties.Settings.Default.customUpstreamSpacing.ToString();
			block.Position = "Custom Upstream";
			block.Field = CustomUpstreamBlockFieldValue;
			// The pay item attributes mirror the block's number, description, block name and
			// library, with a fixed scale string of 1.0.
			block.payitem.attributes.Id = Properties.Settings.Default.userCustomUpstreamPayItemNumber;
			block.payitem.attributes.Description = Properties.Settings.Default.userCustomUpstreamPayItemDesc;
			block.payitem.attributes.Layer = string.Empty;
			block.payitem.attributes.Block = Properties.Settings.Default.userCustomUpstreamCellName;
			block.payitem.attributes.BlockScale = "1.0";
			block.payitem.attributes.BlockLibrary = CustomUpstreamLibraryName;
			block.payitem.attributes.ComputeMethod = string.Empty;
			block.payitem.attributes.ComputeMethodType = string.Empty;
			block.payitem.attributes.Design = string.Empty;
            block.TryFillMissingBlockAttributes();
		}
		/// <summary>
		/// Center version of the same copy, using the custom center settings.
		/// </summary>
		private void CustomCenterBlockForPlacement(Common.Block block)
		{
			block.Name = Properties.Settings.Default.userCustomCenterCellName;
			block.Id = Properties.Settings.Default.userCustomCenterPayItemNumber;
			block.Description = Properties.Settings.Default.userCustomCenterPayItemDesc;
			block.LibraryFileName = CustomCenterLibraryName;
			block.LibraryFilePath = CustomCenterLibraryPath;
			block.UnitOfMeasure = Properties.Settings.Default.userCustomCenterUOM;
            block.AlignmentForXData = Common.BlockUtility.AlignmentNameFromUI;
            block.UseAlignment = false;
            block.SourceEntityHandle = string.Empty;
            block.GroupNameForXData = string.Empty;
			block.Scale = new Scale3d(1.0);
			block.IsStandardBlock = false;
			block.Offset = Properties.Settings.Default.customCenterOffset.ToString();
			// Spacing is an empty string because the center slot has no spacing setting.
			block.Spacing = string.Empty;
			block.Position = "Custom Center";
			block.Field = CustomCenterBlockFieldValue;
			block.payitem.attributes.Id = Properties.Settings.Default.userCustomCenterPayItemNumber;
			block.payitem.attributes.Description = Properties.Settings.Default.userCustomCenterPayItemDesc;
			block.payitem.attributes.Layer = string.Empty;
			block.payitem.attributes.Block = Properties.Settings.Default.userCustomCenterCellName;
			block.payitem.attributes.BlockScale = "1.0";
			block.payitem.attributes.BlockLibrary = CustomCenterLibraryName;
			block.payitem.attributes.ComputeMethod = string.Empty;
			block.payitem.attributes.ComputeMethodType = string.Empty;
			block.payitem.attributes.Design = string.Empty;
            block.TryFillMissingBlockAttributes();
		}
		/// <summary>
		/// Downstream version of the same copy, using the custom downstream settings.
		/// </summary>
		private void CustomDownstreamBlockForPlacement(Common.Block block)
		{
			block.Name = Properties.Settings.Default.userCustomDownstreamCellName;
			block.Id = Properties.Settings.Default.userCustomDownstreamPayItemNumber;
			block.Description = Properties.Settings.Default.userCustomDownstreamPayItemDesc;
			block.LibraryFileName = CustomDownstreamLibraryName;
			block.LibraryFilePath = CustomDownstreamLibraryPath;
			block.UnitOfMeasure = Properties.Settings.Default.userCustomDownstreamUOM;
            block.AlignmentForXData = Common.BlockUtility.AlignmentNameFromUI;
            block.UseAlignment = false;
            block.SourceEntityHandle = string.Empty;
            block.GroupNameForXData = string.Empty;
			block.Scale = new Scale3d(1.0);
			block.IsStandardBlock = false;
			block.Offset = Properties.Settings.Default.customDownstreamOffset.ToString();
			block.Spacing = Properties.Settings.Default.customDownstreamSpacing.ToString();
			block.Position = "Custom Downstream";
			block.Field = CustomDownstreamBlockFieldValue;
			block.payitem.attributes.Id = Properties.Settings.Default.userCustomDownstreamPayItemNumber;
			block.payitem.attributes.Description = Properties.Settings.Default.userCustomDownstreamPayItemDesc;
			block.payitem.attributes.Layer = string.Empty;
			block.payitem.attributes.Block = Properties.Settings.Default.userCustomDownstreamCellName;
			block.payitem.attributes.BlockScale = "1.0";
			block.payitem.attributes.BlockLibrary = CustomDownstreamLibraryName;
			block.payitem.attributes.ComputeMethod = string.Empty;
			block.payitem.attributes.ComputeMethodType = string.Empty;
			block.payitem.attributes.Design = string.Empty;
            block.TryFillMissingBlockAttributes();
		}
		/// <summary>
        /// Draws the pattern based on the curve selected by the user and the side of the curve chosen by the user.
        /// </summary>
        private void ButtonPlacePattern_Click(object sender, RoutedEventArgs e)
        {
            // A direct placement always prompts for the side point.
            DrawPattern(false);
        }
        /// <summary>
        /// Call to draw the pattern - refactored to use when the command was executed from the DWG and that is set to true.
        /// </summary>
        private void DrawPattern(bool FromUpdate = false)
        {
            // Errors anywhere in validation or drawing are logged, not rethrown, so a failed draw
            // leaves only log entries and any message already shown.
            try
            {
                // Validate that the user has selected a valid curve
                if (!DrawPatternUtility.TryValidateDrawableCurve(curveEntity1, out string? curveSelectType, out string? errorMessage))
                {
                    Active.InfoMessage(errorMessage ?? "");
                    return;
                }

                // The side point starts as updatePoint and is replaced by a prompt unless this is
                // an update with userSelectSide off. Cancelling the prompt ends the draw.
                Point3d sidePoint = updatePoint;

                // Prompt user to select a point identifying the side to place pattern objects
                if (!FromUpdate || Properties.Settings.Default.userSelectSide)
                {
                    PromptPointResult userPrompt = Active.Editor.GetPoint("\n Specify point on side to offset.");
                    if (userPrompt.Status != PromptStatus.OK) { return; }      // User Cancelled                                    
                    sidePoint = userPrompt.Value;
                }
                Active.InfoMessage("\n");

                // Selected start and end points based on alignment or AutoCAD curve entity path-type.
                Point3d startPoint = (BeginPointC3D.Tag == null) ? curveEntity1.StartPoint : (Point3d)BeginPointC3D.Tag;
                // Begin and end come from the text boxes' Tag when set, else from the curve ends.
                // Every Tag assignment in this class stores a Point3d, so the unboxing casts hold.
                Point3d endPoint = (EndPointC3D.Tag == null) ? curveEntity1.EndPoint : (Point3d)EndPointC3D.Tag;

				// Create a group number for each block in the pattern for XData
				string groupNumber = "G" + Guid.NewGuid().ToString("N").Substring(0, 8);
				
				// Is Alignment toggled - for setting curve source information.
				bool hasAlignment = PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment;
				
				// Store the source entity's handle
				string sourceEntityHandle = curveEntity1?.Handle.ToString() ?? String.Empty;

                // Update the selected cells attributes
                Common.Block upstreamBlock = null;
                Common.Block centerBlock = null;
                Common.Block downstreamBlock = null;

                // Each block in use is stamped before validation with the new group number (G plus
                // the first eight hex digits of a fresh Guid), the alignment name, the alignment
                // flag and the curve's handle text. editBtn_Click later finds the group by that
                // number, and updateBtn_Click restores the path from the stored alignment or
                // handle.
                if (BlockType.IsCenterStandard)
                {
                    LastCenterBlock.Offset = Properties.Settings.Default.userCenterOffset.ToString();
                    LastCenterBlock.Position = "Center";
                    LastCenterBlock.GroupNameForXData = groupNumber;
					LastCenterBlock.AlignmentForXData = Common.BlockUtility.AlignmentNameFromUI;
                    LastCenterBlock.UseAlignment = hasAlignment;
                    LastCenterBlock.SourceEntityHandle = sourceEntityHandle;
					LastCenterBlock.Field = CenterBlockFieldValue;
					centerBlock = LastCenterBlock;
                }
                else
                {
                    // Custom blocks are rebuilt from settings first, which blanks the group and
                    // handle, so both are set again right after.
                    CustomCenterBlockForPlacement(LastCustomCenterBlock);
                    LastCustomCenterBlock.GroupNameForXData = groupNumber;
                    LastCustomCenterBlock.UseAlignment = hasAlignment;
                    LastCustomCenterBlock.SourceEntityHandle = sourceEntityHandle;
                    centerBlock = LastCustomCenterBlock;
                }
				// Center is required, enabled state not required
				if (!Common.BlockUtility.IsBlockDrawable(centerBlock, verbose: true))
				{
					string message = "DrawPattern: User has not defined a valid center block.";
					System.Windows.MessageBox.Show(message , "Center Block Error", MessageBoxButton.OK, MessageBoxImage.Error);
					LoggerUtility.Log(message);
					return;
				}
                // Side blocks are stamped and checked only when their side is enabled; a disabled
                // side stays null in the draw context.
                if (UpstreamCellEnableState)
                {
                    if (BlockType.IsUpstreamStandard)
	                {
						LastUpstreamBlock.Offset = Properties.Settings.Default.userUpstreamOffset.ToString();
						LastUpstreamBlock.Spacing = Properties.Settings.Default.userUpstreamSpacing.ToString();
	                    LastUpstreamBlock.Position = "Upstream";
	                    LastUpstreamBlock.GroupNameForXData = groupNumber;
						LastUpstreamBlock.AlignmentForXData = Common.BlockUtility.AlignmentNameFromUI;
	                    LastUpstreamBlock.UseAlignment = hasAlignment;
	                    LastUpstreamBlock.SourceEntityHandle = sourceEntityHandle;
						LastUpstreamBlock.Field = UpstreamBlockFieldValue;
						upstreamBlock = LastUpstreamBlock;
	                }
	                else
	                {
		                CustomUpstreamBlockForPlacement(LastCustomUpstreamBlock);
	                    LastCustomUpstreamBlock.GroupNameForXData = groupNumber;
	                    LastCustomUpstreamBlock.UseAlignment = hasAlignment;
	                    LastCustomUpstreamBlock.SourceEntityHandle = sourceEntityHandle;
	                    upstreamBlock = LastCustomUpstreamBlock;
	                }

	                // Only check the other cells for valid blocks if enabled
					if (!Common.BlockUtility.IsBlockDrawable(upstreamBlock, verbose: true))
	                {
		                string message = "DrawPattern: User has not defined a valid upstream block.";
		                System.Windows.MessageBox.Show(message, "Upstream Block Error", MessageBoxButton.OK, MessageBoxImage.Error);
		                LoggerUtility.Log(message);
						return;
					}
                }
                if (DownstreamCellEnableState)
                {
                    if (BlockType.IsDownstreamStandard)
                    {
						LastDownstreamBlock.Offset = Properties.Settings.Default.userDownstreamOffset.ToString();
						LastDownstreamBlock.Spacing = Properties.Settings.Default.userDownstreamSpacing.ToString();
						LastDownstreamBlock.Position = "Downstream";
                        LastDownstreamBlock.GroupNameForXData = groupNumber;
						LastDownstreamBlock.AlignmentForXData = Common.BlockUtility.AlignmentNameFromUI;
                        LastDownstreamBlock.UseAlignment = hasAlignment;
                        LastDownstreamBlock.SourceEntityHandle = sourceEntityHandle;
						LastDownstreamBlock.Field = DownstreamBlockFieldValue;
						downstreamBlock = LastDownstreamBlock;
                    }
                    else
                    {
						CustomDownstreamBlockForPlacement(LastCustomDownstreamBlock);
						LastCustomDownstreamBlock.GroupNameForXData = groupNumber;
                        LastCustomDownstreamBlock.UseAlignment = hasAlignment;
                        LastCustomDownstreamBlock.SourceEntityHandle = sourceEntityHandle;
                        downstreamBlock = LastCustomDownstreamBlock;
                    }
                    //Only check the other cells for valid blocks if enabled
                    if (!Common.BlockUtility.IsBlockDrawable(downstreamBlock, verbose: true))
                    {
						string message = "DrawPattern: User has not defined a valid downstream block.";
						System.Windows.MessageBox.Show(message, "Downstream Block Error", MessageBoxButton.OK, MessageBoxImage.Error);
						LoggerUtility.Log(message);
						return;
					}
                }

                // The context carries the curve, the three blocks (null for disabled sides), the
                // begin, end and side points, the enable flags and each block's drawability.
                // Draw.Execute performs the placement.
                PlaceBlockGroupCore.Drawing.DrawContext patternContext = new PlaceBlockGroupCore.Drawing.DrawContext()
                {// Build Draw Context and execute command

                    // Curve Entity
                    CurveEntity = curveEntity1,
                    
                    // Update the blocks in the draw context
	                UpstreamBlock = upstreamBlock,
                    CenterBlock = centerBlock,
                    DownstreamBlock = downstreamBlock,
                    
                    // Pass the start and end points to the pattern context
                    BeginPoint = startPoint, 
                    EndPoint = endPoint, 
                    
                    // Point to identify which side of the curve to draw on.
                    SideOfCurveSelectedPoint = sidePoint, 
                    
                    UpstreamStateEnabled = UpstreamCellEnableState,
                    DownstreamStateEnabled = DownstreamCellEnableState,
                    IsCenterDrawable = Common.BlockUtility.IsBlockDrawable(centerBlock, verbose: true),
                    IsUpstreamDrawable = Common.BlockUtility.IsBlockDrawable(upstreamBlock, verbose: true),
                    IsDownstreamDrawable = Common.BlockUtility.IsBlockDrawable(downstreamBlock, verbose: true)
                };
				
				PlaceBlockGroupCore.Drawing.Draw patternDraw = new PlaceBlockGroupCore.Drawing.Draw(patternContext);
                patternDraw.Execute();
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("Exception - DrawPattern: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Only allows, negative sign, decimal, and numbers in the TextBox.
        /// </summary>
        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // Marks the input handled, which stops it, when the typed text has any character other
            // than a digit, '.' or '-'. Typing 7 or - is accepted; typing a is not.
            e.Handled = Regex.IsMatch(e.Text, "[^0-9.-]+");
		}
        private void DropDownCenterCell_LostFocus(object sender, RoutedEventArgs e)
        {
            // Ignores focus changes raised while the form is being filled.
            if (isUpdatingUi) { return; }

            try
            {
                ComboBox lastCenterCell = (ComboBox)sender;
                // An empty combo is still initialising. Blank text clears only the preview and
                // leaves LastCenterBlock as it was.
                if (lastCenterCell.Items.Count == 0) { return; }  // Initializing empty combobox  
                if (string.IsNullOrWhiteSpace(lastCenterCell.Text))
                {
                    CenterImageSource = null;
                    return;
                }
                // The selected item is loaded with fillCombo false, so the combo's own list is
                // left alone. The loader ignores a null selection, and a failed cast is caught and
                // logged.
                CenterBlockLoader(centerBlock: (Common.Block)lastCenterCell.SelectedItem, fillCombo: false, isFromPIWindow: false, isEdit: false, pat: null);
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Upstream version of the center combo handler.
        /// </summary>
        private void DropDownUpstreamCell_LostFocus(object sender, RoutedEventArgs e)
        {
            if (isUpdatingUi) { return; }

            try
            {
                ComboBox lastDownUpCell = (ComboBox)sender;
                if (lastDownUpCell.Items.Count == 0) { return; }  // Initializing empty combobox
                if (string.IsNullOrWhiteSpace(lastDownUpCell.Text))
                {
                    UpstreamImageSource = null;
                    return;
                }
                UpstreamBlockLoader(upstreamBlock: (Common.Block)lastDownUpCell.SelectedItem, fillCombo: false, isFromPIWindow: false, isEdit: false, pat: null);
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("Exception - DropDownUpstreamCell_LostFocus: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Downstream version of the center combo handler.
        /// </summary>
        private void DropDownDownstreamCell_LostFocus(object sender, RoutedEventArgs e)
        {
            if (isUpdatingUi) { return; }

            try
            {
                ComboBox lastDownstreamCell = (ComboBox)sender;
                if (lastDownstreamCell.Items.Count == 0) { return; }  // Initializing empty combobox
                if (string.IsNullOrWhiteSpace(lastDownstreamCell.Text))
                {
                    DownstreamImageSource = null;
                    return;
                }

                DownstreamBlockLoader(downstreamBlock: (Common.Block)lastDownstreamCell.SelectedItem, fillCombo: false, isFromPIWindow: false, isEdit: false, pat: null);
            }
            catch (System.Exception ex)
            {
                LoggerUtility.Log("Exception - DropDownDownstreamCell_LostFocus: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Ignored while the form is being filled or while the upstream side is disabled.
        /// </summary>
        private void TextBoxUpstreamField_LostFocus(object sender, RoutedEventArgs e)
        {
            if (isUpdatingUi || LastUpstreamBlock is null) { return; }
            if (!UpstreamCellEnableState) { return; }

            TextBox tb = sender as TextBox;
            // Pushes the text box value into the setting first, so the block takes the text just
            // typed rather than the last value the binding stored.
            tb?.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
            LastUpstreamBlock.Field = UpstreamBlockFieldValue;

            // Here the preview always includes the field, whatever the attribute check said
            // earlier.
            UpstreamImageSource = BuildPreviews.BuildPreview(block: LastUpstreamBlock, includeField: true);
        }
        /// <summary>
        /// Center field handler. The center has no enable flag, so only the update guard and a null
        /// block stop it.
        /// </summary>
        private void TextBoxCenterField_LostFocus(object sender, RoutedEventArgs e)
        {
            if (isUpdatingUi || LastCenterBlock is null) { return; }

            TextBox tb = sender as TextBox;
            tb?.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
            LastCenterBlock.Field = CenterBlockFieldValue;

            CenterImageSource = BuildPreviews.BuildPreview(block: LastCenterBlock, includeField: true);
        }
        /// <summary>
        /// Downstream field handler, with the same enable check as upstream.
        /// </summary>
        private void TextBoxDownstreamField_LostFocus(object sender, RoutedEventArgs e)
        {
            if (isUpdatingUi || LastDownstreamBlock is null) { return; }
            if (!DownstreamCellEnableState) { return; }

            TextBox tb = sender as TextBox;
            tb?.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
            LastDownstreamBlock.Field = DownstreamBlockFieldValue;

            DownstreamImageSource = BuildPreviews.BuildPreview(block: LastDownstreamBlock, includeField: true);
        }
        /// <summary>
        /// Custom upstream field handler, with the same source push before copying the text.
        /// </summary>
        private void CustomUpstreamField_LostFocus(object sender, RoutedEventArgs e)
        {
            if (isUpdatingUi || LastCustomUpstreamBlock is null) { return; }
            if (!UpstreamCellEnableState) { return; }

            TextBox tb = sender as TextBox;
            tb?.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
            LastCustomUpstreamBlock.Field = CustomUpstreamBlockFieldValue;

            UpstreamImageSource = BuildPreviews.BuildPreview(block:LastCustomUpstreamBlock, includeField: true);
        }

		/// <summary>
		/// Custom center field handler; there is no enable check because the center has none.
		/// </summary>
		private void CustomCenterField_LostFocus(object sender, RoutedEventArgs e)
        {
            if (isUpdatingUi || LastCustomCenterBlock is null) { return; }

            TextBox tb = sender as TextBox;
            tb?.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
            LastCustomCenterBlock.Field = CustomCenterBlockFieldValue;

            CenterImageSource = BuildPreviews.BuildPreview(block: LastCustomCenterBlock, includeField: true);
        }
		
		/// <summary>
		/// Custom downstream field handler.
		/// </summary>
		private void CustomDownstreamField_LostFocus(object sender, RoutedEventArgs e)
        {
            if (isUpdatingUi || LastCustomDownstreamBlock is null) { return; }
            if (!DownstreamCellEnableState) { return; }

            TextBox tb = sender as TextBox;
            tb?.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
            LastCustomDownstreamBlock.Field = CustomDownstreamBlockFieldValue;

            DownstreamImageSource = BuildPreviews.BuildPreview(block: LastCustomDownstreamBlock, includeField: true);
        }
		/// <summary>
        /// Gets the point from the curve closest to the user selected point.
        /// Uses the provided curve and uses that to get the point on the nearest curve. Return the selected point location in
        /// station and equation or formatted curve point (X,Y,Z).
        /// </summary>
        /// <param name="selectedPoint">The selected point on the provided curve.</param>
        /// <param name="formattedPoint">The station of the selected point when the alignment is enabled; otherwise the point formatted as X,Y,Z.</param>
        private bool GetSelectedPointFromCurve(out Autodesk.AutoCAD.Geometry.Point3d selectedPoint, out string formattedPoint, Curve curve)
        {
            // Returns false only for a null curve, with the outputs left at default and empty.
            selectedPoint = default(Autodesk.AutoCAD.Geometry.Point3d);
            formattedPoint = string.Empty;

            
            if (curve == null) { return false; }  // No entity found
            
            // Get the selected point from the curve
            selectedPoint = CurveUtility.ReadPointFromCurve(curve);
            // With alignments on, the point is shown as a station computed from its distance along
            // selAlignment, so selAlignment must be set. Otherwise it is shown as X,Y,Z by
            // CurveUtility.FormatCurvePoint.
            if (PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment) 
			{
				// If the alignment is enabled, get the station and equation from the selected point
                formattedPoint = Common.AlignmentUtility.FormatStationPoint(selAlignment, selAlignment.GetDistAtPoint(selectedPoint));
			}
			else
			{
				// If the alignment is not displayed, get the selected point on the arbitrary nearest curve
				formattedPoint = CurveUtility.FormatCurvePoint(selectedPoint);
			}
            return true;
        }
     
        /// <summary>
        /// Sets the begin point based on user input.
        /// </summary>
        private void BeginPointC3D_LostFocus(object sender, RoutedEventArgs e)
        {
			// Event Suppression
            if (isUpdatingUi) { return; }

			// Guard - Nothing to do if using selected entity and not alignment
			if (!PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment) { return; }

			// Station entry needs a selected alignment; without one the user is told and nothing
			// changes.
			if (selAlignment == null) { Active.InfoMessage("Alignment not found. Unable to change point. Select an alignment and try again."); return; }
			
            TextBox? beginTextBox = sender as TextBox;
			if (beginTextBox == null) { return; }
			try
            {
                // Get begin point station
                string userStation = beginTextBox.Text?.Trim() ?? string.Empty;                
                // Stations go through Common.AlignmentUtility.ParseStation. An unreadable one
                // restores the last saved text and leaves the Tag alone. A parsed station becomes
                // a distance by subtracting StartingStation, because GetPointAtDist measures from
                // the alignment start: station 1250 on an alignment starting at 1000 gives the
                // point 250 units along.
                if (!Common.AlignmentUtility.ParseStation(userStation, out double parsedStation))
                {
					Active.InfoMessage("Invalid begin station format: " + userStation + ". Use station format 00+00.00.");
					beginTextBox.Text = PlaceBlockGroupCore.Properties.Settings.Default.userBeginPoint;
					return;
				}	
                // Store begin point from station
                BeginPointC3D.Tag = selAlignment.GetPointAtDist(parsedStation - selAlignment.StartingStation);
                // Rewrites the saved begin text in the formatted station form.
                PlaceBlockGroupCore.Properties.Settings.Default.userBeginPoint = Common.AlignmentUtility.FormatStationPoint(selAlignment, parsedStation);
			}
            catch (System.Exception ex)
            {
                LoggerUtility.Log("Exception - BeginPointC3D_LostFocus: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Sets the end station range and store the associated point in the Tag.
        /// </summary>
        private void EndPointC3D_LostFocus(object sender, RoutedEventArgs e)
        {
			// Event Suppression
            if (isUpdatingUi) { return; }

			// Guard - Nothing to do if using selected entity and not alignment
			if (!PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment) { return; }

			// End station handler, following the same rules as the begin handler.
			if (selAlignment == null) { Active.InfoMessage("Alignment not found. Unable to change point. Select an alignment and try again."); return; }
			

            TextBox? endTextBox = sender as TextBox;
			if (endTextBox == null) { return; }
            try
            {	// Get end point station
				string userStation = endTextBox.Text?.Trim() ?? string.Empty;
                // Same parsing, revert and distance conversion as for the begin station.
                if (!Common.AlignmentUtility.ParseStation(userStation, out double parsedStation))
				{
					Active.InfoMessage("Invalid end station format: " + userStation + ". Use station format 00+00.00.");
					endTextBox.Text = PlaceBlockGroupCore.Properties.Settings.Default.userEndPoint;
					return;
				}
                // Store end point from station
				EndPointC3D.Tag = selAlignment.GetPointAtDist(parsedStation - selAlignment.StartingStation);
                PlaceBlockGroupCore.Properties.Settings.Default.userEndPoint = Common.AlignmentUtility.FormatStationPoint(selAlignment, parsedStation);                
			}
            catch (System.Exception ex)
            {
                LoggerUtility.Log("Exception - EndPointC3D_LostFocus: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }
        }
		/// <summary>
		/// In alignment mode the point is read from selAlignment.BaseCurve, which needs a selected
		/// alignment. Otherwise it is read from curveEntity1, and with no curve nothing changes.
		/// </summary>
		private void ButtonSelectBeginPointDWG_Click(object sender, RoutedEventArgs e)
        {
			if (PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment)
			{
                if (GetSelectedPointFromCurve(out Autodesk.AutoCAD.Geometry.Point3d selectedPoint, out string formattedPoint, selAlignment.BaseCurve))
				{
					BeginPointC3D.Tag = selectedPoint;
					PlaceBlockGroupCore.Properties.Settings.Default.userBeginPoint = formattedPoint;
				}
			}
			else // No Alignment - use entity curve
			{
                if (GetSelectedPointFromCurve(out Autodesk.AutoCAD.Geometry.Point3d selectedPoint, out string formattedPoint, curveEntity1))
				{
					BeginPointC3D.Tag = selectedPoint;
					PlaceBlockGroupCore.Properties.Settings.Default.userBeginPoint = formattedPoint;
				}
			}
		}
		/// <summary>
		/// End point version of the pick handler.
		/// </summary>
		private void ButtonSelectEndPointDWG_Click(object sender, RoutedEventArgs e)
        {
			if (PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment)
			{
                if (GetSelectedPointFromCurve(out Autodesk.AutoCAD.Geometry.Point3d selectedPoint, out string formattedPoint, selAlignment.BaseCurve))
				{
					EndPointC3D.Tag = selectedPoint;
					PlaceBlockGroupCore.Properties.Settings.Default.userEndPoint = formattedPoint;
				}
			}
			else // No Alignment - use entity curve
			{
                if (GetSelectedPointFromCurve(out Autodesk.AutoCAD.Geometry.Point3d selectedPoint, out string formattedPoint, curveEntity1))
				{
					EndPointC3D.Tag = selectedPoint;
					PlaceBlockGroupCore.Properties.Settings.Default.userEndPoint = formattedPoint;
				}
			}
		}
		/// <summary>
        /// Clean up the modeless form when closed and set everything back to nominal.
        /// </summary>
        private void CleanUpCurveEntity()
        {
			// Clears the element and begin/end text settings and releases the curve. The begin and
			// end Tags are not changed here.
			PlaceBlockGroupCore.Properties.Settings.Default.userElementId = string.Empty;
			PlaceBlockGroupCore.Properties.Settings.Default.userBeginPoint = string.Empty;
			PlaceBlockGroupCore.Properties.Settings.Default.userEndPoint = string.Empty;
            // The curve is unhighlighted before it is disposed, and the field is set to null so
            // later null checks see no selection.
            if (curveEntity1 != null) { curveEntity1.Unhighlight(); curveEntity1.Dispose(); curveEntity1 = null; } // No SubEntity used
		}
		private void ButtonSelectEntityDWG_Click(object sender, RoutedEventArgs e)
        {
            // Releases the previous curve before prompting, so cancelling leaves no curve
            // selected.
            CleanUpCurveEntity();

			Curve? selectedCurve = null;
			string selectedHandle = string.Empty; // Handle of the selected entity
			CurveUtility.PromptUserForCurve(ref selectedCurve, ref selectedHandle);
			if (selectedCurve == null) { return; } // User Cancelled
			curveEntity1 = selectedCurve;

			string sourceEntityHandle = curveEntity1?.Handle.ToString() ?? String.Empty;
            // Shows the type name and the handle; for example, a polyline with handle 1F4 appears
            // as Polyline: [1F4].
            PlaceBlockGroupCore.Properties.Settings.Default.userElementId = GetSelectedEntityDisplayName(curveEntity1) + ": " + "[" + sourceEntityHandle + "]";
            lastSelectedCurve = curveEntity1;
			
			// Sets selection required properties
            BeginPointC3D.Tag = curveEntity1.StartPoint;
            EndPointC3D.Tag = curveEntity1.EndPoint;
			
			PlaceBlockGroupCore.Properties.Settings.Default.userBeginPoint = CurveUtility.FormatCurvePoint(curveEntity1.StartPoint);
			PlaceBlockGroupCore.Properties.Settings.Default.userEndPoint = CurveUtility.FormatCurvePoint(curveEntity1.EndPoint);
		}
		/// <summary>
		/// Returns the human-readable name of a curve entity based on its type.
		/// </summary>
		/// <param name="curve">The curve entity whose type is to be determined.</param>
		/// <returns>
		/// A string representing the entity type, such as "Line", "Polyline", "Arc", etc.
		/// Returns an empty string if the curve is null.
		/// </returns>
		private static string GetSelectedEntityDisplayName(Curve curve)
        {
            // A null curve gives an empty string. The listed types map to fixed labels, and any
            // other curve type shows its runtime class name.
            if (curve == null) {return string.Empty; }

            return curve switch
            {
                Line               => "Line",
                Polyline           => "Polyline",
                Polyline2d         => "2D Polyline",
                Polyline3d         => "3D Polyline",
                Arc                => "Arc",
                Circle             => "Circle",
                Ellipse            => "Ellipse",
                Spline             => "Spline",

                _ => curve?.GetType().Name ?? string.Empty
            };
        }		
        /// <summary>
        /// Opens the log file.
        /// </summary>
        private void BtnBrowseFolder_Click(object sender, RoutedEventArgs e)
        {
            UIUtility.OpenLoggerFile(LogFilePath);
        }
		private void OnAlignmentSelected()
        {
			// A null selAlignment is logged and nothing else changes. Otherwise the alignment's
			// base curve becomes the drawing path, the Tags take its ends, and the text shows its
			// starting and ending stations, so the default range is the whole alignment.
			if (selAlignment == null) 
			{
				LoggerUtility.Log("OnAlignmentSelected: selAlignment is null. Try to reselect the alignment.");
				return;
			}
			curveEntity1 = selAlignment.BaseCurve;
            BeginPointC3D.Tag = curveEntity1.StartPoint;
            EndPointC3D.Tag = curveEntity1.EndPoint;
			PlaceBlockGroupCore.Properties.Settings.Default.userBeginPoint = Common.AlignmentUtility.FormatStationPoint(selAlignment, selAlignment.StartingStation);
			PlaceBlockGroupCore.Properties.Settings.Default.userEndPoint = Common.AlignmentUtility.FormatStationPoint(selAlignment, selAlignment.EndingStation);
		}
        
        private bool TryUpdateAlignment()
        {
            // Matches the saved name after trimming both sides, with a case-sensitive comparison.
            // True means an alignment was found even when alignments are off; the path and the
            // highlight change only when they are on.
            selAlignment = Alignments.FirstOrDefault(x => x.Name.Trim().Equals(PlaceBlockGroupCore.Properties.Settings.Default.userSelectedAlignment.Trim()));
            if (selAlignment != null)
            {
                if (PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment)
                {
                    OnAlignmentSelected();
					Common.AlignmentUtility.SetAlignmentHighlight(selAlignment, true);
                }
                return true;
            }
            else { return false; }
        }
		/// <summary>
		/// Raised around programmatic changes to the alignment list or the saved name, so that
		/// AlignmentCombo_SelectionChanged returns early.
		/// </summary>
		private bool isRefresh = false;
        private void AlignmentCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
			// Alignments removed from the selection lose their highlight. The first added one
			// becomes selAlignment and its name is saved.
			if (isUpdatingUi || isRefresh) return;  // Block early callbacks
            foreach (Autodesk.Civil.DatabaseServices.Alignment alignment in e.RemovedItems.OfType<Autodesk.Civil.DatabaseServices.Alignment>())
            {
				Common.AlignmentUtility.SetAlignmentHighlight(alignment, false);
            }
            Autodesk.Civil.DatabaseServices.Alignment addedItem = e.AddedItems.OfType<Autodesk.Civil.DatabaseServices.Alignment>().FirstOrDefault();
			if (addedItem == null)
			{
				LoggerUtility.Log("AlignmentCombo_SelectionChanged: Alignment is null. Unable to retreive alignment = " + PlaceBlockGroupCore.Properties.Settings.Default.userSelectedAlignment);
				return;
			}
			selAlignment = addedItem;
			PlaceBlockGroupCore.Properties.Settings.Default.userSelectedAlignment = selAlignment.Name;
			// With alignments on, the new alignment also becomes the path and is highlighted.
			if (PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment)
			{
				OnAlignmentSelected();
                Common.AlignmentUtility.SetAlignmentHighlight(selAlignment, true);
			}
		}
		 private void ImageRefresh_MouseDown(object sender, MouseButtonEventArgs e)
        {
			// isRefresh stays raised while the list is refilled in place and the saved alignment
			// is selected again, then it is lowered. The drawing path is not changed here.
			isRefresh = true;
			Common.AlignmentUtility.SetAlignmentHighlight(selAlignment, false);
            Common.AlignmentUtility.SetAlignmentNames(Alignments);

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
        private void ImageAlignment_MouseDown(object sender, MouseButtonEventArgs e)
        {
			// Unhighlights the current alignment before prompting; on cancel it stays
			// unhighlighted.
			Common.AlignmentUtility.SetAlignmentHighlight(selAlignment, false);
            if (!Common.AlignmentUtility.PromptUserForAlignment(out Autodesk.Civil.DatabaseServices.Alignment? newAlignment)) { return; }  //  User cancelled            
            if (!Alignments.Contains(newAlignment)) 
			{
                Alignments.Add(newAlignment);
            }
			selAlignment = newAlignment;
			// The flag is raised only for the write of the saved name, so any SelectionChanged
			// raised by that write returns early. With alignments on, the picked alignment becomes
			// the path, without a highlight.
			isRefresh = true;
			PlaceBlockGroupCore.Properties.Settings.Default.userSelectedAlignment = selAlignment.Name;
			isRefresh = false;
			if (PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment)
			{
				OnAlignmentSelected();
			}
        }

        /// <summary>
        /// When Use Alignment is enabled, there is an alignment combo box to support. The alignment is used to calculate
        /// the start and end points of the pattern and display stations. When Use Alignment is disabled, the alignment combo box
        /// is just as a potential silo location for a pattern extract and XData identification. 
        /// </summary>
        private void CheckBoxUseAlignmentC3D_Click(object sender, RoutedEventArgs e)
        {
            // Always drops the current curve and the alignment highlight. When alignments are now
            // on, the saved alignment becomes the path; when they are off, the user must pick an
            // entity before drawing.
            CleanUpCurveEntity();
            Common.AlignmentUtility.SetAlignmentHighlight(selAlignment, false);
            if (PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment)
            {
                if (TryUpdateAlignment()) { return; }
                Active.InfoMessage("Alignment enabled, but unable to retreive alignment. Select a new alignment and try again.");
                LoggerUtility.Log("Alignment enabled, but unable to set the alignment. Promting user to change.");
            }
        }
		private void CustomCenterBlockName_LostFocus(object sender, RoutedEventArgs e)
		{	
			// Event suppresion
			if (isUpdatingUi || !IsLastCustomCenterBlockValid) { return; }
			// Renaming needs a current custom block with a name, because the new name is looked up
			// in that block's library.
			TextBox? blockNameTextBox = sender as TextBox;
			if (blockNameTextBox == null) { return; }
			
			string userBlockName = blockNameTextBox.Text?.Trim() ?? string.Empty;
			
			// A name that is not in the current library puts the saved name back in the text box.
			if (!LastCustomCenterBlock.CurrentLibraryContainsBlockName(userBlockName))
			{
				Active.InfoMessage("Current Block DWG " + LastCustomCenterBlock.LibraryFilePath +  " does not contain " + userBlockName);
				blockNameTextBox.Text = PlaceBlockGroupCore.Properties.Settings.Default.userCustomCenterCellName;
				return;
			}
			// Builds a new block from the current one under the new name; a null result also
			// reverts the text.
			Common.Block? newBlock = LastCustomCenterBlock.BuildNewCustomBlockFromBlock(userBlockName);
			if (newBlock == null)
			{
				Active.InfoMessage("An unexpected error occurred building " + userBlockName + ". Select a new block. Contact support if problem continues.");
				blockNameTextBox.Text = PlaceBlockGroupCore.Properties.Settings.Default.userCustomCenterCellName;
				return;
			}
			// The saved cell name is written last, so until a rename succeeds, any revert uses the
			// previous name.
			LastCustomCenterBlock = newBlock;
			HasCustomCenterField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomCenterBlock.Name, LastCustomCenterBlock.LibraryFilePath);
			CenterImageSource = BuildPreviews.BuildPreview(block: LastCustomCenterBlock, includeField: isCustomCenterFieldVisible);
			PlaceBlockGroupCore.Properties.Settings.Default.userCustomCenterCellName = userBlockName;
		}
		private void CellNameUpstreamTextBox_LostFocus(object sender, RoutedEventArgs e)
		{
			// Upstream rename follows the same steps as the center rename.
			if (isUpdatingUi || !IsLastCustomUpstreamBlockValid) { return; }

			TextBox? blockNameTextBox = sender as TextBox;
			if (blockNameTextBox == null) { return; }

			string userBlockName = blockNameTextBox.Text?.Trim() ?? string.Empty;

			if (!LastCustomUpstreamBlock.CurrentLibraryContainsBlockName(userBlockName))
			{
				Active.InfoMessage("Current Block DWG " + LastCustomUpstreamBlock.LibraryFilePath + " does not contain " + userBlockName);
				blockNameTextBox.Text = PlaceBlockGroupCore.Properties.Settings.Default.userCustomUpstreamCellName;
				return;
			}

			Common.Block? newBlock = LastCustomUpstreamBlock.BuildNewCustomBlockFromBlock(userBlockName);
			if (newBlock == null)
			{
				Active.InfoMessage("An unexpected error occurred building " + userBlockName + ". Select a new block. Contact support if problem continues.");
				blockNameTextBox.Text = PlaceBlockGroupCore.Properties.Settings.Default.userCustomUpstreamCellName;
				return;
			}

			LastCustomUpstreamBlock = newBlock;
			HasCustomUpstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomUpstreamBlock.Name, LastCustomUpstreamBlock.LibraryFilePath);
			UpstreamImageSource = BuildPreviews.BuildPreview(block: LastCustomUpstreamBlock, includeField: isCustomUpstreamFieldVisible);
			PlaceBlockGroupCore.Properties.Settings.Default.userCustomUpstreamCellName = userBlockName;
		}
		
		/// <summary>
		/// Downstream rename follows the same steps as the center rename.
		/// </summary>
		private void CellNameDownstreamTextBox_LostFocus(object sender, RoutedEventArgs e)
		{
			if (isUpdatingUi || !IsLastCustomDownstreamBlockValid) { return; }

			TextBox? blockNameTextBox = sender as TextBox;
			if (blockNameTextBox == null) { return; }

			string userBlockName = blockNameTextBox.Text?.Trim() ?? string.Empty;

			if (!LastCustomDownstreamBlock.CurrentLibraryContainsBlockName(userBlockName))
			{
				Active.InfoMessage("Current Block DWG " + LastCustomDownstreamBlock.LibraryFilePath + " does not contain " + userBlockName);
				blockNameTextBox.Text = PlaceBlockGroupCore.Properties.Settings.Default.userCustomDownstreamCellName;
				return;
			}

			Common.Block? newBlock = LastCustomDownstreamBlock.BuildNewCustomBlockFromBlock(userBlockName);
			if (newBlock == null)
			{
				Active.InfoMessage("An unexpected error occurred building " + userBlockName + ". Select a new block. Contact support if problem continues.");
				blockNameTextBox.Text = PlaceBlockGroupCore.Properties.Settings.Default.userCustomDownstreamCellName;
				return;
			}

			LastCustomDownstreamBlock = newBlock;
			HasCustomDownstreamField = Common.BlockUtility.HasAttributeReferencesByBlockName(LastCustomDownstreamBlock.Name, LastCustomDownstreamBlock.LibraryFilePath);
			DownstreamImageSource = BuildPreviews.BuildPreview(block: LastCustomDownstreamBlock, includeField: isCustomDownstreamFieldVisible);
			PlaceBlockGroupCore.Properties.Settings.Default.userCustomDownstreamCellName = userBlockName;
		}
		/// <summary>
		/// Get the one subject for editing
		/// </summary>
		private bool TryGetSingleSelectedBlockForEdit(out ObjectId blockId)
		{
			// Prefers the current implied selection: the first block reference found in it is
			// used, and the selection is narrowed to that one. With none found, the selection is
			// cleared and the user picks one block reference; a cancel returns false with a
			// message.
			blockId = ObjectId.Null;

			PromptSelectionResult selectResult = Active.Editor.SelectImplied();
			if (selectResult.Status == PromptStatus.OK && selectResult.Value != null && selectResult.Value.Count > 0)
			{
				// This transaction only reads objects to test their type.
				using (Transaction transaction = Active.Database.TransactionManager.StartTransaction())
				{
					foreach (ObjectId selectedId in selectResult.Value.GetObjectIds())
					{
						if (transaction.GetObject(selectedId, OpenMode.ForRead) is BlockReference)
						{
							blockId = selectedId;
							break;
						}
					}
					transaction.Commit();
				}
				// If a block was found, return accordingly
				if (!blockId.IsNull)
				{
					Active.Editor.SetImpliedSelection(new ObjectId[] { blockId }); // Enforce single selection
					return true;
				}
			}
			// Drop any selection before asking to select just one block
			Active.Editor.SetImpliedSelection(Array.Empty<ObjectId>());

			PromptEntityOptions options = new PromptEntityOptions("\nSelect one block to edit: ");
			options.SetRejectMessage("\nSelected object must be a block.");
			// Exact match true limits the pick to BlockReference itself, rejecting derived
			// classes.
			options.AddAllowedClass(typeof(BlockReference), true);

			PromptEntityResult blockSelectResult = Active.Editor.GetEntity(options);
			if (blockSelectResult.Status != PromptStatus.OK)
			{
				Active.InfoMessage("No block selected. Edit canceled.");
				return false;
			}

			blockId = blockSelectResult.ObjectId;

			Active.Editor.SetImpliedSelection(new ObjectId[] { blockId }); // Show selected block after edit
			return true;
		}
		/// <summary>
        /// Loads the UI from the selected block based on pattern blocks
        /// </summary>
        private void editBtn_Click(object sender, RoutedEventArgs e)
        {			
			// HasMatch is cleared first, so a failed or cancelled edit leaves no stale match.
			ObjectId selectedBlockId = ObjectId.Null;
			HasMatch = false;
			try
			{
				if (!TryGetSingleSelectedBlockForEdit(out selectedBlockId)) { return; }
				
				// Note the insertion point, used if the alignment is used. Associated alignment is overwritten in UI.
				hasUpdatePoint = false;
				// A block without an insertion point leaves hasUpdatePoint false, so the later
				// update prompts for the side.
				if (Common.BlockUtility.GetInsertionPoint(selectedBlockId, out Point3d selectedInsertionPoint)) { hasUpdatePoint = true; updatePoint = selectedInsertionPoint; }

				Dictionary<string, string> xdata = Common.BlockUtility.GetXData(selectedBlockId);
				// A missing GroupNumber entry gives an empty number, which updateBtn_Click
				// refuses.
				string matchedGroupNumber = xdata.TryGetValue("GroupNumber", out string value) ? value : string.Empty;
				this.matchedGroupNumber = matchedGroupNumber;

				// Get blocks by group number
				List<Common.Block> blocksConsideredInPattern = Common.BlockUtility.FindAllBlocksInDrawing(matchedGroupNumber);

				// Track blocks found in group
				bool hasCenter = false;
				bool hasUpstream = false;
				bool hasDownstream = false;

				// Loop through the collection and stop when the Center, Upstream and Downstream blocks are found
				foreach (var block in blocksConsideredInPattern)
				{
					// Only the first block for each position is loaded, and the standard and
					// custom kinds share one flag per position, so a group yields at most one
					// center, one upstream and one downstream block; the loop stops once all three
					// are found. Loaders run with isEdit true and read offsets back from the
					// blocks. A side with no block in the group keeps its earlier enable state and
					// slot.
					if      (block.IsCenter && !hasCenter)             { CenterBlockLoader(centerBlock: block, fillCombo: true, isFromPIWindow: false, isEdit: true, pat: null);        if (block != null) hasCenter = true; }
					else if (block.IsUpstream && !hasUpstream)         { UpstreamBlockLoader(upstreamBlock: block, fillCombo: true, isFromPIWindow: false, isEdit: true, pat: null);    if (block != null) hasUpstream = true; }
					else if (block.IsDownstream && !hasDownstream)     { DownstreamBlockLoader(downstreamBlock: block, fillCombo: true, isFromPIWindow: false, isEdit: true, pat: null);  if (block != null)  hasDownstream = true; }
					else if (block.IsCustomCenter && !hasCenter)       { CustomCenterBlockLoader(centerBlock: block, isEdit: true, pat: null);                                           if (block != null) hasCenter = true; }
					else if (block.IsCustomUpstream && !hasUpstream)   { CustomUpstreamBlockLoader(upstreamBlock: block, isEdit: true, pat: null);                                       if (block != null) hasUpstream = true; }
					else if (block.IsCustomDownstream && !hasDownstream) { CustomDownstreamBlockLoader(downstreamBlock: block, isEdit: true, pat: null);                                     if (block != null) hasDownstream = true; }
					if (hasCenter && hasUpstream && hasDownstream) { break; }
				}
				// Rebuilds visibility and lists from the enable states the loaders just set.
				UpdateVisibilityAndState();
				HasMatch = true;
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("");
				LoggerUtility.LogEx(ex);
			}
		}
		
		/// <summary>
		/// Removes one id from the implied selection and applies the rest again. A null id or an
		/// empty selection leaves everything as it is.
		/// </summary>
		private static void RemoveFromAutoCadSelection(ObjectId objectIdToRemove)
        {
            if (objectIdToRemove.IsNull) { return; }

            // Get the current implied selection
            var selectResult = Active.Editor.SelectImplied();
            if (selectResult.Status != PromptStatus.OK || selectResult.Value == null || selectResult.Value.Count == 0)
                return;

            // Remove the one we want to be ignored
            ObjectId[] newSelection = selectResult.Value.GetObjectIds()
                .Where(id => id != objectIdToRemove)
                .ToArray();

            // Reapply the modified selection set
            Active.Editor.SetImpliedSelection(newSelection);

            // Optionally force refresh
            Active.Editor.UpdateScreen();
        }
		/// <summary>
		/// Gets all entities carrying the EMX extended data in the drawing and filters them by group number.
		/// Returns true if at least one entity is found, false if none are found.
		/// </summary>
		/// <param name="groupNumber">The group number to match against the GroupNumber= XData value.</param>
		public bool GetEntityListByGroupNumber(string groupNumber, out List<Entity> entityList)
		{
			// The out list is created first, so callers get an empty list on every failure path.
			entityList = new List<Entity>();
			try
			{
		
				// Guard clauses
				string normalizedGroupNumber = (groupNumber ?? string.Empty).Trim();
				// A blank or null group number returns false without touching the drawing.
				if (string.IsNullOrWhiteSpace(normalizedGroupNumber)) { return false; }

				// Now safe to open + modify
				using (Active.Document.LockDocument())
				using (Transaction transaction = Active.Database.TransactionManager.StartTransaction())
				{
					// Traverse model space blocks for entities with XData
					SelectionFilter filter = new SelectionFilter(new TypedValue[]
					{
							new TypedValue((int)DxfCode.ExtendedDataRegAppName, Common.BlockUtility.PeltelinEMX)
					});
					// Select all entities with EMX group XData
					PromptSelectionResult selectionResult = Active.Editor.SelectAll(filter);
					// SelectAll returns only entities carrying XData under the registered
					// application name from Common.BlockUtility; each one is then checked for the
					// group number.
					if (selectionResult.Status == PromptStatus.OK && selectionResult.Value != null && selectionResult.Value.Count > 0)
					{	// If any compare the grup number to the xdata group value
						foreach (ObjectId id in selectionResult.Value.GetObjectIds())
						{
							// Opened for write so the returned entities can be erased.
							// updateBtn_Click calls this inside its own transaction and erases
							// them there.
							Entity entity = transaction.GetObject(id, OpenMode.ForWrite) as Entity;
							if (entity == null) { continue; }
							
	                        ResultBuffer rb = entity.GetXDataForApplication(Common.BlockUtility.PeltelinEMX);
							if (rb == null) { continue; }
							
							// Scans the ASCII strings in order. A blank Position= entry is logged
							// and stops the scan, so that entity is added only if its GroupNumber
							// entry came first. A GroupNumber= value is trimmed and compared
							// without case, so GroupNumber= g1a2b3c4 matches G1A2B3C4, and a match
							// adds the entity once and stops the scan.
							ResultBufferEnumerator rbe = rb.GetEnumerator();
							while (rbe.MoveNext())
							{
								TypedValue tv = rbe.Current;
								if (tv.TypeCode == (int)DxfCode.ExtendedDataAsciiString && tv.Value is string xDataValue)
								{
									if (xDataValue.StartsWith("Position=", StringComparison.OrdinalIgnoreCase))
									{
										string currentPos = xDataValue.Substring("Position=".Length).Trim();
										if (string.IsNullOrWhiteSpace(currentPos))
										{
											LoggerUtility.Log($"Entity missing Position= attribute [id]:{entity.Id} [Type]:{entity.GetType().Name}");
											break;
										}
									}
									else if (xDataValue.StartsWith("GroupNumber=", StringComparison.OrdinalIgnoreCase))
									{
										string currentGroup = xDataValue.Substring("GroupNumber=".Length).Trim();
										if (currentGroup.Equals(normalizedGroupNumber, StringComparison.OrdinalIgnoreCase))
										{ 
											entityList.Add(entity);
											break; 
										}
									}
								}
							}
						}
					}
					transaction.Commit();
				}
			}
			catch(System.Exception ex) 
			{	
				LoggerUtility.Log("Exception - GetEntityListByGroupNumber: " + ex.Message);
				LoggerUtility.LogEx(ex);				
			}
            // True when at least one entity was collected, including when an exception cut the
            // search short.
            return entityList.Count > 0;
		}

		private bool TryRestoreSourceEntityFromBlock(Common.Block block)
		{
			// Null gives false. With UseAlignment set, the block's stored alignment name is looked
			// up without case in Alignments, and a match turns alignments on, saves the name and
			// makes that alignment the path. Otherwise the path comes from the stored source
			// handle.
			if (block == null) { return false; }
			if (block.UseAlignment)
			{
                var restoredAlignment = Alignments.FirstOrDefault(
					x => string.Equals(x.Name, block.AlignmentForXData, StringComparison.OrdinalIgnoreCase));

				//  Alignment missing or name is blank
				if (restoredAlignment == null)
				{
					Active.InfoMessage("Unable to restore alignment '" + block.AlignmentForXData + "'. Select an alignment and try again.");
					return false;
				}

				// If the alignment is found, set the selected alignment and update the UI
				selAlignment = restoredAlignment;
				PlaceBlockGroupCore.Properties.Settings.Default.userEnableAlignment = true;
				PlaceBlockGroupCore.Properties.Settings.Default.userSelectedAlignment = restoredAlignment.Name;
				OnAlignmentSelected();
				// Success depends on OnAlignmentSelected having set curveEntity1.
				return curveEntity1 != null;
			}
			else
			{   // Alignment disabled
				return TryRestoreCurveFromHandle(block.SourceEntityHandle);
			}
		}
		private bool TryRestoreCurveFromHandle(string? handleText)
		{
			// Blank handle text gives false.
			if (string.IsNullOrWhiteSpace(handleText)) { return false; }

			try
			{
				// The handle text is parsed as hexadecimal, the form DrawPattern stored with
				// Handle.ToString: 1F4 becomes 500. Unparseable text throws, which is logged and
				// returns false.
				long handleValue = Convert.ToInt64(handleText, 16);
				Handle originalHandle = new Handle(handleValue);

				// Looks up the id without creating one. A null or erased id, or an object that is
				// not a Curve, returns false.
				ObjectId objectId = Active.Database.GetObjectId(false, originalHandle, 0);

				if (objectId.IsNull || objectId.IsErased) { return false; }

				using (Transaction transaction = Active.Database.TransactionManager.StartTransaction())
				{
					Curve? originalCurve = transaction.GetObject(objectId, OpenMode.ForRead) as Curve;
					if (originalCurve == null) { return false; }

					// The restored curve becomes the path with its ends as begin and end, and the
					// element and point text are set as if the user had picked it.
					curveEntity1 = originalCurve;
					BeginPointC3D.Tag = curveEntity1.StartPoint;
					EndPointC3D.Tag = curveEntity1.EndPoint;

					PlaceBlockGroupCore.Properties.Settings.Default.userElementId = GetSelectedEntityDisplayName(curveEntity1) + ": [" + handleText + "]";
					PlaceBlockGroupCore.Properties.Settings.Default.userBeginPoint = CurveUtility.FormatCurvePoint(curveEntity1.StartPoint);
					PlaceBlockGroupCore.Properties.Settings.Default.userEndPoint = CurveUtility.FormatCurvePoint(curveEntity1.EndPoint);

					transaction.Commit();
					return true;
				}
			}
			catch (System.Exception ex)
			{
				LoggerUtility.Log("TryRestoreCurveFromHandle: Unable to restore curve from handle '" + handleText + "'.");
				LoggerUtility.LogEx(ex);
				return false;
			}
		}
		/// <summary>
		/// Copies the UI settings from the selected blocks and updates the DWG from the UI.
		/// </summary>
		private void updateBtn_Click(object sender, RoutedEventArgs e)
        {
			try
			{	// Restore the source curve or alignment if none is selected
				// With no path selected, the path is first restored from the stored alignment or
				// handle of one loaded block; if that fails, nothing is erased.
				if (curveEntity1 == null)
				{
					// Only the first named block of the current type, in center, upstream,
					// downstream order, is consulted for the stored alignment name or source handle.
					Common.Block? restoreBlock = new[]
					{
						BlockType.IsCenterStandard ? LastCenterBlock : LastCustomCenterBlock,
						BlockType.IsUpstreamStandard ? LastUpstreamBlock : LastCustomUpstreamBlock,
						BlockType.IsDownstreamStandard ? LastDownstreamBlock : LastCustomDownstreamBlock
					}.FirstOrDefault(b => b != null && !string.IsNullOrWhiteSpace(b.Name));
					if (!TryRestoreSourceEntityFromBlock(restoreBlock))
					{
						Active.InfoMessage("Original entity or alignment not found. Unable to update.");
						return;
					}
				}
				// Presume failure, logical true if the entity deletion completes successfully.
				bool entityDeleted = false;
				// Open the transaction to enable entity selection.
				using (Active.Document.LockDocument())
				using (Transaction transaction = Active.Database.TransactionManager.StartTransaction())
				{
					// Both early returns leave the transaction uncommitted, so nothing is erased.
					if (string.IsNullOrWhiteSpace(matchedGroupNumber))
					{
                        Active.InfoMessage("No valid group number found.");
						return;
                    }

					// Collects every entity with the matched group number, opened for write under
					// this same document lock.
					if (!GetEntityListByGroupNumber(matchedGroupNumber, out List<Entity> entityList))
					{
						Active.InfoMessage("No valid entities found.");
						return;
					}
					try
					{	// Safely erase the entities
						// All entities are erased and committed together. If any erase throws, the
						// transaction is disposed without a commit and the old group stays in the
						// drawing.
						foreach (Entity entity in entityList) { entity.Erase(); }
						// Commit the transaction to remove the pattern blocks from the drawing.
						transaction.Commit();
						entityDeleted = true; // Mark success
					}
					catch (System.Exception ex)
					{
						LoggerUtility.LogEx(ex);
					}
				}
				// The redraw runs after the lock and transaction are closed, so the erase is
				// committed first. DrawPattern stamps a new group number, so the erased number is
				// not reused, and a later update needs a new edit.
				if (entityDeleted)
				{	// Draw pattern directly if delete was successful
					// hasUpdatePoint lets the redraw reuse the edited block's insertion point as
					// the side point when userSelectSide is off.
					DrawPattern(hasUpdatePoint);
					HasMatch = false; 
				}
				else { Active.InfoMessage("Pattern deletion failed. Updated pattern not placed."); }
            }
			catch (System.Exception ex)
			{
				LoggerUtility.LogEx(ex);
			}
			// Reached by every path that does not return early inside the transaction.
			HasMatch = false;
		}
    }
}

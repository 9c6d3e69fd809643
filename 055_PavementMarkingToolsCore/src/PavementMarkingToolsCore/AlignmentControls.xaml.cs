/*
 * A WPF user control for choosing a Civil alignment, either by name from a combo box or by picking
 * one in the drawing. The list of names and the chosen name are exposed as dependency properties
 * that bind two-way by default. A combo selection is turned into an Alignment object through
 * AlignmentUtility and stored in Alignment. A pick in the drawing only moves the combo's selected
 * index, and that in turn raises the same selection handler. The _isUpdatingUi flag keeps the
 * handler from acting while the control is being constructed.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.AutoCAD.DatabaseServices;
using Common;
using PavementMarkingToolsCore.Drawing;
using Curve = Autodesk.AutoCAD.DatabaseServices.Curve;

namespace PavementMarkingToolsCore
{
    public partial class AlignmentControls : UserControl
    {
        #region Properties
        /// <summary>
        /// Registered with BindsTwoWayByDefault, so a binding written without a Mode still pushes
        /// changes back to its source.
        /// </summary>
        public static readonly DependencyProperty AlignmentNameProperty =
             DependencyProperty.Register("AlignmentName", typeof(string), typeof(AlignmentControls),
             new FrameworkPropertyMetadata(null,
             FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public string AlignmentName
        {
            get { return (string)GetValue(AlignmentNameProperty); }
            set { SetValue(AlignmentNameProperty, value); }
        }

        /// <summary>
        /// Reads the text of the combo's current item directly, and is null when nothing is
        /// selected.
        /// </summary>
        public string SelectedAlignmentName
        {
            get
            {
                return this.AlignmentCombo.SelectedItem?.ToString();
            }
        }

        /// <summary>
        /// Holds the alignment last resolved from a combo selection; it is only replaced when a
        /// name lookup succeeds.
        /// </summary>
        private Autodesk.Civil.DatabaseServices.Alignment _alignment = null;
        public Autodesk.Civil.DatabaseServices.Alignment Alignment { get => _alignment; set => _alignment = value; }

        public static readonly DependencyProperty AlignmentNamesProperty =
             DependencyProperty.Register("AlignmentNames", typeof(ObservableCollection<string>), typeof(AlignmentControls),
             new FrameworkPropertyMetadata(null,
             FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public ObservableCollection<string> AlignmentNames
        {
            get { return (ObservableCollection<string>)GetValue(AlignmentNamesProperty); }
            set { SetValue(AlignmentNamesProperty, value); }
        }

        /// <summary>
        /// While true, the SelectionChanged handler returns at once, so setup code can move the
        /// combo without triggering an alignment lookup.
        /// </summary>
        private bool _isUpdatingUi;
        #endregion

        #region Initialization
        public AlignmentControls()
        {
            // Raised before InitializeComponent because loading the XAML and applying the first
            // selection can raise SelectionChanged.
            this._isUpdatingUi = true;

            this.InitializeComponent();
            // Applies the current AlignmentName to the combo before the guard is lowered.
            AlignmentUtility.SetAlignmentComboboxSelection(this.AlignmentCombo, this.AlignmentName);
            this._isUpdatingUi = false;
        }
        #endregion

        #region Events

        /// <summary>
        /// Looks up the alignment's name among the combo items' text with an exact, case-sensitive
        /// match. FindIndex gives -1 when there is no match, which clears the selection. Setting
        /// SelectedIndex raises SelectionChanged, so the handler below is what finally resolves and
        /// stores Alignment.
        /// </summary>
        private void OnAlignmentSelected(Autodesk.Civil.DatabaseServices.Alignment alignment)
        {
            if (alignment == null) return;
            List<string> data = new List<string>();
            foreach (var item in this.AlignmentCombo.Items) data.Add(item.ToString());
            this.AlignmentCombo.SelectedIndex = data.FindIndex(x => x.Equals(alignment.Name));
        }

        private void AlignmentCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this._isUpdatingUi) return;
            if (this.AlignmentCombo.SelectedValue == null) return;

            this.AlignmentName = this.AlignmentName;
            // A blank item name is skipped before any lookup is tried.
            if (string.IsNullOrEmpty(this.AlignmentCombo.SelectedValue.ToString())) return;

            // Copied into a local because a property cannot be passed by ref; it is written back
            // only on success, so a failed lookup keeps the previous alignment.
            Autodesk.Civil.DatabaseServices.Alignment align = this.Alignment;
            if (Common.AlignmentUtility.SetCurrentAlignmentFromName(this.AlignmentCombo.SelectedValue.ToString(), ref align))
                this.Alignment = align;
        }

        private void AlignmentImage_MouseDown(object sender, MouseButtonEventArgs e)
        {
            Curve curve = null;
            string curveId = string.Empty;
            Autodesk.Civil.DatabaseServices.Alignment align = null;
            bool is3dPoly = false;
            // The curve, id and 3D-polyline results are not used here; only the alignment goes on,
            // and a null one is ignored by OnAlignmentSelected.
            StripingUtilityDWG.PromptUserForAlignment(ref curve, ref align, ref curveId, ref is3dPoly);
            this.OnAlignmentSelected(align);
        }

        private void ImageRefreshAlignment_MouseDown(object sender, MouseButtonEventArgs e)
        {
        }
        #endregion
    }
}

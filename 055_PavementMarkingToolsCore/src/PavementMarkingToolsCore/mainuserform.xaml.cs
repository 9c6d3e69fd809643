/*
 * Hosts the pavement-marking tool panel inside AutoCAD. Each of the five mode buttons sets a mode
 * string in the shared application settings, empties some stored selection values, repaints the
 * button icons for the current color theme and swaps the matching form into GridContent. Every
 * swap first runs ClearHighlightAndSettings, which removes drawing highlights left by any of the
 * forms, because the same form instances are reused rather than recreated. Icons are embedded PNG
 * resources, some recolored yellow pixel by pixel. A static handler on AutoCAD system variable
 * changes reapplies themes, static helpers keep short most-recent-first pay item histories, and
 * Save and Open pass the UI state to SerializeForms through an XML file picker.
 */
#region Namespaces

using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using PavementMarkingToolsCore.Properties;
using static PavementMarkingToolsCore.Properties.Settings;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Exception = System.Exception;

#endregion

namespace PavementMarkingToolsCore
{
    /// <summary>
    ///     Interaction logic for mainuserform.xaml
    /// </summary>
    public partial class mainuserform : UserControl
    {
        public enum ElementType
        {
            linecomplex,
            linestring,
            line,
            arc
        }

        public static string Theme
        {
            get
            {
                // Reads COLORTHEME on every access: 0 maps to the dark theme and any other number
                // to the light one. int.Parse throws if the value's text is not an integer, so
                // callers depend on their own try blocks.
                var num =
                    int.Parse(Application.GetSystemVariable("COLORTHEME").ToString());
                return num == 0 ? Program.DarkTheme : Program.LightTheme;
            }
        }

        /// <summary>
        /// Holds the serializer that Save and Open use to write and restore the UI controls; it is
        /// assigned first inside the constructor's try block.
        /// </summary>
        private SerializeForms? settings = null;
        private PMTSerialize pmtSerializer = new();

        public mainuserform()
        {
            InitializeComponent();
            try
            {
                settings = new SerializeForms();
                // The handler is static, so removing it before adding keeps a single subscription
                // even when several panels are constructed; with += alone each theme change would
                // run SetThemes once per instance created.
                Application.SystemVariableChanged -= SysVarChanged;
                Application.SystemVariableChanged += SysVarChanged;
                PayItemDBUtility.InitializeAECMergeDatabase();

                //set the image
                if (Theme.Equals(Program.DarkTheme, StringComparison.OrdinalIgnoreCase))
                {
                    // Dark theme shows every icon in its active form; the light branch below uses
                    // the _off variants for all icons except bike lane.
                    ImageStriping.Source = GetImageSourceFromResource("Striping.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge.png");
                    ImageECP.Source = GetImageSourceFromResourceTintBlueToYellow("ECP.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }
                else
                {
                    ImageStriping.Source = GetImageSourceFromResource("Striping_off.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation_off.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge_off.png");
                    ImageECP.Source = GetImageSourceFromResourceTintBlueToYellow("ECP_off.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }
            }
            catch (Exception ex)
            {
                // A failure in any step, including theme lookup or resource loading, is logged and
                // skips the steps after it, but the control itself is still created.
                LoggerUtility.LogEx(ex);
            }
        }
        /// <summary>
        /// Loads an embedded PNG and repaints every pixel that is not fully transparent as pure
        /// yellow with that pixel's own alpha, discarding its original color, so the shape keeps
        /// its outline and antialiased edges but loses its shading.
        /// </summary>
        private ImageSource GetImageSourceFromResourceTintBlueToYellow(string psResourceName)
        {
            Uri uri = new Uri($"pack://application:,,,/PavementMarkingToolsCore;component/Images/{psResourceName}", UriKind.RelativeOrAbsolute);

            BitmapFrame frame = BitmapFrame.Create(uri);
            BitmapSource source = frame;
            // Converting to premultiplied BGRA guarantees four bytes per pixel in B, G, R, A
            // order, which the stride and the loop's offsets assume.
            if (source.Format != PixelFormats.Pbgra32)
                source = new FormatConvertedBitmap(source, PixelFormats.Pbgra32, null, 0);

            int width = source.PixelWidth;
            int height = source.PixelHeight;
            // Rows are packed with no padding: a 32-pixel-wide image gives a stride of 128 bytes,
            // and the buffer holds height times that.
            int stride = width * 4;
            byte[] pixels = new byte[height * stride];
            source.CopyPixels(pixels, stride, 0);

            for (int i = 0; i < pixels.Length; i += 4)
            {
                byte a = pixels[i + 3];

                // Fully transparent pixels are left untouched so the background stays clear.
                if (a == 0) continue;

                // Set to yellow, premultiplied by alpha
                pixels[i] = 0; // B
                // In premultiplied format, full yellow at alpha a is B=0, G=a, R=a; for a=128 the
                // pixel becomes 0,128,128,128, which is half-opaque yellow.
                pixels[i + 1] = a; // G
                pixels[i + 2] = a; // R
                pixels[i + 3] = a; // A
            }

            WriteableBitmap yellowized = new WriteableBitmap(width, height,
                source.DpiX, source.DpiY, PixelFormats.Pbgra32, null);
            yellowized.WritePixels(new Int32Rect(0, 0, width, height), pixels, stride, 0);
            // Freezing makes the bitmap immutable, so WPF can share it and it can be used from
            // other threads.
            yellowized.Freeze();
            return yellowized;
        }
        /// <summary>
        /// Uses the same load and format conversion as the blue variant, but recolors only strongly
        /// green pixels, to yellow with green at 220/255 of red; every other pixel keeps its color.
        /// </summary>
        private ImageSource GetImageSourceFromResourceTintGreenToYellow(string psResourceName)
        {
            Uri uri = new Uri($"pack://application:,,,/PavementMarkingToolsCore;component/Images/{psResourceName}", UriKind.RelativeOrAbsolute);

            BitmapFrame frame = BitmapFrame.Create(uri);
            BitmapSource source = frame;
            if (source.Format != PixelFormats.Pbgra32)
                source = new FormatConvertedBitmap(source, PixelFormats.Pbgra32, null, 0);

            int width = source.PixelWidth;
            int height = source.PixelHeight;
            int stride = width * 4;
            byte[] pixels = new byte[height * stride];
            source.CopyPixels(pixels, stride, 0);

            for (int i = 0; i < pixels.Length; i += 4)
            {
                byte b = pixels[i];
                byte g = pixels[i + 1];
                byte r = pixels[i + 2];
                byte a = pixels[i + 3];

                if (a == 0) continue;

                // Only tint pixels where green dominates strongly
                bool isGreenDominant = g >= 140 && g >= r + 40 && g >= b + 40;
                // The test runs on premultiplied values. At full alpha, a pixel of 30,200,50
                // (B,G,R) passes, while G=150 with R=120 fails because 150 is below 120+40.
                // Semi-transparent pixels have scaled-down channels, so they fall under the 140
                // floor sooner.
                if (!isGreenDominant) continue;

                // Set to yellow, premultiplied by alpha
                pixels[i] = 0; // B
                // Green is scaled to 220/255 of alpha to stay premultiplied: at a=255 the pixel
                // becomes 0,220,255,255, and at a=128 it becomes 0,110,128,128 after integer
                // division.
                pixels[i + 1] = (byte)((220 * a) / 255); // G
                pixels[i + 2] = a; // R
                pixels[i + 3] = a; // A
            }

            WriteableBitmap transformed = new WriteableBitmap(width, height,
                source.DpiX, source.DpiY, PixelFormats.Pbgra32, null);
            transformed.WritePixels(new Int32Rect(0, 0, width, height), pixels, stride, 0);
            transformed.Freeze();
            return transformed;
        }

        /// <summary>
        /// Loads the PNG from the assembly's Images folder through a pack URI, with no recoloring;
        /// a name that cannot be resolved throws from BitmapFrame.Create, and the callers log it.
        /// </summary>
        private ImageSource GetImageSourceFromResource(string psResourceName)
        {
            Uri uri = new
                Uri($"pack://application:,,,/PavementMarkingToolsCore;component/Images/{psResourceName}",
                    UriKind.RelativeOrAbsolute);
            BitmapFrame bitmapFrame = BitmapFrame.Create(uri);
            return bitmapFrame; // Return as ImageSource
        }
        /// <summary>
        ///     switches to striping mode and loads the striping form
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ButtonStiping_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Default is the generated application settings object brought in by the static
                // using; this sets the active mode and empties the stored stripe element and end
                // points.
                Default.userGUIMode = "Stripes";
                Default.userStripeElementId = "";
                Default.userStripeStartPoint = "";
                Default.userStripeEndPoint = "";
                // This compares the theme to a literal file name, exactly and case-sensitively. In
                // that branch only the striping icon shows active, and the ECP icon is the _off
                // image with its green areas tinted yellow.
                if (Theme == "ThemeLight.xaml")
                {
                    ImageStriping.Source = GetImageSourceFromResource("Striping.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation_off.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge_off.png");
                    ImageECP.Source = GetImageSourceFromResourceTintGreenToYellow("ECP_off.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }
                else
                {
                    // In the other branch every icon shows in its active form.
                    ImageStriping.Source = GetImageSourceFromResource("Striping.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge.png");
                    ImageECP.Source = GetImageSourceFromResourceTintBlueToYellow("ECP.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }

                // Runs after the icons are set, so if icon loading throws, the form swap is
                // skipped and the error is only logged.
                LoadStripe();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void ButtonSeparation_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Resets both separation elements and the end points along with the mode.
                Default.userGUIMode = "Separation";
                Default.userSeparationElement1Id = "";
                Default.userSeparationStartPoint = "";
                Default.userSeparationEndPoint = "";
                Default.userSeparationElement2Id = "";
                if (Theme.Equals(Program.DarkTheme, StringComparison.OrdinalIgnoreCase))
                {
                    ImageStriping.Source = GetImageSourceFromResource("Striping.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge.png");
                    ImageECP.Source = GetImageSourceFromResourceTintBlueToYellow("ECP.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }
                else
                {
                    // Light theme marks only the separation icon active; ECP is its _off image
                    // with green tinted yellow.
                    ImageStriping.Source = GetImageSourceFromResource("Striping_off.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge_off.png");
                    ImageECP.Source = GetImageSourceFromResourceTintGreenToYellow("ECP_off.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");

                }

                LoadSeparation();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void ButtonDiverge_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Resets both diverge elements and the end points along with the mode.
                Default.userGUIMode = "Diverge";
                Default.userDivergeElement1Id = "";
                Default.userDivergeStartPoint = "";
                Default.userDivergeEndPoint = "";
                Default.userDivergeElement2Id = "";
                if (Theme.Equals(Program.DarkTheme, StringComparison.OrdinalIgnoreCase))
                {
                    ImageStriping.Source = GetImageSourceFromResource("Striping.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge.png");
                    ImageECP.Source = GetImageSourceFromResourceTintBlueToYellow("ECP.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }
                else
                {
                    // Light theme marks only the diverge icon active.
                    ImageStriping.Source = GetImageSourceFromResource("Striping_off.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation_off.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge.png");
                    ImageECP.Source = GetImageSourceFromResourceTintGreenToYellow("ECP_off.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }

                // The diverge button loads the form named for chevrons.
                LoadChevron();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        ///     loads stripes form into content control
        /// </summary>
        public void LoadStripe()
        {
            // Highlights from every form are cleared before the swap. Clear detaches the current
            // child first, so clicking the same button twice can re-add the shared instance; a WPF
            // element may have only one parent, and adding it again while it is still a child
            // would throw.
            ClearHighlightAndSettings();
            GridContent.Children.Clear();
            GridContent.Children.Add(FormLoader.stripingUC);
        }

        /// <summary>
        ///     loads separations form into content control
        /// </summary>
        public void LoadSeparation()
        {
            // Same cleanup and swap as LoadStripe, using the separation form held by FormLoader.
            ClearHighlightAndSettings();
            GridContent.Children.Clear();
            GridContent.Children.Add(FormLoader.separationUC);
        }

        /// <summary>
        ///     loads chevron form into content control
        /// </summary>
        public void LoadChevron()
        {
            // Same cleanup and swap, using the diverge form.
            ClearHighlightAndSettings();
            GridContent.Children.Clear();
            GridContent.Children.Add(FormLoader.divergeUC);
        }
        /// <summary>
        ///     loads ECP form into content control
        /// </summary>
        public void LoadECP()
        {
            // Same cleanup and swap, using the ECP form.
            ClearHighlightAndSettings();
            GridContent.Children.Clear();
            GridContent.Children.Add(FormLoader.ecpUC);
        }

        /// <summary>
        ///     loads GreenBikeLane form into content control
        /// </summary>
        public void LoadGreenBikeLane()
        {
            // Same cleanup and swap, using the green bike lane form.
            ClearHighlightAndSettings();
            GridContent.Children.Clear();
            GridContent.Children.Add(FormLoader.greenBikeLaneUC);
        }

        /// <summary>
        /// Runs through all five forms held by FormLoader. The ?. checks skip forms not yet created
        /// and selections not made, so this works whichever mode was active. Each form's alignment
        /// highlight is switched off and its selected entities are unhighlighted; the striping form
        /// holds seven entity fields.
        /// </summary>
        private void ClearHighlightAndSettings()
        {
            if (FormLoader.greenBikeLaneUC?.SelectedAlignment != null)
                AlignmentHighlight.SetAlignmentHighlight(FormLoader.greenBikeLaneUC.SelectedAlignment, false);
            if (FormLoader.greenBikeLaneUC?.selectedMatchEntity != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.greenBikeLaneUC.selectedMatchEntity);
            if (FormLoader.greenBikeLaneUC?.selectedEntity != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.greenBikeLaneUC.selectedEntity);
            // Only the bike lane and end cap settings are reset here; the stripe, separation and
            // diverge values are emptied in the click handlers.
            Default.userBikeLaneEntityId = string.Empty;
            Default.userBikeLaneEntityStartPoint = string.Empty;
            Default.userBikeLaneEntityEndPoint = string.Empty;

            if (FormLoader.ecpUC?.SelectedAlignment != null)
                AlignmentHighlight.SetAlignmentHighlight(FormLoader.ecpUC.SelectedAlignment, false);
            if (FormLoader.ecpUC?.selectedEntity != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.ecpUC.selectedEntity);
            if (FormLoader.ecpUC?.selectedMatchEntity != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.ecpUC.selectedMatchEntity);
            Default.userEndCapEntityId = string.Empty;
            Default.userEndCapEntityStartPoint = string.Empty;
            Default.userEndCapEntityEndPoint = string.Empty;

            if (FormLoader.divergeUC?.Alignment != null)
                AlignmentHighlight.SetAlignmentHighlight(FormLoader.divergeUC.Alignment, false);
            if (FormLoader.divergeUC?.selectedEntity != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.divergeUC.selectedEntity);
            if (FormLoader.divergeUC?.selectedMatchEntity != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.divergeUC.selectedMatchEntity);

            if (FormLoader.separationUC?.Alignment != null)
                AlignmentHighlight.SetAlignmentHighlight(FormLoader.separationUC.Alignment, false);
            if (FormLoader.separationUC?.selectedEntity != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.separationUC.selectedEntity);
            if (FormLoader.separationUC?.selectedMatchEntity != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.separationUC.selectedMatchEntity);

            if (FormLoader.stripingUC?.selAlignment != null)
                AlignmentHighlight.SetAlignmentHighlight(FormLoader.stripingUC.selAlignment, false);
            if (FormLoader.stripingUC?.selectedEntity != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.stripingUC.selectedEntity);
            if (FormLoader.stripingUC?.selectedMatchEntity != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.stripingUC.selectedMatchEntity);
            if (FormLoader.stripingUC?.selectedMatchEntity1 != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.stripingUC.selectedMatchEntity1);
            if (FormLoader.stripingUC?.selectedMatchEntity2 != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.stripingUC.selectedMatchEntity2);
            if (FormLoader.stripingUC?.selectedMatchEntity3 != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.stripingUC.selectedMatchEntity3);
            if (FormLoader.stripingUC?.selectedMatchEntity4 != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.stripingUC.selectedMatchEntity4);
            if (FormLoader.stripingUC?.selectedMatchEntity5 != null)
                GreenBikeLaneHelpers.UnHighLightEntity(FormLoader.stripingUC.selectedMatchEntity5);
        }

        /// <summary>
        ///     appends history
        /// </summary>
        /// <param name="historytype"></param>
        /// <param name="pm"></param>
        public static void AddPavementMarkingHistory(HistoryType historytype, PavementMarking pm)
        {
            // The method is static and can run without any panel, so the settings are initialized
            // on first use.
            if (Program.settings == null) Program.InitSettings();
            // Each of the ten HistoryType values selects its own list; a value cast from outside
            // the enum matches no case and records nothing.
            switch (historytype)
            {
                case HistoryType.stripe00:
                    UpdateHistory(Program.settings.StripePayItemHistory00, pm);
                    break;
                case HistoryType.stripe01:
                    UpdateHistory(Program.settings.StripePayItemHistory01, pm);
                    break;
                case HistoryType.stripe02:
                    UpdateHistory(Program.settings.StripePayItemHistory02, pm);
                    break;
                case HistoryType.stripe03:
                    UpdateHistory(Program.settings.StripePayItemHistory03, pm);
                    break;
                case HistoryType.stripe04:
                    UpdateHistory(Program.settings.StripePayItemHistory04, pm);
                    break;
                case HistoryType.stripe05:
                    UpdateHistory(Program.settings.StripePayItemHistory05, pm);
                    break;
                case HistoryType.seperator:
                    UpdateHistory(Program.settings.SeperatorPayItemHistory, pm);
                    break;
                case HistoryType.chevron:
                    UpdateHistory(Program.settings.ChevronPayItemHistory, pm);
                    break;
                case HistoryType.endCapPaint:
                    UpdateHistory(Program.settings.EndCapPayItemHistory, pm);
                    break;
                case HistoryType.greenBikeLane:
                    UpdateHistory(Program.settings.BikeLanePayItemHistory, pm);
                    break;
            }
        }

        /// <summary>
        /// Keeps a most-recent-first list keyed on PayitemDisplay. A match is replaced by pm and
        /// moved to the front, an unknown item is inserted at the front, and a list holding ten
        /// drops its last entry first. An empty list simply receives the item.
        /// </summary>
        private static void UpdateHistory(List<PavementMarking> history, PavementMarking pm)
        {
            if (history.Count > 0)
            {
                foreach (var item in history)
                {
                    if (item.PayitemDisplay.Equals(pm.PayitemDisplay))
                    {
                        // Returning right after editing the list is required, because continuing
                        // the foreach after RemoveAt or Insert would throw for a list changed
                        // during enumeration. For [A,B,C] with pm matching B, the result is
                        // [pm,A,C].
                        var index = history.IndexOf(item);
                        if (index > 0)
                        {
                            history.RemoveAt(index);
                            if (index > 0) index--;
                            history.Insert(0, pm);
                        }
                        else
                        {
                            // A match already at the front is replaced in place, so [A,B,C] with
                            // pm matching A becomes [pm,B,C]; either way the stored object becomes
                            // pm.
                            history.RemoveAt(index);
                            history.Insert(index, pm);
                        }

                        return;
                    }
                }

                // With ten entries the last one is removed before inserting, so a full list stays
                // at ten: [I1..I10] plus a new N gives [N,I1..I9].
                if (history.Count == 10)
                {
                    history.RemoveAt(history.Count - 1);
                    history.Insert(0, pm);
                }
                else
                {
                    history.Insert(0, pm);
                }
            }
            else
            {
                history.Add(pm);
            }
        }

        /// <summary>
        /// Names the pay item history lists that AddPavementMarkingHistory can update: six stripe
        /// slots plus one each for separator, end cap paint, green bike lane and chevron.
        /// </summary>
        public enum HistoryType
        {
            stripe00,
            stripe01,
            stripe02,
            stripe03,
            stripe04,
            stripe05,
            seperator,
            endCapPaint,
            greenBikeLane,
            chevron
        }

        /// <summary>
        /// Static, so one subscription serves every panel. Only a real change of COLORTHEME
        /// reapplies themes, and exceptions are logged rather than passed back to AutoCAD's event
        /// dispatch.
        /// </summary>
        private static void SysVarChanged(
            object? sender, SystemVariableChangedEventArgs e)
        {
            try
            {
                if (e.Name == "COLORTHEME")
                {
                    if (e.Changed) UIUtility.SetThemes();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void ButtonSave_Click(object sender, RoutedEventArgs e)
        {
            // Writes the current UI control state through SerializeForms.
            settings.saveUIControls();
        }
        private void ButtonOpen_Click(object sender, RoutedEventArgs e)
        {
            // A cancelled dialog yields null and nothing is loaded; otherwise the reader is handed
            // to SerializeForms to restore the controls.
            StreamReader sreader = GetStreamReader();
            if (sreader != null)
            {
                settings.loadUIControls(sreader);
            }
        }
        private string OpenXmlFile()
        {
            // Shows a WinForms file dialog filtered to XML, with an all-files fallback; cancelling
            // returns an empty string, not null.
            var ofd = new System.Windows.Forms.OpenFileDialog {Filter = "Xml file (*.xml)|*.xml|All files (*.*)|*.*"};
            if (ofd.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                return ofd.FileName;
            }
            else return string.Empty;
        }
        private StreamReader GetStreamReader()
        {
            var filename = OpenXmlFile();
            if (string.IsNullOrEmpty(filename))
            {
                return null;
            }
            else { 
                // The chosen path is stored in the settings before the file is opened, so it is
                // kept even if the StreamReader constructor throws; that exception is not caught
                // here or in ButtonOpen_Click.
                Default.userDocumentLocation = filename;
                return new StreamReader(filename);
            }
        }

        private void ButtonECP_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Sets ECP mode and empties the diverge element and end point settings; the end
                // cap settings are reset afterwards by ClearHighlightAndSettings through LoadECP.
                Default.userGUIMode = "ECP";
                Default.userDivergeElement1Id = "";
                Default.userDivergeStartPoint = "";
                Default.userDivergeEndPoint = "";
                Default.userDivergeElement2Id = "";
                if (Theme.Equals(Program.DarkTheme, StringComparison.OrdinalIgnoreCase))
                {
                    ImageStriping.Source = GetImageSourceFromResource("Striping.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge.png");
                    ImageECP.Source = GetImageSourceFromResourceTintBlueToYellow("ECP.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }
                else
                {
                    ImageStriping.Source = GetImageSourceFromResource("Striping_off.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation_off.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge_off.png");
                    // Light theme shows the ECP icon active by tinting every visible pixel of
                    // ECP.png yellow.
                    ImageECP.Source = GetImageSourceFromResourceTintBlueToYellow("ECP.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }

                LoadECP();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void ButtonBikeLane_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Sets green bike lane mode and empties the diverge settings; the bike lane
                // settings are reset by ClearHighlightAndSettings through LoadGreenBikeLane.
                Default.userGUIMode = "GreenBikeLane";
                Default.userDivergeElement1Id = "";
                Default.userDivergeStartPoint = "";
                Default.userDivergeEndPoint = "";
                Default.userDivergeElement2Id = "";
                if (Theme.Equals(Program.DarkTheme, StringComparison.OrdinalIgnoreCase))
                {
                    ImageStriping.Source = GetImageSourceFromResource("Striping.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge.png");
                    ImageECP.Source = GetImageSourceFromResourceTintBlueToYellow("ECP.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }
                else
                {
                    ImageStriping.Source = GetImageSourceFromResource("Striping_off.png");
                    ImageSeparation.Source = GetImageSourceFromResource("Separation_off.png");
                    ImageDiverge.Source = GetImageSourceFromResource("Diverge_off.png");
                    // In light theme the bike lane icon is the same image as in dark theme, while
                    // ECP uses its _off image with every visible pixel tinted yellow.
                    ImageECP.Source = GetImageSourceFromResourceTintBlueToYellow("ECP_off.png");
                    ImageBikeLane.Source = GetImageSourceFromResource("GreenBikePavement.png");
                }
                LoadGreenBikeLane();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
    }
}

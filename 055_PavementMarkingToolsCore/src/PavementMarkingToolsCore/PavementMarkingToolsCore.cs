/*
 * Supplies shared support code for the pavement marking plugin: theme switching for its WPF forms,
 * XML file dialogs, a guarded file logger, GUI mode flags read from user settings, pay-item
 * parsing into stripe descriptions, and static state and folder paths. Theme changes start at
 * AutoCAD's COLORTHEME system variable, pass through SysVarChanged to SetThemes, and re-skin
 * whichever FormLoader forms exist. PavementMarking turns a PayItem into display text, color,
 * style, width and stripe and skip lengths. PavmentMarkingEntity reads similar data back from an
 * entity's stored xdata as key=value strings. Program holds the static selections, curves and
 * settings the forms share, and builds and creates the per-user log folder.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Forms;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices.Core;

using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.EditorInput;

using Common;
using Common.AECObjects;
using PayItem = Common.PayItem;
using PavementMarkingToolsCore.Drawing;
using static PavementMarkingToolsCore.FormLoader;
using static PavementMarkingToolsCore.UIUtility;
using static PavementMarkingToolsCore.GUIMode;

using PavementMarkingToolsCore;
namespace PavementMarkingToolsCore 
{
	public static class UIUtility 
	{
		/// <summary>
		/// Reads COLORTHEME on every access instead of caching it, so each caller sees the current
		/// AutoCAD setting. A value of 0 selects the dark resource file name and any other integer
		/// selects the light one. The result is only a file name, which the Set...Theme methods
		/// resolve under the Forms folder.
		/// </summary>
		public static string theme
		{
			get
			{
				bool isDark = int.Parse(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("COLORTHEME").ToString()) == 0;
				return isDark ? Program.DarkTheme : Program.LightTheme;
			}
		}
		/// <summary>
		/// Meant to be attached to AutoCAD's system-variable-changed event. It reacts only when
		/// COLORTHEME itself changed, and any failure while re-theming is logged instead of
		/// escaping into the host's event dispatch.
		/// </summary>
		public static void SysVarChanged(object sender, SystemVariableChangedEventArgs e)
		{
			try
			{
				if (e.Name == "COLORTHEME" && e.Changed) SetThemes();
			}
			catch (Exception ex) { LoggerUtility.Log("PBG FormUtility - SysVarChanged: " + ex.Message); LoggerUtility.LogEx(ex); }
		}
		/// <summary>
		/// Every Set...Theme method takes the same two steps. It first clears the merged
		/// dictionaries, so repeated theme switches never stack dark and light dictionaries. It
		/// then adds one dictionary from the assembly's pack URI, e.g.
		/// .../component/Forms/ThemeDark.xaml when the dark theme is active.
		/// </summary>
		public static void SetMainUCTheme( mainuserform uc)
		{
			uc.Resources.MergedDictionaries.Clear();
			uc.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary { Source = new Uri("pack://application:,,,/PavementMarkingToolsCore;component/Forms/" + theme, UriKind.Absolute) });

		}
		public static void SetStripingUCTheme(StripingControl uc)
		{
			uc.Resources.MergedDictionaries.Clear();
			uc.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary{ Source = new Uri("pack://application:,,,/PavementMarkingToolsCore;component/Forms/" + theme, UriKind.Absolute)});
		}
		public static void SetSeparationUCTheme(SeparationControl uc)
		{
			uc.Resources.MergedDictionaries.Clear();
			uc.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary { Source = new Uri("pack://application:,,,/PavementMarkingToolsCore;component/Forms/" + theme, UriKind.Absolute) });
		}
		public static void SetDivergeUCTheme(DivergeControl uc)
		{
			uc.Resources.MergedDictionaries.Clear();
			uc.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary { Source = new Uri("pack://application:,,,/PavementMarkingToolsCore;component/Forms/" + theme, UriKind.Absolute) });
		}
		public static void SetEcpUCTheme(EcpUC uc)
		{
			uc.Resources.MergedDictionaries.Clear();
			uc.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary { Source = new Uri("pack://application:,,,/PavementMarkingToolsCore;component/Forms/" + theme, UriKind.Absolute) });
		}
		public static void SetBikeLaneUCTheme(GreenBikeLane uc)
		{
			uc.Resources.MergedDictionaries.Clear();
			uc.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary { Source = new Uri("pack://application:,,,/PavementMarkingToolsCore;component/Forms/" + theme, UriKind.Absolute) });
		}
		/// <summary>
		/// Re-skins each form that FormLoader has already created. Forms that are still null are
		/// skipped, so calling this before any form exists does nothing.
		/// </summary>
		public static void SetThemes()
		{


			if (mainUC != null) SetMainUCTheme(mainUC);
			if (stripingUC != null)
			{
				// The striping control is themed twice: the second call repeats the dictionary
				// swap and also recolors the station labels, which take explicit foreground
				// brushes.
				SetStripingUCTheme(FormLoader.stripingUC);
				SetControlThemes(FormLoader.stripingUC);
			}
			if (FormLoader.separationUC != null) SetSeparationUCTheme(FormLoader.separationUC);
			if (FormLoader.divergeUC != null) SetDivergeUCTheme(FormLoader.divergeUC);
			if (FormLoader.ecpUC != null) SetEcpUCTheme(FormLoader.ecpUC);
			if (FormLoader.greenBikeLaneUC != null) SetBikeLaneUCTheme(FormLoader.greenBikeLaneUC);
		}
		/// <summary>
		/// Null-safe variant for the striping control. Besides the dictionary swap, it sets the
		/// start and end station label foregrounds directly: white on the dark theme, black on the
		/// light one. A brush set on the element itself takes precedence over styles, so without
		/// this step these labels would keep their old color.
		/// </summary>
		public static void SetControlThemes(StripingControl uc)
		{
			if (uc == null) return;
			uc.Resources.MergedDictionaries.Clear();
			uc.Resources.MergedDictionaries.Add(new System.Windows.ResourceDictionary { Source = new Uri("pack://application:,,,/PavementMarkingToolsCore;component/Forms/" + theme, UriKind.Absolute) });
			uc.StartStationLabel.Foreground = new SolidColorBrush((theme == Program.DarkTheme) ? System.Windows.Media.Colors.White : System.Windows.Media.Colors.Black);
			uc.EndStationLabel.Foreground = new SolidColorBrush((theme == Program.DarkTheme) ? System.Windows.Media.Colors.White : System.Windows.Media.Colors.Black);
		}
		/// <summary>
		/// Three-way result for the file dialogs, letting callers tell a user cancel (-1) apart
		/// from an OK that produced no usable path (0).
		/// </summary>
		public enum Status 
		{
			Canceled = -1,
			Failed = 0,
			Success = 1,
		}
		/// <summary>
		/// Shows a single-selection open dialog limited to .xml files. path is always assigned and
		/// stays empty unless the user pressed OK. OK with a blank file name gives Failed, OK with
		/// a name gives Success, and every other dialog result, such as Cancel, gives Canceled.
		/// </summary>
		public static UIUtility.Status BrowseForXmlPath(string title, out string path)
		{
			path = string.Empty;
			var openFileDialog = new OpenFileDialog();
			openFileDialog.Filter = "Xml file (*.xml)|*.xml";
			openFileDialog.Multiselect = false;
			openFileDialog.Title = title;
			var userResponse = openFileDialog.ShowDialog();
			if (userResponse == System.Windows.Forms.DialogResult.OK)
			{
				path = openFileDialog.FileName;
				if (string.IsNullOrWhiteSpace(path)) return UIUtility.Status.Failed;
				return UIUtility.Status.Success;
			}
			else return UIUtility.Status.Canceled;
		
		}
		/// <summary>
		/// Save-side twin of BrowseForXmlPath with the same result mapping; it only returns the
		/// chosen name and writes nothing to disk.
		/// </summary>
		public static UIUtility.Status SaveXmlFilePath(string title, out string path)
		{
			path = string.Empty;
			
			var saveFileDialog = new SaveFileDialog();
			saveFileDialog.Filter = "Xml file (*.xml)|*.xml";
			saveFileDialog.Title = title;
			var userResponse = saveFileDialog.ShowDialog();
			if (userResponse == System.Windows.Forms.DialogResult.OK)
			{
				path = saveFileDialog.FileName;
				if (string.IsNullOrWhiteSpace (path)) return UIUtility.Status.Failed;
				return UIUtility.Status.Success;
			}
			else return UIUtility.Status.Canceled;
			
		}
		/// <summary>
		/// Opens the log with whatever program the shell associates with its extension. A missing
		/// file produces an informational message rather than an exception. Any launch failure is
		/// logged and reported to the user, so the caller never sees an exception.
		/// </summary>
		public static void OpenLoggerFile(string LogFilePath)
		{
			try
			{
				if (!System.IO.File.Exists(LogFilePath))
				{
					Active.InfoMessage("The log file does not exist yet:" + Environment.NewLine + LogFilePath);
					return;
				}

				// UseShellExecute must be true to open a document rather than run an executable,
				// and on .NET Core it defaults to false.
				Process.Start(new ProcessStartInfo
				{
					FileName = LogFilePath,
					UseShellExecute = true
				});
			}
			catch (Exception ex)
			{
				LoggerUtility.LogEx(ex);
				Active.InfoMessage("Unable to open the log file:" + Environment.NewLine + LogFilePath);
			}
		}
	}
}

namespace PavementMarkingToolsCore
{
	/// <summary>
	/// Answers which marking tools the user enabled, based on the userGUIMode setting string. Each
	/// flag is a case-insensitive substring test, so one setting such as "stripes;ECP" turns on
	/// both IsStripes and IsECP. A null setting turns every flag off.
	/// </summary>
	public static class GUIMode
	{
		public static bool IsStripes => ContainsGUIMode(GUIMode.Names.Stripes);
		public static bool IsSeparation => ContainsGUIMode(GUIMode.Names.Separation);
		public static bool IsDiverge => ContainsGUIMode(GUIMode.Names.Diverge);
		public static bool IsECP => ContainsGUIMode(GUIMode.Names.ECP);
		public static bool IsGreenBikeLane => ContainsGUIMode(GUIMode.Names.GreenBikeLane);

		private static bool ContainsGUIMode(string value) => PavementMarkingToolsCore.Properties.Settings.Default.userGUIMode?.Contains(value, StringComparison.OrdinalIgnoreCase) ?? false;
		public static class Names
		{
			public const string Stripes = "Stripes";
			public const string Separation = "Separation";
			public const string Diverge = "Diverge";
			public const string ECP = "ECP";
			public const string GreenBikeLane = "GreenBikeLane";

			/// <summary>
			/// Holds the five mode names in declaration order.
			/// </summary>
			public static readonly string[] All =
			[
				Stripes, Separation, Diverge, ECP, GreenBikeLane
			];
		}
	}
	/// <summary>
	/// Wraps a single shared file logger. Until Initialize succeeds, or after it fails, _logger is
	/// null and every write is silently dropped, so callers can log at any time without checking
	/// setup.
	/// </summary>
	class LoggerUtility
	{
		/// <summary>
		/// Guards only the reading and swapping of the _logger reference. Writes happen outside the
		/// lock on a copied reference, so a concurrent Initialize can replace the logger without
		/// blocking writers.
		/// </summary>
		private static readonly object Sync = new object();
		private static Renvoto.Logging.ILogger? _logger;
		public static void Initialize(string folderPath, string fileName)
		{
			if (folderPath is null) throw new ArgumentNullException(nameof(folderPath));
			if (fileName is null) throw new ArgumentNullException(nameof(fileName));

			try
			{
				lock (Sync)
				{
					// Log files are capped at 5_242_880 bytes, which is 5 x 1024 x 1024, and kept
					// for 30 days. CleanupNow runs once, right after the logger is built.
					_logger = new Renvoto.Logging.FileLogger
						(
							new Renvoto.Logging.FileLoggerOptions
							{
								FolderPath = folderPath,
								FileName = TrimLeadingDirectorySeparators(fileName),
								MaxLogBytes = 5_242_880,
								RetentionDays = 30
							}
						);

					(_logger as Renvoto.Logging.FileLogger)?.CleanupNow();
				}
			}
			catch
			{
				// Logging should never break the plugin.
				lock (Sync)
				{
					// On any failure the logger is cleared, so a bad folder leaves logging off
					// instead of keeping the previous logger.
					_logger = null;
				}
			}
		}
		/// <summary>
		/// Takes a snapshot of the logger under the lock, then writes outside it. Unlike LogEx, it
		/// does not catch exceptions raised by the logger's WriteLine.
		/// </summary>
		public static void WriteLine(string s)
		{
			Renvoto.Logging.ILogger? logger;

			lock (Sync)
			{
				logger = _logger;
			}

			if (logger is null)
				return;

			logger.WriteLine(s);
		}
		public static void Log(string s) => WriteLine(s);
		/// <summary>
		/// Uses the same snapshot-then-write pattern as WriteLine, but swallows any exception from
		/// the logger.
		/// </summary>
		public static void LogEx(Exception ex)
		{
			Renvoto.Logging.ILogger? logger;

			lock (Sync)
			{
				logger = _logger;
			}

			if (logger is null)
				return;

			try
			{
				logger.LogEx(ex);
			}
			catch
			{
				// Logging should never break the plugin.
			}
		}

		/// <summary>
		/// Rejects null with ArgumentNullException and blank or whitespace with ArgumentException.
		/// Only then does it point the logger at the folder with the fixed file name Tests.Log.
		/// </summary>
		internal static void ConfigureForTests(string folder)
		{
			if (folder is null)
				throw new ArgumentNullException(nameof(folder));

			if (string.IsNullOrWhiteSpace(folder))
				throw new ArgumentException("Folder is required.", nameof(folder));

			Initialize(folder, "Tests.Log");
		}
		/// <summary>
		/// Strips every leading backslash or forward slash, so a name of \sub\app.log becomes
		/// sub\app.log. If only separators or whitespace were given, such as //, the name falls
		/// back to Application.Log.
		/// </summary>
		private static string TrimLeadingDirectorySeparators(string fileName)
		{
			string value = fileName.TrimStart('\\', '/');

			return string.IsNullOrWhiteSpace(value)
				? "Application.Log"
				: value;
		}
	}
	/// <summary>
	/// Describes one marking choice built from a pay item. The constructor copies the id and
	/// description, derives stripe and skip lengths from the layer name, and takes color, style and
	/// width from the description. The parameterless constructor leaves every property unset.
	/// </summary>
	public class PavementMarking
	{
		public PavementMarking() { }
		public PavementMarking(PayItem payItem)
		{
            PavementPayItem = payItem;
			// GetPavementMarkingFromName searches on this Id-Description text, e.g. id 123 with
			// description ABC gives 123-ABC. It is built from the raw attribute description before
			// ParseDescription replaces Description, so the two can differ.
			PayitemDisplay = payItem.attributes.Id + "-" + payItem.attributes.Description;
			Id = payItem.attributes.Id;
			Description = payItem.attributes.Description;
			ParsePayItemLengths(payItem);
			ParseDescription(payItem);
		}

        public string Id { get; set; }
        public string Description { get; set; }
        public string Color { get; set; }
        public string Style { get; set; }
		public string Width { get; set; }
		public string PayitemDisplay { get; set; }
		public PayItem PavementPayItem { get; set; }
		public PayItem MarkerPayItem { get; set; }

		public double StripeLength { get; set; }
		public double SkipLength { get; set; }
		double GatLengthFromAdhocs(string name, PayItem payitem)
		{
			if (payitem.attributes.adhoc == null) return 0; ;
			if(payitem.attributes.adhoc.Length < 1) return 0; ;

			foreach(var item in payitem.attributes.adhoc)
			{
				if (item.Name.Replace("\"","").ToLower() == name) return Convert.ToDouble(item.Value.Replace("\"", ""));
			}
			return 0;

		}
		/// <summary>
		/// Splits the pay item's Description on commas with ParseDelimitedString, keeps the first
		/// two fields as the short Description, and takes the last three as color, style and width.
		/// For A,B,White,Solid,6in that gives Description "A, B", Color White, Style Solid and
		/// Width 6in. Fields are not trimmed, so a space after a comma stays in the value, and
		/// fewer than three fields makes the indexing throw.
		/// </summary>
		void ParseDescription(PayItem payItem)
		{
            var list = ParseDelimitedString(payItem.Description, ',');
			int n = list.Count;
			Description = string.Format("{0}, {1}", list[0], list[1]);
			Color = list[n - 3];
			Style = list[n - 2];
			Width = list[n - 1];
		}
        /// <summary>
        /// Splits one delimited line into fields with a small state machine whose states are
        /// between fields, inside an unquoted field, and inside a quoted field. A field that starts
        /// with a single or double quote runs to the matching quote, so delimiters inside it are
        /// kept, and a doubled quote inside it stands for one literal quote. Tracing a,"b,c",d
        /// gives a, b,c and d. An empty string yields an empty list.
        /// </summary>
        public static List<string> ParseDelimitedString(string value, char delimiter)
        {
            // Initialize Variables
            bool isInQuotes = false;
            bool isInField = false;
            bool isInEscapedCharacter = false;
            char quoteCharacter = '\0';
            List<string> fields = new List<string>();
            StringBuilder sblField = new StringBuilder();

            // Step through each character in CSV row
            foreach (char c in value)
            {
                // Inside an unquoted field, only the delimiter ends it, and any quote characters
                // met here are kept as ordinary text.
                if (isInField)
                {
                    // Check for Field Delimiter
                    if (c == delimiter)
                    {
                        // Add Field and Clear for Next One
                        fields.Add(sblField.ToString());
                        sblField.Remove(0, sblField.Length);
                        isInField = false;
                    }
                    else
                    {
                        // Add Character to Field
                        sblField.Append(c);
                    }
                }
                else if (isInQuotes)
                {
                    // Check Character for Quote
                    if (c == quoteCharacter)
                    {
                        // Check for Escape Character
                        if (isInEscapedCharacter)
                        {
                            // Add Character to Field
                            // Remove Escape Flag
                            isInEscapedCharacter = false;
                            // This is the second quote of a doubled pair: one quote goes into the
                            // field and quoted reading continues. For example, "say ""hi""" reads
                            // as say "hi".
                            sblField.Append(c);
                        }
                        else
                        {
                            // Found Escape Character
                            // Set Flag
                            isInEscapedCharacter = true;
                        }
                    }
                    else if (isInEscapedCharacter && c == delimiter)
                    {
                        // Check for Field Delimiter (ie. "Val1","Val2")
                        fields.Add(sblField.ToString());
                        // A delimiter right after the closing quote ends the quoted field. Any
                        // other character after the closing quote is dropped, so "ab"x,c gives ab
                        // and c.
                        sblField.Remove(0, sblField.Length);
                        isInQuotes = false;
                    }
                    else if (!isInEscapedCharacter)
                    {
                        // Add Character to Field
                        sblField.Append(c);
                    }
                    else
                    {
                        // Field Delimiter or Invalid Character
                        // Cell is Skipped
                    }
                }
                else
                {
                    // Check for Quote
                    if (c == '\'' || c == '"')
                    {
                        // Remembers which quote opened the field, so the other kind can appear
                        // inside it as plain text, e.g. "it's" keeps its apostrophe.
                        quoteCharacter = c;
                        isInQuotes = true;
                        isInField = false;
                        isInEscapedCharacter = false;
                    }
                    else if (c == delimiter)
                    {
                        // Found Empty Field
                        isInQuotes = false;
                        isInField = false;
                        // A delimiter with no field open records an empty field, so ,a gives an
                        // empty string and a. A trailing delimiter, as in a, adds nothing, because
                        // the last field is only added while one is open.
                        fields.Add(string.Empty);
                    }
                    else
                    {
                        // Found Value for Field
                        isInQuotes = false;
                        isInField = true;
                        sblField.Append(c);
                    }
                }
            }

            // Add Last Field
            if (isInQuotes || isInField)
                fields.Add(sblField.ToString());

            return fields;
        }
		/// <summary>
		/// Finds the first number-dash-number pair in the layer name and reads it as stripe length
		/// then skip length. A layer such as X-10-30-Y gives stripe 10 and skip 30, and decimals
		/// like 12.5 are accepted. Both lengths stay 0 when no pair is found. ECMAScript mode
		/// limits \d to ASCII digits, and a null layer makes Regex.Match throw.
		/// </summary>
		void ParsePayItemLengths(PayItem payItem)
		{
			StripeLength = 0;
			SkipLength = 0;
			string layer = payItem.attributes.Layer;
			string pattern = @"(?<stripeLength>\d+(?:\.\d+)?)-(?<skipLength>\d+(?:\.\d+)?)";
			Regex regex = new Regex(pattern, RegexOptions.ECMAScript);
			Match match = regex.Match(layer);
			if(match.Success == false) return;
			if (match.Groups.Count == 3) 
			{
				SkipLength = Convert.ToDouble(match.Groups["skipLength"].Value);
				StripeLength = Convert.ToDouble(match.Groups["stripeLength"].Value);
			}
			
		}

		/// <summary>
		/// Linear search that compares the display text with ordinal, case-sensitive equality. The
		/// first match wins, and null means no marking has that display text.
		/// </summary>
		public static PavementMarking GetPavementMarkingFromName(List<PavementMarking> markings, string name)
		{
			foreach(PavementMarking pm in markings)
			{
                if (pm.PayitemDisplay.Equals(name)) return pm;
            }
			return null;
        }
	}
	/// <summary>
	/// Reads the xdata that StripingUtilityDWG.GetStripeXData returns for an entity and exposes it
	/// two ways. The ...X properties return raw values by position 0 to 11. The settable properties
	/// are filled by BuildPavementMarkingFromXData from key=value entries at other positions. When
	/// no xdata is found the user is told, the list stays empty, IsValid is false and the X
	/// properties return empty strings.
	/// </summary>
	class PavmentMarkingEntity
	{
        private List<TypedValue> _typedValues = new List<TypedValue>();
		public PavmentMarkingEntity(ObjectId objectId)
		{
			TypedValue[] values = StripingUtilityDWG.GetStripeXData(objectId);
			if(values == null) { Active.InfoMessage("No Xrecord values found."); return;}
            _typedValues = values.ToList();
            BuildPavementMarkingFromXData();
        }
        public bool IsValid { get { return _typedValues.Count > 0; } }
        public string PayItemX { get { return (IsValid)? _typedValues[0].Value.ToString() : string.Empty; } }
        public string DescriptionX { get { return (IsValid) ? _typedValues[1].Value.ToString() : string.Empty; } }
        public string LayerX { get { return (IsValid) ? _typedValues[2].Value.ToString() : string.Empty; } }
        public string BlockX { get { return (IsValid) ? _typedValues[3].Value.ToString() : string.Empty; } }
        public string ComputeMethodX { get { return (IsValid) ? _typedValues[4].Value.ToString() : string.Empty; } }
		public string ComputeMethodTypeX { get { return (IsValid) ? _typedValues[5].Value.ToString() : string.Empty; } }
		public string QuantityFactorX { get { return (IsValid) ? _typedValues[6].Value.ToString() : string.Empty; } }
		public string BlockScaleX { get { return (IsValid) ? _typedValues[7].Value.ToString() : string.Empty; } }
                public string BlockLibraryX { get { return (IsValid) ? _typedValues[8].Value.ToString() : string.Empty; } }
        public string CategoryPathX { get { return (IsValid) ? _typedValues[9].Value.ToString() : string.Empty; } }
        public string AlignmentNameX { get { return (IsValid) ? _typedValues[10].Value.ToString() : string.Empty; } }
        public string adhocX { get { return (IsValid) ? _typedValues[11].Value.ToString() : string.Empty; } }
		public string PayItem { set; get; }
		public string Description { set; get; }
		public string Layer { set; get; }
		public string Block { set; get; }
		public string ComputeMethod { set; get; }
		public string ComputeMethodType { set; get; }
		public string QuantityFactor { set; get; }
		public string BlockScale { set; get; }
		public string BlockLibrary { set; get; }
		public string CategoryPath { set; get; }
		public string AlignmentName { set; get; }
                public string adhoc { set; get; }
		public string UnitOfMeasure { set; get; }
        public string Side { set; get; }
		public string TotalLength { set; get; }
		public string SkipLength { set; get; }
		public string StripeLength { set; get; }
		public string Color { set; get; }
		public string Style { set; get; }
		public string Width { set; get; }
		public string EntityName { get { return "PavementMarking"; } }

        /// <summary>
        /// Each entry read here is expected to look like key=value, and the text after the first
        /// '=' is trimmed and stored. For example, Side = Left gives Left, and an entry without '='
        /// gives an empty string. Only the second piece of the split is kept, so a value holding
        /// another '=' is cut at it. Block, compute method, quantity factor, block library,
        /// category path and adhoc are always set empty. The list must hold at least 19 entries,
        /// since index 18 is read.
        /// </summary>
        void BuildPavementMarkingFromXData()
        {
			string[] delimitedString = _typedValues[2].Value.ToString().Split('=');
			PayItem = string.Empty;
			if (delimitedString.Length > 1) PayItem = delimitedString[1].Trim();

			delimitedString = _typedValues[3].Value.ToString().Split('=');
			Description = string.Empty;
			if (delimitedString.Length > 1) Description = delimitedString[1].Trim();

			delimitedString = _typedValues[4].Value.ToString().Split('=');
			Layer = string.Empty;
			if (delimitedString.Length > 1) Layer = delimitedString[1].Trim();

			Block = string.Empty;

			ComputeMethod = string.Empty;

			ComputeMethodType = string.Empty;

			QuantityFactor = string.Empty;

			delimitedString = _typedValues[9].Value.ToString().Split('=');
			BlockScale = string.Empty;
			if (delimitedString.Length > 1) BlockScale = delimitedString[1].Trim();

			BlockLibrary = string.Empty;

			CategoryPath = string.Empty;

			delimitedString = _typedValues[12].Value.ToString().Split('=');
			AlignmentName = string.Empty;
			if (delimitedString.Length > 1) AlignmentName = delimitedString[1].Trim();

			adhoc = string.Empty;

			delimitedString = _typedValues[14].Value.ToString().Split('=');
			UnitOfMeasure = string.Empty;
			if (delimitedString.Length > 1) UnitOfMeasure = delimitedString[1].Trim();
            
            delimitedString = _typedValues[15].Value.ToString().Split('=');
            Side = string.Empty;
			if (delimitedString.Length > 1) Side = delimitedString[1].Trim();

			delimitedString = _typedValues[16].Value.ToString().Split('=');
            TotalLength = string.Empty;
			if (delimitedString.Length > 1) TotalLength = delimitedString[1].Trim();

			delimitedString = _typedValues[17].Value.ToString().Split('=');
			SkipLength = string.Empty;
			if (delimitedString.Length > 1) SkipLength = delimitedString[1].Trim();

			delimitedString = _typedValues[18].Value.ToString().Split('=');
			StripeLength = string.Empty;
			if (delimitedString.Length > 1) StripeLength = delimitedString[1].Trim();

		}
    }
	/// <summary>
	/// Static holder for names, paths and shared state: side and justification keys, striping
	/// method labels, six numbered stripe selections, curves and control lists, the current
	/// pay-item lists and the settings object.
	/// </summary>
	public class Program
	{
        public const string SideStripe00 = "stripe00";
        public const string SideStripe01 = "stripe01";
        public const string SideStripe02 = "stripe02";
        public const string SideStripe03 = "stripe03";
        public const string SideStripe04 = "stripe04";
        public const string SideStripe05 = "stripe05";
        public const string SideStripeInside = "inside";
        public const string SideStripeOutside = "outside";
        public const string JustificationCenter = "Center";
        public const string JustificationInside = "Inside";
        public const string JustificationOutside = "Outside";

        public const string StripingMethodElementPoints = "Entity Points";
        public const string StripingMethodDynamicPlacement = "Dynamic Placement";
        public const string StripingMethodFreeform = "Freeform";
        public const string StripingMethodDrawPerpendicular = "Draw Perpendicular";
        public const string StripingMethodAlignment = "Alignment";
		public static AECMergeDatabase aecdb { get; set; }

		public static readonly string CompanyFolderName = "Renvoto";
		public static readonly string LogsFolderName = "Logs";
		public static readonly string LoggerUtilityFileName = "FDOTPMTC3D.LOG";
		/// <summary>
		/// These folder paths are recomputed on each access, all rooted at the organization folder:
		/// Data, then Data\Blocks and Data\Pay Item Data, with AECMERGE.XML in the last.
		/// </summary>
		public static string GetStateKitFolder => OrganizationUtility.GetPELTELINOrganization();
        
		public static string GetStateKitDataFolder => Path.Combine(OrganizationUtility.GetPELTELINOrganization(), "Data");

		public static string GetStateKitBlocksFolder => Path.Combine(GetStateKitDataFolder,"Blocks");

        public static string GetStateKitPayItemFolder => Path.Combine(GetStateKitDataFolder,"Pay Item Data");

        public static string GetAECMergePathAndFileName => Path.Combine(GetStateKitPayItemFolder,"AECMERGE.XML");
        
        public static readonly string EnglishReadablePluginName = "CIVIL 3D Pavement Marking Tools";

        public static readonly string PIDHiveKeyPath = @"SOFTWARE\VB and VBA Program Settings\PELTELINEntityManager\Database";

		/// <summary>
		/// File names of the two WPF resource dictionaries that the theme property chooses between.
		/// UIUtility compares against DarkTheme to pick label colors.
		/// </summary>
		public static readonly string DarkTheme = "ThemeDark.xaml";
		public static readonly string LightTheme = "ThemeLight.xaml";

        public static ObjectIdCollection ExternalCollection { get; set; }

        public static AppSettings settings = null;
        public static FDOTPMT fdotpmt = null;
 		public static PavementMarking iStripe = null;
 		public static PavementMarking oStripe = null;
		public static List<PavementMarking> iStripes = new List<PavementMarking>();
		public static List<PavementMarking> StripingControlList0 = null;
		public static List<PavementMarking> StripingControlList1 = null;
		public static List<PavementMarking> StripingControlList2 = null;
		public static List<PavementMarking> StripingControlList3 = null;
		public static List<PavementMarking> StripingControlList4 = null;
		public static List<PavementMarking> StripingControlList5 = null;
		public static PavementMarking Stripe00 = null;
		public static PavementMarking Stripe01 = null;
		public static PavementMarking Stripe02 = null;
		public static PavementMarking Stripe03 = null;
		public static PavementMarking Stripe04 = null;
		public static PavementMarking Stripe05 = null;
		public static Curve StripeCurve00 = null;
		public static Curve StripeCurve01 = null;
		public static Curve StripeCurve02 = null;
		public static Curve StripeCurve03 = null;
		public static Curve StripeCurve04 = null;
		public static Curve StripeCurve05 = null;
        /// <summary>
        /// Clears only the six numbered stripe selections; curves, lists and iStripe/oStripe keep
        /// their values.
        /// </summary>
        public static void InitializeStripes()
        {
            Stripe00 = null;
            Stripe01 = null;
            Stripe02 = null;
            Stripe03 = null;
            Stripe04 = null;
            Stripe05 = null;
        }
        /// <summary>
        /// Replaces settings with a new AppSettings and ExternalCollection with a new empty
        /// collection, gives each history list an empty list, then calls LoadSettings. Any
        /// exception is logged and swallowed, so callers get no error and settings may be only
        /// partly set up.
        /// </summary>
        public static void InitSettings()
		{
            try
            {
                settings = new AppSettings();
				ExternalCollection = new ObjectIdCollection();
                settings.StripePayItemHistory00 = new List<PavementMarking>();
                settings.StripePayItemHistory01 = new List<PavementMarking>();
                settings.StripePayItemHistory02 = new List<PavementMarking>();
                settings.StripePayItemHistory03 = new List<PavementMarking>();
                settings.StripePayItemHistory04 = new List<PavementMarking>();
                settings.StripePayItemHistory05 = new List<PavementMarking>();
                settings.SeperatorPayItemHistory = new List<PavementMarking>();
                settings.ChevronPayItemHistory = new List<PavementMarking>();
                settings.EndCapPayItemHistory = new List<PavementMarking>();
                settings.BikeLanePayItemHistory = new List<PavementMarking>();
                settings.LoadSettings();
			}
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
		}
		/// <summary>
		/// Its signature fits a PropertyChanged handler. Any property change saves all user
		/// settings in Settings.Default, whichever property changed.
		/// </summary>
		public static void SaveSettings(object sender, PropertyChangedEventArgs e)
		{
		    PavementMarkingToolsCore.Properties.Settings.Default.Save();
		}
        /// <summary>
        /// Each access creates the logs folder if needed and returns the log file name inside it;
        /// Directory.CreateDirectory does nothing when the folder already exists.
        /// </summary>
        public static string GetLogFilePath => Path.Combine(GetAndEnsureLoggerFolder(), LoggerUtilityFileName);
        /// <summary>
        /// The current user's roaming application data folder.
        /// </summary>
        static string AppDataFolderPath => Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        /// <summary>
        /// Creates the CompanyFolderName folder under roaming AppData if it is absent and returns
        /// its path. Creation failures, such as a denied path, propagate as exceptions.
        /// </summary>
        public static string GetAndEnsureCompanyFolder()
        {
            string companyFolder = Path.Combine(AppDataFolderPath, CompanyFolderName);
            Directory.CreateDirectory(companyFolder);
            return companyFolder;
        }

		public static string GetAndEnsureLoggerFolder()
        {
            string logsFolder = Path.Combine(AppDataFolderPath, CompanyFolderName, LogsFolderName);
            Directory.CreateDirectory(logsFolder);
            return logsFolder;
        }
	}
}

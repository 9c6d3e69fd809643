/*
 * Builds, saves and loads an XML pattern of three block slots (upstream, center, downstream),
 * where upstream and downstream each carry an enable flag. A new pattern is made from a
 * PatternContext, and standard blocks get their offsets and spacings from the current user
 * settings. Save and Open use UIUtility file dialogs and report a UIUtility.Status. On open,
 * GetPatternFileVersion checks the root element first: versioned files are read straight into
 * Pattern, while unversioned ones are read as PatternOld and converted by FromLegacy and its
 * helpers.
 */
using Common;
using PlaceBlockGroupCore.Properties;
using System;
using System.IO;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace PlaceBlockGroupCore
{
    /// <summary>
    /// XmlSerializer writes only the public read-write properties, with FileFormatVersion as an
    /// attribute; the private settings-backed properties and the context field never reach the
    /// file.
    /// </summary>
    [Serializable()]
    [XmlRootAttribute("Pattern")]
    public class Pattern
    {
        /// <summary>
        /// This and the other settings-backed values below are read live on every access and are
        /// used only by the context constructor, so a block gets the settings in force when it is
        /// built.
        /// </summary>
        private double UpstreamOffset
        {
            get { return Properties.Settings.Default.userUpstreamOffset; }
        }

        private double UpstreamSpacing
        {
            get { return Properties.Settings.Default.userUpstreamSpacing; }
        }

        private double CenterOffset
        {
            get { return Properties.Settings.Default.userCenterOffset; }
        }

        private double DownstreamOffset
        {
            get { return Properties.Settings.Default.userDownstreamOffset; }
        }

        private double DownstreamSpacing
        {
            get { return Properties.Settings.Default.userDownstreamSpacing; }
        }

        /// <summary>
        /// Set only by the context constructor; it stays null after deserialization or FromLegacy,
        /// since both go through the parameterless constructor.
        /// </summary>
        private readonly PatternContext context;

        public Common.Block UpstreamBlock { get; set; }

        /// <summary>
        /// The constructor applies the settings offset and spacing to the upstream block only when
        /// this flag is true.
        /// </summary>
        public bool UpstreamCellEnableState { get; set; }

        public Common.Block CenterBlock { get; set; }

        public Common.Block DownstreamBlock { get; set; }

        public bool DownstreamCellEnableState { get; set; }

        /// <summary>
        /// Written as an attribute; a file that carries no version value at all is read as a
        /// legacy (PatternOld) file.
        /// </summary>
        [XmlAttribute]
        public int FileFormatVersion { get; set; } = 1;

        /// <summary>
        /// Copies the three blocks and two flags from the context, then overwrites Offset on
        /// standard blocks with the current settings, plus Spacing for upstream and downstream.
        /// Values are formatted to four decimals, so a setting of 2.5 becomes "2.5000". Custom
        /// blocks and disabled cells keep their own values. CenterBlock must not be null, because
        /// it is used without a check.
        /// </summary>
        public Pattern(PatternContext context)
        {
            this.context = context;

            // Upstream
            this.UpstreamBlock = context.UpstreamBlock;
            this.UpstreamCellEnableState = context.UpstreamEnableState;

            if (UpstreamBlock != null && UpstreamBlock.IsStandardBlock && UpstreamCellEnableState)
            {
                // "F4" formatting follows the current culture, so the decimal separator depends on
                // the machine's regional settings.
                this.UpstreamBlock.Offset = UpstreamOffset.ToString("F4");
                this.UpstreamBlock.Spacing = UpstreamSpacing.ToString("F4");
            }

            // Center
            this.CenterBlock = context.CenterBlock;
            // The center slot has no enable flag, so a standard center block always gets the
            // settings offset.
            if (CenterBlock.IsStandardBlock)
            {
                this.CenterBlock.Offset = CenterOffset.ToString("F4");
            }

            // Downstream
            this.DownstreamBlock = context.DownstreamBlock;
            this.DownstreamCellEnableState = context.DownstreamEnableState;

            if (DownstreamBlock != null && DownstreamBlock.IsStandardBlock && DownstreamCellEnableState)
            {
                this.DownstreamBlock.Offset = DownstreamOffset.ToString("F4");
                this.DownstreamBlock.Spacing = DownstreamSpacing.ToString("F4");
            }
        }

        public Pattern() { } // Parameterless constructor required for serialization

        /// <summary>
        /// Asks for a target path, then serializes this instance to it. Any dialog status other
        /// than Success, such as a cancel, is returned unchanged. StreamWriter replaces an existing
        /// file at that path. An exception from the dialog, writer or serializer is logged as a
        /// message and then as the full exception, and the method returns Failed.
        /// </summary>
        public UIUtility.Status Save()
        {
            try
            {
                var status = UIUtility.SaveXmlFilePath("Save Pattern File", out string path);
                if (status != UIUtility.Status.Success)
                    return status;

                using (var Writer = new StreamWriter(path))
                {
                    var x = new XmlSerializer(typeof(Pattern));
                    x.Serialize(Writer, this);
                }

                return UIUtility.Status.Success;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Pattern.Save: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }

            return UIUtility.Status.Failed;
        }

        /// <summary>
        /// pattern stays null on every path except a successful read. The file is loaded once by
        /// the version probe and then read a second time by the serializer, so malformed XML throws
        /// in the probe and ends as Failed.
        /// </summary>
        public static UIUtility.Status Open(out Pattern? pattern)
        {
            pattern = null;

            try
            {
                var status = UIUtility.BrowseForXmlPath("Open a Pattern File", out string path);
                if (status != UIUtility.Status.Success)
                    return status;

                // Example: a root element <Pattern FileFormatVersion="2"> gives 2 and the Pattern
                // reader, while a Pattern root with no version gives -1 and the PatternOld reader.
                int version = Pattern.GetPatternFileVersion(path);

                using (TextReader Reader = new StreamReader(path))
                {
                    // Versions 1 and up, including an unparsable version, read as Pattern; -1 (root
                    // not named Pattern, or no version at all) takes the legacy path.
                    if (version > 0)
                    {
                        var x = new XmlSerializer(typeof(Pattern));
                        pattern = (Pattern)x.Deserialize(Reader);
                    }
                    else
                    {
                        var x = new XmlSerializer(typeof(PatternOld));
                        PatternOld oldPattern = (PatternOld)x.Deserialize(Reader);
                        pattern = Pattern.FromLegacy(oldPattern);
                    }
                }

                // A null result from either branch is reported as Failed rather than Success.
                return pattern == null ? UIUtility.Status.Failed : UIUtility.Status.Success;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Exception - Pattern.Open: " + ex.Message);
                LoggerUtility.LogEx(ex);
            }

            return UIUtility.Status.Failed;
        }

        /// <summary>
        /// Returns -1 when the root element is not named "Pattern" or carries no version (legacy files share
        /// the root name), the version from the attribute or else a child element, and 1 when it is not an integer.
        /// </summary>
        private static int GetPatternFileVersion(string path)
        {
            // XDocument.Load throws on a missing or malformed file; the exception reaches the
            // catch in Open.
            XDocument doc = XDocument.Load(path);
            XElement? patternElement = doc.Root;

            if (patternElement == null || patternElement.Name.LocalName != nameof(Pattern))
                return -1;

            // The attribute wins when both forms are present. Example: no attribute but a child
            // <FileFormatVersion>0</FileFormatVersion> gives 0, which Open sends down the legacy
            // path because it only accepts values above zero.
            string? rawVersion = patternElement.Attribute(nameof(FileFormatVersion))?.Value
                ?? patternElement.Element(nameof(FileFormatVersion))?.Value;

            if (rawVersion == null)
                return -1;

            return int.TryParse(rawVersion, out int version) ? version : 1;
        }

        /// <summary>
        /// Maps the shared fields of a legacy block onto a new Block, with the legacy Level
        /// becoming Layer; null input yields null. Offset, spacing, library file name and the
        /// standard/custom flag are left for FromLegacy to set.
        /// </summary>
        private static Block? fromLegacyBlock(BlockOld? oldBlock)
        {
            if (oldBlock == null)
                return null;

            Block block = new Block
            {
                Id = oldBlock.Id,
                Name = oldBlock.Name,
                Description = oldBlock.Description,
                LibraryFilePath = oldBlock.LibraryFilePath,
                Layer = oldBlock.Level,
                UnitOfMeasure = oldBlock.UnitOfMeasure,
                payitem = oldBlock.payitem
            };

            return block;
        }

        /// <summary>
        /// A slot counts as custom only when name, unit of measure and library path are all
        /// non-blank. For example, a name and unit with an empty path is treated as standard.
        /// </summary>
        private static bool IsCustomBlock(string? name, string? uom, string? library)
        {
            return !string.IsNullOrWhiteSpace(name)
                && !string.IsNullOrWhiteSpace(uom)
                && !string.IsNullOrWhiteSpace(library);
        }

        /// <summary>
        /// Converts a legacy pattern to format version 2, so a later Save writes the versioned
        /// form. Blocks are first mapped by fromLegacyBlock, then each slot is finished as custom
        /// or standard. The center slot is always processed and expects the legacy file to contain
        /// a CenterBlock. Upstream and downstream are finished only when their checked flag is set.
        /// </summary>
        private static Pattern? FromLegacy(PatternOld? oldPattern)
        {
            if (oldPattern == null)
                return null;

            Pattern pattern = new Pattern
            {
                FileFormatVersion = 2,
                UpstreamBlock = fromLegacyBlock(oldPattern.UpstreamBlock),
                UpstreamCellEnableState = oldPattern.UpstreamChecked,
                CenterBlock = fromLegacyBlock(oldPattern.CenterBlock),
                DownstreamBlock = fromLegacyBlock(oldPattern.DownstreamBlock),
                DownstreamCellEnableState = oldPattern.DownstreamChecked
            };

            if (pattern == null)
                return null;

            // Center
            if (Pattern.IsCustomBlock(oldPattern.CustomCenterCellName, oldPattern.CustomCenterCellUOM, oldPattern.CustomCenterCellLibraryPath))
            {
                pattern.CenterBlock.IsStandardBlock = false;
                pattern.CenterBlock.Name = oldPattern.CustomCenterCellName;
                // A null pay item number or description becomes an empty string on the block,
                // while the payitem attributes below receive them as they are, null included.
                pattern.CenterBlock.Id = oldPattern.CustomCenterCellPayItemNum ?? string.Empty;
                pattern.CenterBlock.Description = oldPattern.CustomCenterCellPayItemDesc ?? string.Empty;
                pattern.CenterBlock.UnitOfMeasure = oldPattern.CustomCenterCellUOM;
                pattern.CenterBlock.Offset = oldPattern.CustomCenterCellOffset.ToString("F4");
                // The file name is cut from the custom path, so a path ending in \lib\signs.dwg
                // gives signs.dwg; the full path is kept separately in LibraryFilePath.
                pattern.CenterBlock.LibraryFileName = Path.GetFileName(oldPattern.CustomCenterCellLibraryPath);

                pattern.CenterBlock.LibraryFilePath = oldPattern.CustomCenterCellLibraryPath;

                // Attributes are rewritten only when the mapped block has a payitem with
                // attributes. BlockScale, ComputeMethod and ComputeMethodType are read from the
                // legacy block's own pay item, so that must have attributes too.
                if (pattern.CenterBlock.payitem != null && pattern.CenterBlock.payitem.attributes != null)
                {
                    pattern.CenterBlock.payitem.attributes.Id = oldPattern.CustomCenterCellPayItemNum;
                    pattern.CenterBlock.payitem.attributes.Description = oldPattern.CustomCenterCellPayItemDesc;
                    pattern.CenterBlock.payitem.attributes.Layer = oldPattern.CenterBlock.Level;
                    pattern.CenterBlock.payitem.attributes.Block = oldPattern.CenterBlock.Name;
                    pattern.CenterBlock.payitem.attributes.BlockScale = oldPattern.CenterBlock.payitem.attributes.BlockScale;
                    pattern.CenterBlock.payitem.attributes.BlockLibrary = pattern.CenterBlock.LibraryFileName;
                    pattern.CenterBlock.payitem.attributes.ComputeMethod = oldPattern.CenterBlock.payitem.attributes.ComputeMethod;
                    pattern.CenterBlock.payitem.attributes.ComputeMethodType = oldPattern.CenterBlock.payitem.attributes.ComputeMethodType;

                    // adhoc is replaced from the legacy block only when the mapped attributes
                    // already hold a non-null adhoc.
                    if (pattern.CenterBlock.payitem.attributes.adhoc != null)
                    {
                        pattern.CenterBlock.payitem.attributes.adhoc = oldPattern.CenterBlock.payitem.attributes.adhoc;
                    }
                }
            }
            else
            {
                // Standard slot: the offset comes from the legacy file, not from current settings
                // as in the constructor. LibraryFileName takes the legacy CellLibrary value and
                // LibraryFilePath takes BlockLibrary.
                pattern.CenterBlock.IsStandardBlock = true;
                pattern.CenterBlock.Offset = oldPattern.CenterOffset.ToString("F4");
                pattern.CenterBlock.LibraryFileName = oldPattern.CenterCellLibrary;
                pattern.CenterBlock.LibraryFilePath = oldPattern.CenterBlockLibrary;
            }


            // Upstream
            if (oldPattern.UpstreamChecked)
            {

                // Reached only for a checked upstream slot, which therefore needs a non-null
                // mapped block. An unchecked slot keeps only the fields fromLegacyBlock mapped.
                if (Pattern.IsCustomBlock(oldPattern.CustomUpStreamCellName, oldPattern.CustomUpStreamCellUOM, oldPattern.CustomUpstreamCellLibraryPath))
                {
                    pattern.UpstreamBlock.IsStandardBlock = false;
                    pattern.UpstreamBlock.Name = oldPattern.CustomUpStreamCellName;
                    pattern.UpstreamBlock.Id = oldPattern.CustomUpStreamCellPayItemNum ?? string.Empty;
                    pattern.UpstreamBlock.Description = oldPattern.CustomUpStreamCellPayItemDesc ?? string.Empty;
                    pattern.UpstreamBlock.UnitOfMeasure = oldPattern.CustomUpStreamCellUOM;
                    pattern.UpstreamBlock.Offset = oldPattern.CustomUpStreamCellOffset.ToString("F4");
                    // Unlike the center slot, upstream also migrates a spacing value.
                    pattern.UpstreamBlock.Spacing = oldPattern.CustomUpStreamCellSpacing.ToString("F4");
                    pattern.UpstreamBlock.LibraryFileName = Path.GetFileName(oldPattern.CustomUpstreamCellLibraryPath);

                    pattern.UpstreamBlock.LibraryFilePath = oldPattern.CustomUpstreamCellLibraryPath;

                    if (pattern.UpstreamBlock.payitem != null && pattern.UpstreamBlock.payitem.attributes != null)
                    {
                        pattern.UpstreamBlock.payitem.attributes.Id = oldPattern.CustomUpStreamCellPayItemNum;
                        pattern.UpstreamBlock.payitem.attributes.Description = oldPattern.CustomUpStreamCellPayItemDesc;
                        pattern.UpstreamBlock.payitem.attributes.Layer = oldPattern.UpstreamBlock.Level;
                        pattern.UpstreamBlock.payitem.attributes.Block = oldPattern.UpstreamBlock.Name;
                        pattern.UpstreamBlock.payitem.attributes.BlockScale = oldPattern.UpstreamBlock.payitem.attributes.BlockScale;
                        pattern.UpstreamBlock.payitem.attributes.BlockLibrary = pattern.UpstreamBlock.LibraryFileName;
                        pattern.UpstreamBlock.payitem.attributes.ComputeMethod = oldPattern.UpstreamBlock.payitem.attributes.ComputeMethod;
                        pattern.UpstreamBlock.payitem.attributes.ComputeMethodType = oldPattern.UpstreamBlock.payitem.attributes.ComputeMethodType;

                        if (pattern.UpstreamBlock.payitem.attributes.adhoc != null)
                        {
                            pattern.UpstreamBlock.payitem.attributes.adhoc = oldPattern.UpstreamBlock.payitem.attributes.adhoc;
                        }
                    }
                }
                else
                {
                    // Standard upstream takes its offset and spacing from the legacy file, with
                    // the same library field pairing as the center slot.
                    pattern.UpstreamBlock.IsStandardBlock = true;
                    pattern.UpstreamBlock.Offset = oldPattern.UpstreamOffset.ToString("F4");
                    pattern.UpstreamBlock.Spacing = oldPattern.UpstreamSpacing.ToString("F4");
                    pattern.UpstreamBlock.LibraryFileName = oldPattern.UpstreamCellLibrary;
                    pattern.UpstreamBlock.LibraryFilePath = oldPattern.UpstreamBlockLibrary;
                }
            }

            // Downstream
            if (oldPattern.DownstreamChecked)
            {
                // Same steps as upstream, using the downstream legacy fields and gated by
                // DownstreamChecked.
                if (Pattern.IsCustomBlock(oldPattern.CustomDownStreamCellName, oldPattern.CustomDownStreamCellUOM, oldPattern.CustomDownstreamCellLibraryPath))
                {
                    pattern.DownstreamBlock.IsStandardBlock = false;
                    pattern.DownstreamBlock.Name = oldPattern.CustomDownStreamCellName;
                    pattern.DownstreamBlock.Id = oldPattern.CustomDownStreamCellPayItemNum ?? string.Empty;
                    pattern.DownstreamBlock.Description = oldPattern.CustomDownStreamCellPayItemDesc ?? string.Empty;
                    pattern.DownstreamBlock.UnitOfMeasure = oldPattern.CustomDownStreamCellUOM;
                    pattern.DownstreamBlock.Offset = oldPattern.CustomDownStreamCellOffset.ToString("F4");
                    pattern.DownstreamBlock.Spacing = oldPattern.CustomDownStreamCellSpacing.ToString("F4");
                    pattern.DownstreamBlock.LibraryFileName = Path.GetFileName(oldPattern.CustomDownstreamCellLibraryPath);
                    pattern.DownstreamBlock.LibraryFilePath = oldPattern.CustomDownstreamCellLibraryPath;

                    if (pattern.DownstreamBlock.payitem != null && pattern.DownstreamBlock.payitem.attributes != null)
                    {
                        pattern.DownstreamBlock.payitem.attributes.Id = oldPattern.CustomDownStreamCellPayItemNum;
                        pattern.DownstreamBlock.payitem.attributes.Description = oldPattern.CustomDownStreamCellPayItemDesc;
                        pattern.DownstreamBlock.payitem.attributes.Layer = oldPattern.DownstreamBlock.Level;
                        pattern.DownstreamBlock.payitem.attributes.Block = oldPattern.DownstreamBlock.Name;
                        pattern.DownstreamBlock.payitem.attributes.BlockScale = oldPattern.DownstreamBlock.payitem.attributes.BlockScale;
                        pattern.DownstreamBlock.payitem.attributes.BlockLibrary = pattern.DownstreamBlock.LibraryFileName;
                        pattern.DownstreamBlock.payitem.attributes.ComputeMethod = oldPattern.DownstreamBlock.payitem.attributes.ComputeMethod;
                        pattern.DownstreamBlock.payitem.attributes.ComputeMethodType = oldPattern.DownstreamBlock.payitem.attributes.ComputeMethodType;

                        if (pattern.DownstreamBlock.payitem.attributes.adhoc != null)
                        {
                            pattern.DownstreamBlock.payitem.attributes.adhoc = oldPattern.DownstreamBlock.payitem.attributes.adhoc;
                        }
                    }
                }
                else
                {
                    // Standard downstream mirrors the upstream standard branch.
                    pattern.DownstreamBlock.IsStandardBlock = true;
                    pattern.DownstreamBlock.Offset = oldPattern.DownstreamOffset.ToString("F4");
                    pattern.DownstreamBlock.Spacing = oldPattern.DownstreamSpacing.ToString("F4");
                    pattern.DownstreamBlock.LibraryFileName = oldPattern.DownstreamCellLibrary;
                    pattern.DownstreamBlock.LibraryFilePath = oldPattern.DownstreamBlockLibrary;
                }
            }

            return pattern;
        }
    }

    /// <summary>
    /// Input for the Pattern constructor. Its init-only properties are set in an object initializer
    /// and cannot change afterwards.
    /// </summary>
    public sealed class PatternContext
    {
        public Common.Block UpstreamBlock { get; init; }
        public bool UpstreamEnableState { get; init; }

        public Common.Block CenterBlock { get; init; }

        public Common.Block DownstreamBlock { get; init; }
        public bool DownstreamEnableState { get; init; }
    }

}

/*
 * Describes the legacy pattern file layout, so XmlSerializer can read files written before
 * FileFormatVersion existed. Pattern.Open reads unversioned files into this class and
 * Pattern.FromLegacy converts the result. Each slot has standard values (offset, spacing, library
 * names) alongside a parallel set of Custom values. FromLegacy uses the custom set only when its
 * name, unit of measure and library path are all filled. The class also has its own dialog-driven
 * Save, which writes this legacy layout, and a static Open that reads into Pattern.
 */
using System;
using System.Windows;
using System.IO;
using System.Xml.Serialization;
using Microsoft.Win32;
using Common;

namespace PlaceBlockGroupCore
{
    /// <summary>
    /// Shares the root name Pattern with the current class, so a file with that root can be read by
    /// either serializer.
    /// </summary>
    [Serializable()]
    [XmlRootAttribute("Pattern")]
    public class PatternOld
    {
        #region Upstream
        /// <summary>
        /// Mapped by fromLegacyBlock; its Level and pay item attributes are also copied into a
        /// custom upstream block.
        /// </summary>
        public BlockOld UpstreamBlock { get; set; }
        /// <summary>
        /// When false, FromLegacy leaves the upstream block without offset, spacing or library
        /// values.
        /// </summary>
        public bool UpstreamChecked { get; set; }
        public double UpstreamOffset { get; set; }
        public double UpstreamSpacing { get; set; }
        public string UpstreamPlacement { get; set; }
        public string UpstreamCellLibrary { get; set; }
        public string UpstreamBlockLibrary { get; set; }
        #endregion

        #region Upstream Custom Properties
        /// <summary>
        /// FromLegacy uses this set instead of the standard upstream values when name, unit of
        /// measure and library path are all non-blank.
        /// </summary>
        public string CustomUpStreamCellName { get; set; }
        public string CustomUpStreamCellPayItemNum { get; set; }
        public string CustomUpStreamCellPayItemDesc { get; set; }
        public string CustomUpStreamCellUOM { get; set; }
        public double CustomUpStreamCellOffset { get; set; }
        public double CustomUpStreamCellSpacing { get; set; }
        public string CustomUpstreamCellLibrary { get; set; }
        public string CustomUpstreamCellLibraryPath { get; set; }
        #endregion

        #region Center
        /// <summary>
        /// The center slot has no checked flag and no spacing; FromLegacy always converts it.
        /// </summary>
        public BlockOld CenterBlock { get; set; }
        public double CenterOffset { get; set; }
        public string CenterCellLibrary { get; set; }
        public string CenterBlockLibrary { get; set; }
        #endregion

        #region Center Custom Properties
        public string CustomCenterCellName { get; set; }
        public string CustomCenterCellPayItemNum { get; set; }
        public string CustomCenterCellPayItemDesc { get; set; }
        public string CustomCenterCellUOM { get; set; }
        public double CustomCenterCellOffset { get; set; }
        public string CustomCenterCellLibrary { get; set; }
        public string CustomCenterCellLibraryPath { get; set; }
        #endregion

        #region Downstream
        /// <summary>
        /// Mirrors the upstream group, and DownstreamChecked gates its conversion the same way.
        /// </summary>
        public BlockOld DownstreamBlock { get; set; }
        public bool DownstreamChecked { get; set; }
        public double DownstreamOffset { get; set; }
        public double DownstreamSpacing { get; set; }
        public string DownstreamPlacement { get; set; }
        public string DownstreamCellLibrary { get; set; }
        public string DownstreamBlockLibrary { get; set; }
        #endregion

        #region Downstream Custom Properties
        public string CustomDownStreamCellName { get; set; }
        public string CustomDownStreamCellPayItemNum { get; set; }
        public string CustomDownStreamCellPayItemDesc { get; set; }
        public string CustomDownStreamCellUOM { get; set; }
        public double CustomDownStreamCellOffset { get; set; }
        public double CustomDownStreamCellSpacing { get; set; }
        public string CustomDownstreamCellLibrary { get; set; }
        public string CustomDownstreamCellLibraryPath { get; set; }
        #endregion

        #region PatternOld Methods
        /// <summary>
        /// Writes this object in the legacy layout to a path chosen in a SaveFileDialog filtered to
        /// .xml. Returns true only after the write finishes; a cancelled dialog or a logged
        /// exception returns false.
        /// </summary>
        public bool Save()
        {
            bool result = false;
            try
            {
                SaveFileDialog dlg = new SaveFileDialog();
                dlg.Filter = "xml files (*.xml)|*.xml";
                // Makes the dialog restore the process's current directory when it closes.
                dlg.RestoreDirectory = true;
                if (dlg.ShowDialog() == true)
                {
                    using (StreamWriter Writer = new StreamWriter(dlg.FileName))
                    {
                        var x = new XmlSerializer(typeof(PatternOld));
                        x.Serialize(Writer, this);
                    }
                    return true;
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
            return result;
        }

        /// <summary>
        /// Shows an OpenFileDialog with no filter and reads an existing chosen file with the
        /// Pattern serializer, not PatternOld, with no version check. Returns null on cancel, on a
        /// missing file, or after logging an exception.
        /// </summary>
        public static Pattern Open()
        {
            try
            {
                OpenFileDialog dlg = new OpenFileDialog();

                if (dlg.ShowDialog() == true)
                {
                    FileInfo finfo = new FileInfo(dlg.FileName);
                    if (finfo.Exists == true)
                    {
                        using (TextReader Reader = new StreamReader(dlg.FileName))
                        {
                            var x = new XmlSerializer(typeof(Pattern));
                            return (Pattern)x.Deserialize(Reader);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
            return null;
        }
        #endregion
    }
}

/*
 * Keeps the pay-item dialog's size and location plus ten pay item history lists, one per marking
 * kind, and persists them as XML in a per-version folder under the roaming application data
 * folder. Every path is built as application data, then company, then product, then file version,
 * with company and product read from assembly attributes. LoadSettings first calls
 * CreateSettingsFile, which carries the config forward from an older version folder when the
 * current one has none. It then deserializes that file and copies each value into this instance.
 * SaveSettings writes this instance back over the same file, and both log exceptions instead of
 * throwing them.
 */
using Renvoto.Logging;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Reflection;
using System.Xml.Serialization;
using System.Diagnostics;

namespace PavementMarkingToolsCore
{
    [Serializable()]

    [XmlRoot("AppSettings")]

    public class AppSettings

    {

        #region Properties

        public double PayItemDialogWidth { get; set; }

        public double PayItemDialogHeight { get; set; }

        public double PayItemDialogLocation { get; set; }

        /// <summary>
        /// The four history lists at six numbered slots (00 to 05) are each written under their own
        /// element name, with every entry as a PavementMarking element, so renaming an XmlArray
        /// breaks loading of existing files.
        /// </summary>
        [XmlArrayItem("PavementMarking")]

        [XmlArray("StripePayItemHistory00")]

        public List<PavementMarking> StripePayItemHistory00 { get; set; }

        [XmlArrayItem("PavementMarking")]

        [XmlArray("StripePayItemHistory01")]

        public List<PavementMarking> StripePayItemHistory01 { get; set; }

        [XmlArrayItem("PavementMarking")]

        [XmlArray("StripePayItemHistory02")]

        public List<PavementMarking> StripePayItemHistory02 { get; set; }

        [XmlArrayItem("PavementMarking")]

        [XmlArray("StripePayItemHistory03")]

        public List<PavementMarking> StripePayItemHistory03 { get; set; }

        [XmlArrayItem("PavementMarking")]

        [XmlArray("StripePayItemHistory04")]

        public List<PavementMarking> StripePayItemHistory04 { get; set; }

        [XmlArrayItem("PavementMarking")]

        [XmlArray("StripePayItemHistory05")]

        public List<PavementMarking> StripePayItemHistory05 { get; set; }

        [XmlArrayItem("PavementMarking")]

        [XmlArray("SeperatorPayItemHistory")]

        public List<PavementMarking> SeperatorPayItemHistory { get; set; }

        [XmlArrayItem("PavementMarking")]

        [XmlArray("ChevronPayItemHistory")]

        public List<PavementMarking> ChevronPayItemHistory { get; set; }

        [XmlArrayItem("PavementMarking")]

        [XmlArray("EndCapPayItemHistory")]

        public List<PavementMarking> EndCapPayItemHistory { get; set; }

        [XmlArrayItem("PavementMarking")]

        [XmlArray("BikeLanePayItemHistory")]

        public List<PavementMarking> BikeLanePayItemHistory { get; set; }

        /// <summary>
        /// Parent folder that holds one subfolder per version. It keeps the trailing backslash,
        /// which Directory.GetDirectories accepts.
        /// </summary>
        private string productNamePath
        {
            get
            {
                return String.Format(@"{0}\{1}\{2}\", AppDataFolderPath, companyname, productname);
            }
        }
        /// <summary>
        /// Falls back to the literal default when the assembly carries no AssemblyCompany
        /// attribute, so the path is never built from a missing value.
        /// </summary>
        private string companyname
        {
            get
            {
                var assembly = Assembly.GetExecutingAssembly();
                var companyname = "Renvoto";
                var company = assembly.GetCustomAttributes(typeof(AssemblyCompanyAttribute), false).OfType<AssemblyCompanyAttribute>().FirstOrDefault();
                if (company != null)
                    companyname = company.Company;
                return companyname;
            }
        }
        private string productname
        {
            get
            {
                var assembly = Assembly.GetExecutingAssembly();
                var productname = "PMT";
                var product = assembly.GetCustomAttributes(typeof(AssemblyProductAttribute), false).OfType<AssemblyProductAttribute>().FirstOrDefault();
                if (product != null)
                    productname = product.Product;
                return productname;
            }
        }
        /// <summary>
        /// Taken from the Win32 file version of the assembly file on disk, not from the assembly
        /// version, so each build with a new file version gets its own settings folder.
        /// </summary>
        public string VersionName
        {
            get
            {
                var assembly = Assembly.GetExecutingAssembly();
                var fvi = FileVersionInfo.GetVersionInfo(assembly.Location);
                var VersionLabel = fvi.FileVersion;
                return VersionLabel;
            }
        }
        private string AppDataFolderPath { get => Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData); }
        #endregion
        #region Methods

        /// <summary>
        /// Creates the current version's folder if needed and returns it without a trailing
        /// separator. SaveSettings and CreateSettingsFile rely on it, so the folder exists before
        /// any write or copy.
        /// </summary>
        public string NewDirectory()

        {
            string dirname = String.Format(@"{0}\{1}\{2}\{3}", AppDataFolderPath,companyname,productname,VersionName);
            if(!System.IO.Directory.Exists(dirname))
                System.IO.Directory.CreateDirectory(dirname);
            return dirname;
        }
        public void SaveSettings()

        {
            try
            {
                XmlSerializer serializer = new XmlSerializer(typeof(AppSettings));
                XmlSerializerNamespaces namespaces = new XmlSerializerNamespaces();
                // An empty prefix mapped to an empty namespace stops XmlSerializer from writing
                // the default xsi/xsd declarations on the root element.
                namespaces.Add("", "");
                string a = String.Format(@"{0}\{1}.config", NewDirectory(),productname);
                // append: false truncates the existing file, so each save replaces the whole
                // document.
                using (var streamWriterRemote = new StreamWriter(a, append: false))
                {
                    serializer.Serialize(streamWriterRemote, this,namespaces);
                    streamWriterRemote.Close();
                }

            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }
        public void LoadSettings()

        {

            try
            {
                // Must run before the existence check below, because it may copy an older
                // version's file into place. Any exception it throws, for example from File.Copy,
                // lands in the catch and is only logged.
                CreateSettingsFile();
                string a = String.Format(@"{0}\{1}\{2}\{3}\{4}.config", AppDataFolderPath, companyname, productname, VersionName, productname);
                // When no file exists, the instance keeps whatever values it already had.
                if (File.Exists(a))
                {
                    XmlSerializer x = new XmlSerializer(typeof(AppSettings));
                    using (StreamReader r = new StreamReader(a))
                    {

                        var appsettings = (AppSettings)x.Deserialize(r);

                        r.Close();

                        this.PayItemDialogWidth = appsettings.PayItemDialogWidth;

                        this.PayItemDialogHeight = appsettings.PayItemDialogHeight;

                        this.PayItemDialogLocation = appsettings.PayItemDialogLocation;
                        this.StripePayItemHistory00 = appsettings.StripePayItemHistory00;

                        this.StripePayItemHistory01 = appsettings.StripePayItemHistory01;

                        this.StripePayItemHistory02 = appsettings.StripePayItemHistory02;

                        this.StripePayItemHistory03 = appsettings.StripePayItemHistory03;

                        this.StripePayItemHistory04 = appsettings.StripePayItemHistory04;

                        this.StripePayItemHistory05 = appsettings.StripePayItemHistory05;

                        this.SeperatorPayItemHistory = appsettings.SeperatorPayItemHistory;

                        this.ChevronPayItemHistory = appsettings.ChevronPayItemHistory;

                        this.EndCapPayItemHistory = appsettings.EndCapPayItemHistory;

                        this.BikeLanePayItemHistory = appsettings.BikeLanePayItemHistory;

                    }
                }

            }
            catch (Exception ex)

            {

                LoggerUtility.LogEx(ex);

            }
        }
        public void CreateSettingsFile()
        {
            if (File.Exists(NewDirectory() + "\\" + productname + ".config"))
            {
                return;
            }

            string[] dirs;

            dirs = Directory.GetDirectories(productNamePath);
            List<string> dirlist = new List<string>();

            for (int i = 0; i < dirs.Length; i++)
            {
                dirlist.Add(dirs[i]);
            }

            dirlist.Sort(CompareVersionFolders);

            // With fewer than two folders only the current version exists, so there is nothing to
            // carry forward.
            if (dirlist.Count < 2)
            {
                return;
            }

            var seconditem = dirlist[dirlist.Count - 2];
            File.Copy(seconditem + "\\" + productname + ".config", NewDirectory() + "\\" + productname + ".config");
        }
        /// <summary>
        /// Folders whose names parse as a Version (two to four numeric parts) are ordered
        /// numerically, so 1.10 sorts after 1.2. A parsable name always sorts after an unparsable
        /// one, and two unparsable names fall back to a culture-sensitive comparison of their full
        /// paths.
        /// </summary>
        private static int CompareVersionFolders(string x, string y)
        {
            Version vx, vy;
            bool px = Version.TryParse(Path.GetFileName(x), out vx);
            bool py = Version.TryParse(Path.GetFileName(y), out vy);
            if (px && py)
                return vx.CompareTo(vy);
            if (px != py)
                return px ? 1 : -1;
            return string.Compare(x, y);
        }
        #endregion

    }
}

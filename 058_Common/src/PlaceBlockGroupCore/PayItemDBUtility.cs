using System;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using Common;
using Common.AECObjects;
using Microsoft.Win32;

namespace PlaceBlockGroupCore
{
    /// <summary>
    /// The pay item database (PID) and the AECMERGE unit-of-measure list the palette and Common read.
    /// </summary>
    public class PayItemDBUtility
    {
        public static PayitemDatabase PID { get; set; }

        /// <summary>
        /// Forwards to PID.Instance, so PID must be set before this is read.
        /// </summary>
        public static PayitemDatabase pid => PID.Instance;

        /// <summary>
        /// Returns "EA" when the number is not found or when any lookup throws.
        /// </summary>
        public static string GetUnitOfMeasureFromAECMerge(string payitemnumber)
        {
            try
            {
                Common.AECObjects.PayItem payitem = Program.aecdb.payItems.FirstOrDefault(pitem => pitem.payItemID.ID == payitemnumber);
                return payitem is null ? "EA" : payitem.unitOfMeasure.units;
            }
            catch (Exception)
            {
                return "EA";
            }
        }

        /// <summary>
        /// Reads the location set by ConfigureAECMergeDatabaseLocation, else the state kit's AECMERGE.XML; null when
        /// the file is missing or unreadable.
        /// </summary>
        public static AECMergeDatabase InitializeAECMergeDatabase()
        {
            string path = Properties.Settings.Default.userAECMergeDatabaseLocation;
            if (string.IsNullOrWhiteSpace(path)) path = Program.GetAECMergePathAndFileName;
            try
            {
                using (TextReader reader = new StreamReader(path))
                {
                    return (AECMergeDatabase)new XmlSerializer(typeof(AECMergeDatabase)).Deserialize(reader);
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("InitializeAECMergeDatabase: " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// The location set by ConfigurePayItemDatabaseLocation when that file exists, else the one Entity Manager
        /// keeps in the registry (value "Custom"); empty when neither is set.
        /// </summary>
        public static string GetPIDDatabaseLocation()
        {
            string configured = Properties.Settings.Default.userPayItemDatabaseLocation;
            if (!string.IsNullOrWhiteSpace(configured) && File.Exists(configured)) return configured;

            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(Program.PIDHiveKeyPath, false))
            {
                string result = key?.GetValue("Custom") as string;
                return string.IsNullOrWhiteSpace(result) ? string.Empty : result;
            }
        }
    }
}

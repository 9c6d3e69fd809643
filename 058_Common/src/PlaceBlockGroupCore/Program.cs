/*
 * Holds process-wide values for the plugin: folder and file names, a settings-save handler and the
 * static paths built from them. Kit paths start from the organization folder returned by
 * OrganizationUtility and add one level at a time: Data, then Blocks or Pay Item Data, then
 * AECMERGE.XML. The company and log folders sit under the user's application data folder and are
 * created on demand.
 */
using Common;
using Common.AECObjects;
using Microsoft.Win32;
using PlaceBlockGroupCore.Properties;
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.IO;
using System.Xml.Serialization;

namespace PlaceBlockGroupCore
{
    public class Program
    {
        #region Public Fields
        public static readonly string CompanyFolderName = "Renvoto";
        public static readonly string LogsFolderName = "Logs";
        public static readonly string LoggerUtilityFileName = "FDOTPBGC3D.LOG";
        public static readonly string EnglishReadablePluginName = "CIVIL 3D PLACE BLOCK GROUP";

        public static readonly string PIDHiveKeyPath = @"SOFTWARE\VB and VBA Program Settings\PELTELINEntityManager\Database";
        #endregion

        #region Properties
        public static AECMergeDatabase aecdb { get; set; }
        #endregion

        #region Public Methods
        /// <summary>
        /// Matches the PropertyChangedEventHandler signature so it can be subscribed to a change
        /// event. It ignores its arguments and saves all user settings on each change.
        /// </summary>
        public static void SaveSettings(object sender, PropertyChangedEventArgs e)
        {
            Settings.Default.Save();
        }
        #endregion

        #region Public Static Props
        public static AppSettings settings = null;

        /// <summary>
        /// Each getter calls OrganizationUtility again, so a changed organization is picked up on
        /// the next access.
        /// </summary>
        public static string GetStateKitFolder
        { get { return OrganizationUtility.GetPELTELINOrganization(); } }
        public static string GetStateKitDataFolder
        { get { return Path.Combine(OrganizationUtility.GetPELTELINOrganization(), "Data"); } }
        public static string GetStateKitBlocksFolder
        { get { return Path.Combine(GetStateKitDataFolder, "Blocks"); } }

        public static string GetStateKitPayItemFolder
        { get { return Path.Combine(GetStateKitDataFolder, "Pay Item Data"); } }
        /// <summary>
        /// Example: with organization folder X this gives X\Data\Pay Item Data\AECMERGE.XML.
        /// </summary>
        public static string GetAECMergePathAndFileName
        { get { return Path.Combine(GetStateKitPayItemFolder, "AECMERGE.XML"); } }

        /// <summary>
        /// Reading this property creates the Logs folder as a side effect.
        /// </summary>
        public static string GetLogFilePath
        { get { return Path.Combine(GetAndEnsureLoggerFolder(), LoggerUtilityFileName); } }
        private static string AppDataFolderPath
        { get { return System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData); } }

        #endregion

        #region Public Static Methods
        /// <summary>
        /// Directory.CreateDirectory does nothing when the folder already exists and also creates
        /// missing parent folders, so both methods can be called repeatedly.
        /// </summary>
        public static string GetAndEnsureCompanyFolder()
        {
            string folder = Path.Combine(AppDataFolderPath, CompanyFolderName);
            Directory.CreateDirectory(folder);
            return folder;
        }
        public static string GetAndEnsureLoggerFolder()
        {
            string folder = Path.Combine(
                AppDataFolderPath
                , CompanyFolderName
                , LogsFolderName);

            Directory.CreateDirectory(folder);
            return folder;
        }
        #endregion
    }
}

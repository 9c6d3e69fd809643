using System.Windows.Interop;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Common;

using Window = System.Windows.Window;

namespace PlaceBlockGroupCore
{
    public partial class ApplicationStartup
    {
        /// <summary>
        /// This will set the location of the pay item database in the user settings.
        /// </summary>
        /// <param name="payItemDatabaseLocation"></param>
        public void ConfigurePayItemDatabaseLocation(string payItemDatabaseLocation)
        {
            // Save the last settings if any were changed in a previous instance of PBG.
            LoggerUtility.Log("PELTELIN ConfigurePayItemDatabaseLocation STARTED");
            Properties.Settings.Default.PropertyChanged -= Program.SaveSettings;
            Properties.Settings.Default.PropertyChanged += Program.SaveSettings;
            // Set after the handler is attached, so this change is saved at once.
            Properties.Settings.Default.userPayItemDatabaseLocation = payItemDatabaseLocation;
            
        }
        /// <summary>
        /// If this value is established then it will be used instead of setting the value manually via interop.
        /// </summary>
        /// <param name="aecMergeDatabaseLocation"></param>
        public void ConfigureAECMergeDatabaseLocation(string aecMergeDatabaseLocation)
        {
            // Save the last settings if any were changed in a previous instance of PBG.
            LoggerUtility.Log("PELTELIN ConfigureAECMergeDatabaseLocation STARTED");
            // Same remove-then-add pattern, so the assignment below fires the save exactly once.
            Properties.Settings.Default.PropertyChanged -= Program.SaveSettings;
            Properties.Settings.Default.PropertyChanged += Program.SaveSettings;
            Properties.Settings.Default.userAECMergeDatabaseLocation = aecMergeDatabaseLocation;
        }
    }
}

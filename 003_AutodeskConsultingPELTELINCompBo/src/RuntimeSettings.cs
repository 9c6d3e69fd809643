using System;
using System.IO;
using DAT = Autodesk.AutoCAD.DatabaseServices;
using ACADAPP = Autodesk.AutoCAD.ApplicationServices.Application;
using System.Reflection;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// Holds the options a run uses: the pay item source, label layer, text style and size, and
    /// where quantity workbooks go.
    /// </summary>
    public class RuntimeSettings
    {
        #region Properties

        /// <summary>
        /// The location of the Pay Item Database File.  This may be in an internal sturcute, 
        /// no external file access may be required.
        /// </summary>
        public String PayItemDatabase { get; set; }


        /// <summary>
        /// Whether or not to automatically select all labels found to which to add area lables.
        /// </summary>
        public Boolean AutoSelectAddLabels { get; set; }


        /// <summary>
        /// Whether or not to automatically select all hatches found to which to generate
        /// the report.
        /// </summary>
        public Boolean AutoSelectGenrateReport { get; set; }


        /// <summary>
        /// The AutoCAD LayerId on which to add all labels.  This value is ignored if 
        /// this.AutoselectAddLabels is False.
        /// </summary>
        public DAT.ObjectId LayerId { get; set; }


        /// <summary>
        /// The AutoCAD TextStyle to use when adding all labels.  This value is ignored if 
        /// this.AutoselectAddLabels is False.
        /// </summary>
        public DAT.ObjectId TestStyleId { get; set; }

        
        /// <summary>
        /// The AutoCAD ObjectId of Alignment to use when interrogating objects.
        /// This value is ignored if this.AutoselectGenrateReport is False
        /// </summary>
        public DAT.ObjectId AlignmentId { get; set; }


        /// <summary>
        /// The height of the text to use when adding all labels.
        /// </summary>
        public Double TextHeight { get; set; }


        /// <summary>
        /// The rotation of the text to use when adding all labels.
        /// </summary>
        public Double TextRotation { get; set; }


        public String SourceXml { get; set; }


        public String QTOTargetFolder { get; set; }


        /// <summary>
        /// Returns the template folder, an empty string when it can't be found, or the raw assembly
        /// location when that location is empty or names no existing file. Callers treat any empty
        /// result as "install root not found".
        /// </summary>
        public static String GetXLSFilePath()
        {
            string codeBase;
            
            try
            {
                codeBase = System.Reflection.Assembly.GetExecutingAssembly().Location;                
            }

            catch
            {
                // A failure reading the assembly location is reported as an empty path rather than
                // thrown.
                return "";
            }


            if (codeBase != "")
            {
                FileInfo info = new FileInfo(codeBase);
                if (info.Exists)
                {
                    // Combining the assembly file path with "..\..\..\" climbs three levels
                    // counting the file name itself, so the result is two folders above the one
                    // holding the assembly.
                    DirectoryInfo di = new DirectoryInfo(Path.Combine(System.Reflection.Assembly.GetExecutingAssembly().Location, @"..\..\..\"));
                    string path = di.FullName;
                    // Backslashes are doubled before the configured relative path is appended, so
                    // the returned string contains "\\" separators; Windows path APIs accept
                    // these.
                    path = path.Replace(@"\", @"\\");
                    path = path + Properties.Settings.Default.XLSPath ;
                   DirectoryInfo fi = new DirectoryInfo(path);
                   // Only an existing folder is returned, so a bad configured path shows up as an
                   // empty result and not as a missing template later on.
                   if (fi.Exists)
                   {
                       return path;
                   }
                   else
                   {
                       return "";
                   }

                }
            }

            return codeBase;
        }


        #endregion


    }
}

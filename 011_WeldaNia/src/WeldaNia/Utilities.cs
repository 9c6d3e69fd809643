using System;
using System.Collections.Generic;
using System.IO;

namespace WeldaNia
{
    /// <summary>
    /// Provides a variety of utility functions that apply to the BRIRINIX Electronic Delivery process.
    /// </summary>
    public static class Utilities
    {
        /// <summary>
        /// Returns true if a string is numeric
        /// </summary>
        /// <param name="stringToTest">the string to be tested</param>
        public static bool IsNumeric(string stringToTest)
        {
            // int.TryParse uses the current culture and rejects values beyond Int32, so a long
            // digit string such as "12345678901" returns false.
            int value;
            return int.TryParse(stringToTest,out value);
        }

        /// <summary>
        /// Returns true if a string is decimal
        /// </summary>
        /// <param name="stringToTest">the string to be tested</param>
        public static bool IsDecimal(string stringToTest)
        {
            decimal value;
            // decimal.TryParse uses the current culture, so a comma may count as a group or
            // decimal separator depending on the machine.
            return decimal.TryParse(stringToTest, out value);
        }

        /// <summary>
        /// Returns true if a string is integer.integer
        /// </summary>
        /// <param name="stringToTest">the string to be tested</param>
        public static bool IsDecimalFormat(string stringToTest)
        {
            // Only the first dot is used; for "1.2.3" the part after it is "2.3", which fails
            // IsNumeric and gives false.
            int decimalPos = stringToTest.IndexOf(".");
            string decimalPart = "";
            // The dot must sit at index 1 to 5, so the whole part has one to five characters; ".5"
            // and "123456.7" both return false.
            if ((decimalPos > 0) && (decimalPos < 6))
            {
                string wholePart = stringToTest.Substring(0, decimalPos);
                decimalPart = stringToTest.Substring(decimalPos + 1);
                // Each part goes through int.TryParse, so signs and surrounding spaces are
                // accepted, as in "-1.5", while "1.-5" is accepted too.
                if (Utilities.IsNumeric(wholePart) && Utilities.IsNumeric(decimalPart))
                {
                    return true;
                }
            }
            
            return false;
        }

        /// <summary>
        /// Returns the value of a key within a given path of the HKEY_LOCAL_MACHINE registry hive
        /// </summary>
        /// <param name="regPath">The path of the key</param>
        /// <param name="keyName">The name of the key</param>
        public static string ReadFromLocalMachineRegistry(string regPath, string keyName)
        {
            string regValue = "";
            try
            {
                // OpenSubKey returns null for a missing path; the call below then throws and the
                // catch returns the empty string.
                Microsoft.Win32.RegistryKey readKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(regPath);
                // Value kinds other than DWord and String leave the result empty, and a missing
                // value name throws and is caught the same way.
                switch (readKey.GetValueKind(keyName))
                {
                    /**** strictly speaking, not need to specify DWord in code since we are assigning it to a string and a cast is possible. It's just here as an example ***/
                    case Microsoft.Win32.RegistryValueKind.DWord: 
                        regValue = ((Int32)readKey.GetValue(keyName)).ToString();
                        break;
                    case Microsoft.Win32.RegistryValueKind.String:
                        regValue = ((string)readKey.GetValue(keyName));
                        break;
                }
            }
           catch (Exception )
           {
               // Every failure, including a missing key or a failed cast, reads as an empty
               // string, so callers cannot tell "absent" from "empty".
               return regValue;
           }
            return regValue;
        }

        /// <summary>
        /// Writes a key and value within a given sub-path within the HKEY_LOCAL_MACHINE registry hive
        /// </summary>
        /// <param name="regPath">The path of the key</param>
        /// <param name="keyName">The name of the key</param>
        /// <param name="keyValue">The value of the key</param>
        public static void WriteToLocalMachineRegistry(string regPath, string keyName, string keyValue)
        {
            // CreateSubKey opens the path for writing and creates it when missing; under
            // HKEY_LOCAL_MACHINE this usually needs elevated rights, and failures are not caught
            // here.
            Microsoft.Win32.RegistryKey writeKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(regPath);
            bool entryFound = false;
            foreach (string valueName in writeKey.GetValueNames())
            {
                if (valueName == keyName)
                {
                    entryFound = true;
                    break;
                }
            }
            // An existing value keeps its stored kind, so a DWord stays a DWord; Convert.ToInt32
            // throws on non-numeric text.
            if (entryFound == true)
            {
                // Existing values of any other kind are left unchanged.
                switch (writeKey.GetValueKind(keyName))
                {
                    case Microsoft.Win32.RegistryValueKind.DWord:
                        {
                            writeKey.SetValue(keyName, Convert.ToInt32(keyValue), Microsoft.Win32.RegistryValueKind.DWord);
                            break;
                        }
                    case Microsoft.Win32.RegistryValueKind.String:
                        {
                            writeKey.SetValue(keyName, keyValue, Microsoft.Win32.RegistryValueKind.String);
                            break;
                        }
                }
            }
            else
            {
                // A new value is written with the kind inferred from a string, which is a REG_SZ
                // string.
                writeKey.SetValue(keyName, keyValue);
            }
        }

        /// <summary>
        /// Returns the value of a key within a given path of the HKEY_CURRENT_USER registry hive
        /// </summary>
        /// <param name="regPath">The path of the key</param>
        /// <param name="keyName">The name of the key</param>
        public static string ReadFromUserRegistry(string regPath, string keyName)
        {
            string regValue = "";
            try
            {
                // Same rules as the local machine read: a missing path, a missing value or an
                // unexpected kind all give an empty string.
                Microsoft.Win32.RegistryKey readKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regPath);
                switch (readKey.GetValueKind(keyName))
                {
                    /**** strictly speaking, not need to specify DWord in code since we are assigning it to a string and a cast is possible. It's just here as an example ***/
                    case Microsoft.Win32.RegistryValueKind.DWord:
                        regValue = ((Int32)readKey.GetValue(keyName)).ToString();
                        break;
                    case Microsoft.Win32.RegistryValueKind.String:
                        regValue = ((string)readKey.GetValue(keyName));
                        break;
                }
            }
            catch
            {
                return regValue;
            }
            return regValue;
        }

        /// <summary>
        /// Writes a key and value within a given sub-path within the HKEY_CURRENT_USER registry hive
        /// </summary>
        /// <param name="regPath">The path of the key</param>
        /// <param name="keyName">The name of the key</param>
        /// <param name="keyValue">The value of the key</param>
        public static void WriteToUserRegistry(string regPath, string keyName, string keyValue)
        {
            // Same write rules as the local machine version, applied to HKEY_CURRENT_USER.
            Microsoft.Win32.RegistryKey writeKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regPath);
            
            bool entryFound = false;
            
            foreach(string valueName in writeKey.GetValueNames())
            {
                if(valueName == keyName)
                    {
                        entryFound = true;
                        break;
                    }
            }
            if (entryFound == true)
            {
                switch(writeKey.GetValueKind(keyName))
                {
                    case Microsoft.Win32.RegistryValueKind.DWord:
                        {
                            writeKey.SetValue(keyName, Convert.ToInt32(keyValue), Microsoft.Win32.RegistryValueKind.DWord);
                            break;
                        }
                    case Microsoft.Win32.RegistryValueKind.String:
                        {
                            writeKey.SetValue(keyName, keyValue, Microsoft.Win32.RegistryValueKind.String);
                            break;
                        }
                }
            }
            else
            {
                writeKey.SetValue(keyName, keyValue);
            }
        }

        /// <summary>
        /// Writes an exception message to the specified log file.
        /// If the path to the log file does not exist then it will be created.
        /// </summary>
        /// <param name="logFilePath">The path to the log file that the message will be written to</param>
        /// <param name="logMessage">The message to be written to the log file</param>
        /// <param name="e">The exception that will be logged (Optional)</param>
        public static void WriteToLogFile(string logFilePath, string logMessage, Exception e = null)
        {
            // The folder is created first because StreamWriter does not create missing
            // directories.
            FileInfo fileInfo = new FileInfo(logFilePath);
            
            if(fileInfo.Directory.Exists == false)
            {
                fileInfo.Directory.Create();
            }

            // Opened in append mode, so each call adds a block of stamp, message, optional
            // exception text and a blank line.
            using (var logStreamWriter = new StreamWriter(logFilePath, true))
            {
                // Both parts use the current culture's long time and long date formats, so the
                // header text varies by machine settings.
                logStreamWriter.WriteLine("{0} {1}", System.DateTime.Now.ToLongTimeString(), System.DateTime.Now.ToLongDateString());
                logStreamWriter.WriteLine("Message: {0}", logMessage);
                if(e != null)
                {
                    logStreamWriter.WriteLine("Exception: {0}", e.Message);
                }
                logStreamWriter.WriteLine("");
            }
        }

        /// <summary>
        /// Returns the components xml object for Sheet Uploads.
        /// </summary>
        public static ComponentsXMLData GetDefaultSheetComponents()
        {
            System.Xml.XmlReader xmlReader = null;
            try
            {
                // The resource name is the default namespace plus the folder and file name;
                // renaming any of them makes this stream null and the reader creation throws.
                Stream stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("WeldaNia.XML_Files.ComponentDefinitions.xml");
                ComponentsXMLData componentsXMLData = new ComponentsXMLData();
                xmlReader = System.Xml.XmlReader.Create(stream);
                // Moves the reader into the root so the loop only reads Component elements that
                // follow it.
                xmlReader.ReadToFollowing("Components");

                while (xmlReader.ReadToFollowing("Component"))
                {
                    ComponentsXMLData.ComponentData currentComponentData = new ComponentsXMLData.ComponentData();
                    currentComponentData.ReferrenceId = xmlReader.GetAttribute("ref_id");
                    currentComponentData.ComponentName = xmlReader.GetAttribute("name");
                    currentComponentData.DefaultPrefix = xmlReader.GetAttribute("prefix");
                    componentsXMLData.ComponentsList.Add(currentComponentData);
                }
                xmlReader.Close();
                return componentsXMLData;
            }
            catch (Exception e)
            {
                // If the stream was missing, xmlReader is still null here and Close throws a
                // NullReferenceException instead of rethrowing.
                xmlReader.Close();
                // "throw e" resets the stack trace to this line.
                throw e;
            }
        }

        /// <summary>
        /// Returns the Florida Counties xml object.
        /// </summary>
        public static CountiesXMLData GetFloridaCounties()
        {
            System.Xml.XmlReader xmlReader = null;
            try
            {
                Stream stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("WeldaNia.XML_Files.Counties.xml");
                CountiesXMLData countiesData = new CountiesXMLData();
                xmlReader = System.Xml.XmlReader.Create(stream);
                xmlReader.ReadToFollowing("Counties");

                while (xmlReader.ReadToFollowing("County"))
                {
                    CountiesXMLData.CountyData currentCountyData = new CountiesXMLData.CountyData();
                    currentCountyData.CountyCode = xmlReader.GetAttribute("CountyCode");
                    // ReadString returns the element's text content, which is trimmed of the
                    // whitespace around the name.
                    currentCountyData.CountyName = xmlReader.ReadString().Trim();
                    countiesData.CountiesList.Add(currentCountyData);
                }
                xmlReader.Close();
                return countiesData;
            }
            catch (Exception e)
            {
                xmlReader.Close();
                throw e;
            }
        }

        /// <summary>
        /// Returns a formatted uppercase string that represents a file's SHA1 hashcode. If an error occurs, then the exception message is returned instead.
        /// </summary>
        /// <param name="pathName">The path to the file.</param>
        public static string GetFormattedSHA1HashCode(string pathName)
        {
            string formattedHashCode = "";
            string unformattedHashCode = "";
            System.IO.FileStream fileReader = null;
            System.Security.Cryptography.SHA1CryptoServiceProvider hasher = new System.Security.Cryptography.SHA1CryptoServiceProvider();

            try
            {
                // FileShare.ReadWrite lets a file still open in another program, such as an
                // editor, be hashed.
                fileReader = new System.IO.FileStream(pathName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite);
                byte[] hash = hasher.ComputeHash(fileReader);
                fileReader.Close();
                // A SHA1 hash is 20 bytes, giving 40 hex digits once the dashes are removed; these
                // are split into five groups of 8, for example "0123ABCD-...".
                unformattedHashCode = BitConverter.ToString(hash);
                unformattedHashCode = unformattedHashCode.Replace("-", "");
                formattedHashCode = unformattedHashCode.Substring(0, 8) + "-" + unformattedHashCode.Substring(8, 8) + "-" + unformattedHashCode.Substring(16, 8) + "-" + unformattedHashCode.Substring(24, 8) + "-" + unformattedHashCode.Substring(32, 8);
                // BitConverter already gives uppercase hex, so this call keeps the result
                // uppercase without changing it.
                formattedHashCode = formattedHashCode.ToUpper();
            }
            catch (Exception e)
            {
                // Errors come back as the exception message in place of a hash, so callers must
                // not treat every return as a hash.
                return e.Message;
            }
            return formattedHashCode;
        }

        /// <summary>
        /// Returns a string in the format (MM-DD-YYYY hour:min:sec), the current date/time. This tag is usually appended to a file name.
        /// </summary>
        public static string GetDateTimeFileTag()
        {
            // DateTime.Now is read again for every part, so a call made across midnight or a
            // second boundary can mix values from two moments.
            string month = System.DateTime.Now.Month.ToString();
            string day = System.DateTime.Now.Day.ToString();
            string year = System.DateTime.Now.Year.ToString();
            
            // Pads single-digit months and days, so 3 March gives "03-03"; hour, minute and second
            // are not padded, giving "9hr 5min 7sec".
            if (month.Length == 1)
            {
                month = "0" + System.DateTime.Now.Month.ToString();
            }
            else
            {
                month = System.DateTime.Now.Month.ToString();
            }

            if (day.Length == 1)
            {
                day = "0" + System.DateTime.Now.Day.ToString();
            }
            else
            {
                day = System.DateTime.Now.Day.ToString();
            }
                        
            return "(" + month + "-" + day + "-" + year + " " + System.DateTime.Now.Hour + "hr " + System.DateTime.Now.Minute + "min " + System.DateTime.Now.Second + "sec)";
        }

        /// <summary>
        /// Returns a string in the format (hour:min:sec), the current time. This tag is usually appended to a file name.
        /// </summary>
        public static string GetTimeFileTag()
        {
            // Nothing is padded, so 09:05:07 gives "(9hr 5min 7sec)".
            return "(" + System.DateTime.Now.Hour + "hr " + System.DateTime.Now.Minute + "min " + System.DateTime.Now.Second + "sec)";
        }

        /// <summary>
        /// Returns a string in the format String YYYY/MM/DD, which is the current time.
        /// </summary>
        public static string GetDateStamp()
        {
            string month = System.DateTime.Now.Month.ToString();
            string day = System.DateTime.Now.Day.ToString();
            string year = System.DateTime.Now.Year.ToString();

            if (month.Length == 1)
            {
                month = "0" + System.DateTime.Now.Month.ToString();
            }
            else
            {
                month = System.DateTime.Now.Month.ToString();
            }

            if (day.Length == 1)
            {
                day = "0" + System.DateTime.Now.Day.ToString();
            }
            else
            {
                day = System.DateTime.Now.Day.ToString();
            }
            // Gives "2024/03/05"-style output, which GetUnformattedDateString turns into the 8
            // characters GetFormattedDateString(string) expects.
            return year + "/" + month + "/" + day;
        }

        /// <summary>
        /// Returns a string in the format String hour:min:sec.mm, which is the current time.
        /// </summary>
        public static string GetTimeStamp()
        {
            // Nothing is padded, so 09:05:07.042 gives "9:5:7.42", which is not the same as
            // GetFormattedTimeString().
            return System.DateTime.Now.Hour + ":" + System.DateTime.Now.Minute + ":" + System.DateTime.Now.Second + "." + System.DateTime.Now.Millisecond;
        }

        /// <summary>
        /// Returns the current date as a formatted string YYYY/MM/DD.
        /// </summary>
        public static string GetFormattedDateString()
        {
            string month = System.DateTime.Now.Month.ToString();
            string day = System.DateTime.Now.Day.ToString();
            string year = System.DateTime.Now.Year.ToString();

            // Same result as GetDateStamp, using PadLeft for the zero padding.
            return year + "/" + month.PadLeft(2,'0') + "/" + day.PadLeft(2,'0');
            
        }

        /// <summary>
        /// Returns the string parameter as a formatted date string YYYY/MM/DD.
        /// The string parameter must be 8 characters, eg the result of the
        /// method call GetUnformattedDateString.
        /// Otherwise an empty string("") is returned.
        /// </summary>
        public static string GetFormattedDateString(string unformattedDateStr)
        {
            // Only the length is checked, so any 8 characters are split 4/2/2 without checking
            // that they are digits.
            if (unformattedDateStr.Length == 8)
            {
                string year = unformattedDateStr.Substring(0, 4);
                string month = unformattedDateStr.Substring(4, 2);
                string day = unformattedDateStr.Substring(6, 2);
                return year + "/" + month + "/" + day;
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Returns the current time as a formatted string hr:min:sec.mm
        /// </summary>
        public static string GetFormattedTimeString()
        {
            string hours = System.DateTime.Now.Hour.ToString();
            string min = System.DateTime.Now.Minute.ToString();
            string sec = System.DateTime.Now.Second.ToString();
            string millisecs = System.DateTime.Now.Millisecond.ToString();

            // Pads to "HH:MM:SS.mmm", for example "09:05:07.042"; removing the symbols gives the 9
            // characters GetFormattedTimeString(string) expects.
            return hours.PadLeft(2, '0') + ":" + min.PadLeft(2, '0') + ":" + sec.PadLeft(2, '0') + "." + millisecs.PadLeft(3, '0');

        }

        /// <summary>
        /// Returns the string parameter as a formatted time string HH:MM:SS.mm
        /// The string parameter must be 9 characters, eg the result of the
        /// method call GetUnformattedTimeString. Otherwise an empty
        /// string ("") is returned.
        /// </summary>
        public static string GetFormattedTimeString(string unformattedTimeStr)
        {
            // Splits the 9 characters 2/2/2/3; "090507042" gives "09:05:07.042".
            if (unformattedTimeStr.Length == 9)
            {
                string hour = unformattedTimeStr.Substring(0, 2);
                string minutes = unformattedTimeStr.Substring(2, 2);
                string sec = unformattedTimeStr.Substring(4, 2);
                string milisecs = unformattedTimeStr.Substring(6, 3);
                return hour + ":" + minutes + ":" + sec + "." + milisecs;
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Returns a date as a string, which is free of symbols. The date is in the format YYYYMMDD
        /// Use this method with GetUnformattedTimeString to store a unique key
        /// </summary>
        public static string GetUnformattedDateString(string formattedDateStr)
        {
            // "2024/03/05" becomes "20240305"; an unpadded date gives fewer than 8 characters and
            // cannot be turned back.
            return formattedDateStr.Replace("/", "");
        }
        
        /// <summary>
        ///  Returns the formated time string without the symbols
        /// </summary>
        public static string GetUnformattedTimeString(string formattedTimeStr)
        {
            // "09:05:07.042" becomes "090507042".
            return formattedTimeStr.Replace(":", "").Replace(".", "");
        }

        /// <summary>
        /// Obtains a list of the sub directories of the project directory which have a proper BRIRINIX project structure.
        /// This will pick up both strung projects and singular projects. The list will be passed to the GUI's validator.
        /// </summary>
        public static List<string> GetStrungProjectDirectories(string projectPath)
        {
            List<string> strungProjectsList = new List<string>();
            if(Directory.Exists(projectPath))
            {
                DirectoryInfo directoryInfo = new DirectoryInfo(projectPath);
                // Only immediate subfolders are checked; the project path itself is not, and
                // folders deeper down are not searched.
                foreach(DirectoryInfo current in directoryInfo.GetDirectories())
                {
                    if (IsValidProjectStructure(current.FullName) == true)
                    {
                        strungProjectsList.Add(current.FullName);
                    }
                }
            }
            return strungProjectsList;
        }

        /// <summary>
        /// Determines if the path is a strung project, this means that the project contains sub-projects.
        /// Returns true if there are sub-directories each which contain proper BRIRINIX project structure.
        /// </summary>
        public static bool IsStrungProject(string projectPath)
        {
            if (Directory.Exists(projectPath))
            {
                DirectoryInfo directoryInfo = new DirectoryInfo(projectPath);
                // Returns true as soon as one subfolder has a valid structure; the other
                // subfolders are not checked.
                foreach (DirectoryInfo current in directoryInfo.GetDirectories())
                {
                    if (IsValidProjectStructure(current.FullName) == true)
                        {
                            // we found at least one... thus this is a strung project
                            return true;
                        }
                }
            }

            // none of the sub-directories were good
            return false;
        }

        /// <summary>
        /// Determines if a path is an BRIRINIX Project. Determines if:
        /// 1) the project directory exists
        /// 2) the _meta_info sub-directory exists
        /// 3) the _meta_info\projectId.xml file exists
        /// 4) the _meta_info\manifest.xml file exists,
        /// </summary>
        /// <param name="projectPath"></param>
        /// <returns>true if project path is a valid BRIRINIX project structure</returns>
        public static bool IsValidProjectStructure(string projectPath)
        {
            // Paths are joined with a backslash, so a projectPath ending in "\\" gives a double
            // separator, which Windows accepts.
            if (Directory.Exists(projectPath) == true
                 && Directory.Exists(projectPath + "\\_meta_info") == true
                 && File.Exists(projectPath + "\\_meta_info\\projectId.xml") == true
                 && File.Exists(projectPath + "\\_meta_info\\manifest.xml") == true)
            {
                return true;
            }
            return false;
        }

    }
}

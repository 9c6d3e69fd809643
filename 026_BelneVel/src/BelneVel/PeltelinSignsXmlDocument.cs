/*
 * Loads the XML settings file at Program.PeltelinSignsXmlPath into a static XmlDocument that other
 * classes read through Doc. Init creates a new document, then checks that the file exists, loads
 * it and checks for an ApplicationSettings root, in that order. At the first failure it logs a
 * message and returns null; otherwise it returns the loaded document.
 */
using System;
using System.IO;
using System.Xml;

namespace BelneVel
{
    public static class PeltelinSignsXmlDocument
    {
        public static XmlDocument Doc { get; set; }

        public static XmlDocument Init()
        {
            Doc = new XmlDocument();
            // With no resolver the loader does not fetch external DTDs or entities that the file
            // refers to.
            Doc.XmlResolver = null;

            if (!IsDocPathFound)
            {
                LoggerUtility.Log("Unable to find and load Peltelin.Signs.xml");
                return null;
            }

            if (!LoadPeltelinSignsXmlDocument())
            {
                LoggerUtility.Log("Unable to load Peltelin.Signs.xml");
                return null;
            }

            if (!IsValidPeltelinSignsXmlDocument)
            {
                LoggerUtility.Log("Incorrect format. Root node [ApplicationSettings] is missing.");
                return null;
            }

            if (!IsPeltelinSignsXmlDocLoaded)
            {
                LoggerUtility.Log("Peltelin.Signs.xml did not load.");
                return null;
            }

            return Doc;

        }

        public static bool IsPeltelinSignsXmlDocLoaded => Doc != null;

        public static bool IsDocPathFound => File.Exists(Program.PeltelinSignsXmlPath);

        /// <summary>
        /// Requires Doc to be assigned; Init assigns it before reaching this check.
        /// </summary>
        public static bool IsValidPeltelinSignsXmlDocument => Doc.SelectSingleNode("/ApplicationSettings") != null;

        /// <summary>
        /// Loads the file into the existing Doc. On any of the listed exception types it writes the
        /// message to the console and returns false; other exception types reach the caller.
        /// </summary>
        public static bool LoadPeltelinSignsXmlDocument()
        {
            try
            {
                Doc.Load(Program.PeltelinSignsXmlPath);
                return true;
            }
            catch (XmlException ex)
            {
                Console.WriteLine($"XmlException: {ex.Message}");
            }
            catch (ArgumentNullException ex)
            {
                Console.WriteLine($"ArgumentNullException: {ex.Message}");
            }
            catch (ArgumentException ex)
            {
                Console.WriteLine($"ArgumentException: {ex.Message}");
            }
            catch (PathTooLongException ex)
            {
                Console.WriteLine($"PathTooLongException: {ex.Message}");
            }
            catch (IOException ex)
            {
                Console.WriteLine($"IOException: {ex.Message}");
            }
            catch (UnauthorizedAccessException ex)
            {
                Console.WriteLine($"UnauthorizedAccessException: {ex.Message}");
            }
            catch (NotSupportedException ex)
            {
                Console.WriteLine($"NotSupportedException: {ex.Message}");
            }
            catch (System.Security.SecurityException ex)
            {
                Console.WriteLine($"SecurityException: {ex.Message}");
            }
            return false;
        }
    }

}

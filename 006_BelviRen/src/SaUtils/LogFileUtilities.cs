/*
 * Collects log entries in memory under a key that is also a file path relative to the drawing or
 * assembly folder, and writes each key's entries out as text lines. Append skips an entry whose
 * unique tag has already been seen under the same key. WriteFile and WriteAllFiles resolve the key
 * to a full path, make sure the folder exists, and replace the message placeholders. Two static
 * dictionaries hold the entries and the seen tags, are shared by every caller, and are always
 * cleared together. The file also defines event arguments that carry a point id and a vector.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Windows;
using System.Xml.Serialization;
using System.Security.AccessControl;
using System.Security.Principal;


namespace BelviRen.SaUtils
{
    public static class LogFileUtilities
    {
        /// <summary>
        /// The key's list is created even when logEntry is null, so ContainsKey then reports true
        /// while ContainsEntries reports false. Entries with a blank UniqueIdTag are always added.
        /// For tagged entries, a second "A" under the same key is dropped, but "A" under another
        /// key is still kept.
        /// </summary>
        public static void Append(string key, LogFileEntry logEntry)
        {
            if (!_logEntries.ContainsKey(key))
            {
                _logEntries.Add(key, new List<LogFileEntry>());
            }

            if (logEntry != null)
            {
                bool abAdd = true;

                if (!string.IsNullOrWhiteSpace(logEntry.UniqueIdTag))
                {
                    bool abAddToIdList = false;
                    if (_UniquePostIds.ContainsKey(key))
                    {
                        if (_UniquePostIds[key].Contains(logEntry.UniqueIdTag))
                        {
                            abAdd = false;
                        }
                        else
                        {
                            abAddToIdList = true;
                        }
                    }
                    else
                    {
                        _UniquePostIds.Add(key, new List<string>());
                        abAddToIdList = true;
                    }

                    if (abAddToIdList)
                    { 
                        _UniquePostIds[key].Add(logEntry.UniqueIdTag);
                    }
                }

                if (abAdd)
                {
                    _logEntries[key].Add(logEntry);
                }
            }
        }


        public static void WriteAllFiles()
        {
            // The keys are not removed inside the loop, because changing the dictionary while
            // enumerating Keys would throw; both dictionaries are emptied afterwards instead.
            foreach (string key in _logEntries.Keys)
            {
                WriteFile(key, false);
            }
            _logEntries.Clear();
            _UniquePostIds.Clear();
        }

        public static void WriteFile(string key, bool remove = true)
        {
            if (_logEntries.ContainsKey(key))
            {
                List<LogFileEntry> entries = _logEntries[key];
                // A key with no entries writes nothing, so any existing file for that key stays as
                // it is.
                if (entries.Count > 0)
                {
                    try
                    {
                        string filename = key.ResolveRelativePath();
                        if (filename.VerifyPath(true))
                        {
                            // Each message's "[@sa]" becomes the subassembly name and "[@ts]"
                            // becomes the timestamp text. File.WriteAllLines replaces the whole
                            // file rather than appending to it.
                            string[] lines = entries.Select(lfe => lfe.Message.Replace("[@sa]", lfe.SubassemblyName).Replace("[@ts]", lfe.TimeStamp.ToString())).ToArray<string>();
                            File.WriteAllLines(filename, lines);
                        }
                    }
                    catch (Exception)
                    {
                        //nothing to do
                    }
                }
                // Removing the key also drops its seen tags, so a later Append with an old tag is
                // accepted again.
                if (remove)
                {
                    _logEntries.Remove(key);
                    if (_UniquePostIds.ContainsKey(key))
                    {
                        _UniquePostIds.Remove(key);
                    }
                }
            }
        }

        public static void DeleteFile(string key)
        {

            try
            {
                string filename = key.ResolveRelativePath();
                // Passing false means the folder is only checked and never created just to delete
                // a file.
                if (filename.VerifyPath(false))
                {
                    File.Delete(filename);
                }
            }
            catch (Exception)
            {
                //nothing to do
            }
        }

        public static string DwgName { get; set; }

        /// <summary>
        /// DwgName takes priority, and the executing assembly's location is used when it is blank.
        /// For example, with DwgName "C:\p\x.dwg" and the key "logs\a.txt", the result is
        /// "C:\p\logs\a.txt". Path.Combine returns an absolute key unchanged, and GetFullPath
        /// collapses any ".." segments.
        /// </summary>
        public static string ResolveRelativePath(this string relativePath)
        {
            string filename = null;
            if (!string.IsNullOrWhiteSpace(DwgName))
            {
                filename = DwgName;
            }
            if (string.IsNullOrWhiteSpace(filename))
            {
                filename = System.Reflection.Assembly.GetExecutingAssembly().Location;
            }

                string basepath = Path.GetDirectoryName(filename);
                return Path.GetFullPath(Path.Combine(basepath, relativePath));
        }

        /// <summary>
        /// Returns true only when the folder of the path exists, or when it is created here while
        /// MakeNewDirectories is true. Any exception, such as an access error, gives false.
        /// </summary>
        public static bool VerifyPath(this string path, bool MakeNewDirectories)
        {
            bool bCanWrite = false;
            string dir = Path.GetDirectoryName(path);
            try
            {
                if (Directory.Exists(dir))
                {
                    bCanWrite = true;
                }
                else
                {
                    if (MakeNewDirectories)
                    {
                        Directory.CreateDirectory(dir);
                        if (Directory.Exists(dir))
                        {
                            bCanWrite = true;
                        }
                    }
                }
            }
            catch
            {
                bCanWrite = false;
            }

            return bCanWrite;
        }

        public static IEnumerable<string> GetKeys()
        {
            // The live key collection is returned, so adding or removing keys while a caller
            // enumerates it will throw.
            return _logEntries.Keys;
        }


        public static bool ContainsKey(string key)
        {
            return _logEntries.ContainsKey(key);
        }

        public static bool ContainsEntries(string key)
        {
            if(!_logEntries.ContainsKey(key))
            {
                return false;
            }
            return _logEntries[key].Count > 0;
        }

        public static void Clear(string key)
        {
            if (_logEntries.ContainsKey(key))
            {
                _logEntries.Remove(key);
            }
            if (_UniquePostIds.ContainsKey(key))
            {
                _UniquePostIds.Remove(key);
            }
        }

        public static void ClearAll()
        {
            _logEntries.Clear();
            _UniquePostIds.Clear();
        }

        private static Dictionary<string, List<LogFileEntry>> _logEntries = new Dictionary<string, List<LogFileEntry>>();
        /// <summary>
        /// Seen tags are kept per key and are cleared along with that key's entries.
        /// </summary>
        private static Dictionary<string, List<string>> _UniquePostIds = new Dictionary<string, List<string>>();
    }


    public class UpdateVectorEventArgs : EventArgs
    {
        private string _PointId = "-1"; //Id of -1 means that this is a location for the origin of the sa, not an equipment connection point
        private Vector _VectFromOrigin = new Vector();

        /// <summary>
        /// The constructor always sets the id, so the "-1" default only holds if a caller passes
        /// it.
        /// </summary>
        public UpdateVectorEventArgs(string id, Vector vector) : base()
        {
            _PointId = id;
            _VectFromOrigin = vector;
        }
        
        public string PointId
        {
           get { return _PointId;}
           set { _PointId = value;}
        }

        public Vector VectFromOrigin
        {
            get {return _VectFromOrigin;}
            set {_VectFromOrigin = value;}
        }
    }


}

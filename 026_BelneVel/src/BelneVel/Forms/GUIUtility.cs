/*
 * Wraps the Microsoft.Win32 save, open and folder dialogs so callers get back a plain path string,
 * where an empty string means cancel or failure. Each method builds a new dialog, uses the
 * caller's starting location only when it exists on disk, shows the dialog modally and reads the
 * chosen path. No state is kept between calls.
 */
using Microsoft.Win32;
using System;
using System.IO;

namespace BelneVel.Forms
{
    public static class GUIUtility
    {
        public static string SaveFile(string title, string initDirectory, string filter, string defaultExtension)
        {
            SaveFileDialog fileDialog = new SaveFileDialog();
            fileDialog.Title = title;
            fileDialog.DefaultExt = defaultExtension;
            fileDialog.Filter = filter;
            fileDialog.AddExtension = true;
            if (!string.IsNullOrEmpty(initDirectory))
            {
                if (Directory.Exists(initDirectory))
                    fileDialog.InitialDirectory = initDirectory;
            }
            // ShowDialog returns a nullable bool, and GetValueOrDefault treats both false and null
            // as a cancel, which gives the empty string.
            if (fileDialog.ShowDialog().GetValueOrDefault())
                return fileDialog.FileName;
            else
                return string.Empty;
        }

        public static string OpenFile(string title, string path, string filter, bool multiSelect = false)
        {
            OpenFileDialog fileDialog = new OpenFileDialog();
            fileDialog.Title = title;
            fileDialog.Multiselect = multiSelect;
            if (!string.IsNullOrEmpty(path))
            {
                // A file path opens the dialog in that file's folder and a folder path opens it in
                // that folder; a path that is neither is ignored.
                if (File.Exists(path))
                    fileDialog.InitialDirectory = Path.GetDirectoryName(path);
                else if (Directory.Exists(path))
                    fileDialog.InitialDirectory = path;
            }
            fileDialog.Filter = filter;
            fileDialog.RestoreDirectory = true;
            if (fileDialog.ShowDialog().GetValueOrDefault())
            {
                // With multiSelect on, only FileName, the first chosen file, is returned.
                return fileDialog.FileName;
            }
            return string.Empty;
        }

        public static string BrowseLocalFolder(string StartInFolder)
        {
            string result;
            try
            {
                OpenFolderDialog openFolderDialog = new OpenFolderDialog();
                openFolderDialog.RootDirectory = StartInFolder;
                if (!openFolderDialog.ShowDialog().GetValueOrDefault())
                {
                    result = string.Empty;
                }
                else
                {
                    string text = openFolderDialog.FolderName;
                    // A trailing backslash is added so a file name can be appended directly, e.g.
                    // C:\Data becomes C:\Data\; an empty name is left unchanged.
                    if (text.Length > 0 && text[text.Length - 1] != '\\')
                    {
                        text += "\\";
                    }
                    result = text;
                }
            }
            catch (Exception ex)
            {
                // Any exception is logged and reported as an empty string, the same result as a
                // cancel.
                LoggerUtility.LogEx(ex);
                result = string.Empty;
            }
            return result;
        }
    }
}

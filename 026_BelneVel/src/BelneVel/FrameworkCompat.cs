// What the plug-in calls from newer .NET and net48 lacks: ArgumentNullException.ThrowIfNull, SHA256.HashData and
// WPF's OpenFolderDialog (handed on to the WinForms folder dialog).
using System;
using System.Security.Cryptography;

namespace BelneVel
{
    internal static class FrameworkCompat
    {
        extension(ArgumentNullException)
        {
            public static void ThrowIfNull(object argument, string paramName = null)
            {
                if (argument == null) throw new ArgumentNullException(paramName);
            }
        }

        extension(SHA256)
        {
            public static byte[] HashData(byte[] source)
            {
                using (SHA256 sha = SHA256.Create())
                    return sha.ComputeHash(source);
            }
        }
    }
}

namespace Microsoft.Win32
{
    internal sealed class OpenFolderDialog
    {
        public string RootDirectory { get; set; }

        public string FolderName { get; private set; } = string.Empty;

        public bool? ShowDialog()
        {
            using (var dialog = new System.Windows.Forms.FolderBrowserDialog { SelectedPath = RootDirectory ?? string.Empty })
            {
                if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK) return false;
                FolderName = dialog.SelectedPath;
                return true;
            }
        }
    }
}

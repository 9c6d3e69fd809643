/*
 * Returns a local folder path, taken from an environment variable when it is set, else from a
 * local-machine registry value, else an empty string.
 */
using Microsoft.Win32;
using System;

namespace Common
{
    class OrganizationUtility
    {
        private static string Civil3DLocalFolderFromEnv =>
            System.Environment.GetEnvironmentVariable("PELTELIN2027.C3D.LOCAL");

        public static string GetPELTELINOrganization()
        {
            // Any non-null value wins, even an empty one, so the registry is then never read.
            if (Civil3DLocalFolderFromEnv != null)
                return Civil3DLocalFolderFromEnv;

            var key = Registry.LocalMachine.OpenSubKey("Software\\PELTELIN\\PELTELIN2027.C3D");

            if (key == null)
                return string.Empty;

            var path = key.GetValue("PELTELIN2027.C3D.LOCAL") as string;

            if (string.IsNullOrWhiteSpace(path))
                return string.Empty;

            return path;
        }
    }
}

/*
 * Finds the local organization folder path from the PELTELIN2027.C3D.LOCAL environment variable,
 * falling back to the same-named value under the local machine registry key, else an empty string.
 */
namespace BelneVel
{
    using Microsoft.Win32;

    internal class OrganizationUtility
    {
        private static string Civil3DLocalFolderFromEnv => System.Environment.GetEnvironmentVariable("PELTELIN2027.C3D.LOCAL");

        public static string GetPELTELINOrganization()
        {
            // Any non-null value wins, even an empty string.
            if (Civil3DLocalFolderFromEnv != null)
                return Civil3DLocalFolderFromEnv;

            RegistryKey key = Registry.LocalMachine
                .OpenSubKey(@"Software\PELTELIN\PELTELIN2027.C3D");

            if (key == null)
                return string.Empty;

            string path = key.GetValue("PELTELIN2027.C3D.LOCAL") as string;

            return string.IsNullOrWhiteSpace(path)
                ? string.Empty
                : path;
        }
    }
}

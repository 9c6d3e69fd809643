/*
 * Returns the organization setting from the environment variable named by keyEnvironment,
 * otherwise from a value of the same name under a local machine registry subkey, otherwise an
 * empty string.
 */
using System;
using Microsoft.Win32;

namespace Common
{
    class OrganizationUtility
    {
        private const string keyEnvironment = "PELTELIN2027.C3D.LOCAL";

        private static string Civil3DLocalFolderFromEnv
        {
            get => Environment.GetEnvironmentVariable(keyEnvironment);
        }

        public static string GetPELTELINOrganization()
        {
            // Environment variable first
            if (Civil3DLocalFolderFromEnv != null) return Civil3DLocalFolderFromEnv;

            // Registry key next
            using (var registryKey = Registry.LocalMachine.OpenSubKey(@"Software\PELTELIN\PELTELIN2027.C3D"))
            {
                // A missing subkey, a non-string value or a blank value all give an empty string,
                // never null.
                if (registryKey == null) return string.Empty;

                var orgValue = registryKey.GetValue(keyEnvironment) as string;

                if (orgValue == null) return string.Empty;
                if (string.IsNullOrWhiteSpace(orgValue)) return string.Empty;
                return orgValue;
            }
        }
    }
}

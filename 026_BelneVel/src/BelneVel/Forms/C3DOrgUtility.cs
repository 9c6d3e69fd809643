using Microsoft.Win32;
using System;

namespace BelneVel.Forms
{
    /// <summary>
    /// Resolves the organisation setting from the environment first, then the machine registry,
    /// returning an empty string when none is found.
    /// </summary>
    public static class C3DOrgUtility
    {
        public static string FDOTORDOrganizationForC3D()
        {
            string peltelinOrg = string.Empty;
            // The versioned variable wins over the plain one; both must be non-empty to be used.
            peltelinOrg = Environment.GetEnvironmentVariable("PELTELIN_ORGANIZATION_10.10");
            if (!string.IsNullOrEmpty(peltelinOrg))
            {
                return peltelinOrg;
            }
            peltelinOrg = Environment.GetEnvironmentVariable("PELTELIN_ORGANIZATION");
            if (!string.IsNullOrEmpty(peltelinOrg))
            {
                return peltelinOrg;
            }
            // The unversioned registry key is checked before the versioned one, the reverse of the
            // environment order, and a key whose value is missing or not a string is passed over.
            RegistryKey registryKey = Registry.LocalMachine.OpenSubKey("Software\\PELTELIN\\PELTELIN_CONNECT");
            if (registryKey != null)
            {
                peltelinOrg = registryKey.GetValue("PELTELIN_ORGANIZATION") as string;
                if (!string.IsNullOrEmpty(peltelinOrg))
                {
                    return peltelinOrg;
                }
            }
            registryKey = Registry.LocalMachine.OpenSubKey("Software\\PELTELIN\\PELTELIN_CONNECT_10.10");
            if (registryKey != null)
            {
                return registryKey.GetValue("PELTELIN_ORGANIZATION") as string ?? string.Empty;
            }
            return string.Empty;
        }
    }
}

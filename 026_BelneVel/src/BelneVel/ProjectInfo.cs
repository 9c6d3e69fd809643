/*
 * Reports company, product and file version strings from the executing assembly on each access,
 * with nothing cached. The name getters fall back to built-in defaults when the assembly lacks the
 * matching attribute, while the version comes from the Win32 version resource of the file at the
 * assembly's location.
 */
namespace BelneVel
{
    using Common;
    using System.Diagnostics;
    using System.Linq;
    using System.Reflection;

    public static class ProjectInfo
    {
        public static string companyname
        {
            get
            {
                string company = @"Example Highway Authority";
                Assembly projAssembly = Assembly.GetExecutingAssembly();
                // Takes the first company attribute if there is one; if it is present but holds an
                // empty string, that empty string is returned instead of the default.
                AssemblyCompanyAttribute? companyAttribute = projAssembly.GetCustomAttributes(typeof(AssemblyCompanyAttribute), false)
                                                                        .OfType<AssemblyCompanyAttribute>()
                                                                        .FirstOrDefault();

                if (companyAttribute != null)
                    company = companyAttribute.Company;

                return company;
            }
        }

        public static string productname
        {
            get
            {
                string product = @"PeltelinSignsC3D";
                Assembly projAssembly = Assembly.GetExecutingAssembly();
                AssemblyProductAttribute? productAttribute = projAssembly.GetCustomAttributes(typeof(AssemblyProductAttribute), false)
                                                                        .OfType<AssemblyProductAttribute>()
                                                                        .FirstOrDefault();

                if (productAttribute != null)
                    product = productAttribute.Product;

                return product;
            }
        }

        public static string VersionName
        {
            get
            {
                Assembly projAssembly = Assembly.GetExecutingAssembly();
                // FileVersion is null when the file carries no version resource, so callers may
                // receive null.
                FileVersionInfo myFileVersionInfo = FileVersionInfo.GetVersionInfo(projAssembly.Location);

                return myFileVersionInfo.FileVersion;
            }
        }
    }
}

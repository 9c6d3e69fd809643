/*
 * Rewrites a profile .arg file in place so hard-coded C: paths point to a new root. UpdateArgFile
 * picks the Civil3D or Acad file under that root and reads it whole. It then overwrites the file,
 * replacing six casings of the old escaped path with the uppercased escaped root.
 */
using System;
using System.IO;

namespace UpdatePELTELINProfile
{
    class UpdatePELTELINCivil3DArgFile 
    {
        // Find drive path strings and replace with drive parameter from args[0]
        static string pattern1 = @"c:\\peltelin2027.c3d\\";
        /// <summary>
        /// Replace is case-sensitive, so each casing needs its own pattern; the doubled backslashes
        /// match the escaped form stored in the file.
        /// </summary>
        static string pattern2 = @"c:\\PELTELIN2027.c3d\\";
        static string pattern3 = @"c:\\PELTELIN2027.C3D\\";
        static string pattern4 = @"C:\\peltelin2027.c3d\\";
        static string pattern5 = @"C:\\PELTELIN2027.c3d\\";
        static string pattern6 = @"C:\\PELTELIN2027.C3D\\";

        static string C3DArgFilePath = @"\Support\Profiles\PELTELIN2027C3D.arg";
        static string AcadArgFilePath = @"\Support\Profiles\PELTELIN2027Acad.arg";


        public static void UpdateArgFile(string replacement, string platform)
        {
            string targetArgFilePath = "";

            string profileString = "";
            // Any platform value other than exactly "Civil3D" selects the Acad file.
            if (platform == "Civil3D")
            {
                targetArgFilePath = C3DArgFilePath;
            }
            else
            {
                targetArgFilePath = AcadArgFilePath;
            }
            // The path is built from the unescaped root, e.g. "D:\Tel" gives
            // "D:\Tel\Support\Profiles\PELTELIN2027C3D.arg".
            string argFilePath = replacement + targetArgFilePath;


            // Read text from file
            using (StreamReader sr = new StreamReader(argFilePath))
            {
                // The reader must be closed before the writer below opens the same file, since
                // opening it truncates the contents.
                profileString = sr.ReadToEnd();
            };


            // Format replacement as escape chracters
            replacement = replacement.Replace("\\", @"\\") + @"\\";


            //Write revised text to file 
            using (StreamWriter sw = new StreamWriter(argFilePath))
            {
                // Backslashes are doubled before this, so "D:\Tel" becomes "D:\\TEL\\", keeping
                // the separator that each pattern ends in.
                string replacedString = profileString.Replace(pattern1, replacement.ToUpper());
                replacedString = replacedString.Replace(pattern2, replacement.ToUpper());
                replacedString = replacedString.Replace(pattern3, replacement.ToUpper());
                replacedString = replacedString.Replace(pattern4, replacement.ToUpper());
                replacedString = replacedString.Replace(pattern5, replacement.ToUpper());
                replacedString = replacedString.Replace(pattern6, replacement.ToUpper());
                sw.Write(replacedString);
            };

        }
    }
}

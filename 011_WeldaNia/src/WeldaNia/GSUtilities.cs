/*
 * Turns images, JPEG and PostScript files into PDF or PostScript by running external converters
 * and Ghostscript from the utilities directory that PELTELINAutoCADEnvironment supplies. Raster
 * images go to JPEG, then JPEG goes to PostScript through a generated batch file, then Ghostscript
 * renders PDF. Intermediate files live in the shared Ghostscript temp directory and are deleted
 * after each conversion. The gsDebug flag switches every external run to a visible window that
 * pauses and is waited for without limit; otherwise runs are hidden and bounded by a timeout.
 * Paths are copied into static fields once, when the type is first used.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Diagnostics;
using System.Windows.Forms;
using System.IO;

namespace WeldaNia
{
    public class GSUtilities
    {
        private static string pelteLinAppsUtlDirectory = PELTELINAutoCADEnvironment.AppsUtlDirectory;

        private static string fDOTGSLibDirectory     = PELTELINAutoCADEnvironment.GSLibDirectory;
        private static string fDOTGSCommandString    = PELTELINAutoCADEnvironment.GSCommandString;
        private static string fDOTGSCommandDebug     = PELTELINAutoCADEnvironment.GSCommandDebug;
        private static string fDOTGSTempDirectory    = PELTELINAutoCADEnvironment.GSTempDirectory;

        /// <summary>
        /// gsTimeout counts seconds for converter batch runs (1000 * 60 = 60000 ms). gsTimeoutPDF
        /// counts minutes for Ghostscript runs (1000 * 60 * 15 = 900000 ms).
        /// </summary>
        private static int gsTimeout = 60;
        private static int gsTimeoutPDF = 15;
        /// <summary>
        /// When true, WaitForExit returns at its next 333 ms check instead of running out the
        /// timeout. A converter batch that is still running is then killed.
        /// </summary>
        private static bool stopProcessing = false;
        /// <summary>
        /// When off, processes are hidden, timed and the batch file is removed. When on, console
        /// windows show echo, the current directory and a Pause, are waited for with no limit, and
        /// ps.bat stays in the temp directory.
        /// </summary>
        private static bool gsDebug = false;

        //File Conversion
        public static bool CreateProjectPDF(string projectRootDir, List<string> inputFileList)
        {
            // The merge is handed off whole. The method returns true whenever this call returns,
            // so failures reach the caller only as exceptions.
            PDFUtilities.CreateProjectPDF(projectRootDir, inputFileList);
            return true;
        }
        /// <summary>
        /// Returns a PDF path: a new file in the temp directory for convertible types, or the input
        /// path itself for any other extension, including .pdf.
        /// </summary>
        public static string ConvertFile2PDF(string sFilePath)
        {
            string sFilename = Path.GetFileNameWithoutExtension(sFilePath);
            string sExt = Path.GetExtension(sFilePath);
            string sOutfileJpg = Path.Combine(fDOTGSTempDirectory, sFilename + ".jpg");
            string sOutfilePs = Path.Combine(fDOTGSTempDirectory, sFilename + ".ps");
            string sOutfileTemp = Path.Combine(fDOTGSTempDirectory, sFilename + ".pdf");

            // Example: site.png becomes temp\site.jpg through the 2J converter, then temp\site.ps
            // through JP, then temp\site.pdf through Ghostscript. The .jpg and .ps are then
            // deleted and temp\site.pdf is returned. Inputs with the same base name in different
            // folders map to the same temp files.
            switch (sExt.ToLower())
            {
                case ".bmp":
                case ".dib":
                case ".rle":
                case ".gif":
                case ".png":
                case ".tga":
                case ".tif":
                case ".tiff":
                case ".wmf":
                case ".psd":
                case ".psp":
                case ".clp":
                case ".jp2":
                case ".jpc":
                case ".j2k":
                case ".jpx":
                case ".j2c":
                    ExecuteConvertFileCommandBatch(GetConvertAppExecutionPath("2J"), "s=\"" + sFilePath + "\" d=\"" + fDOTGSTempDirectory + "\" -ov");
                    // The ">" sends the converter's standard output into the .ps file. This works
                    // because the line runs inside ps.bat rather than as a direct process.
                    ExecuteConvertFileCommandBatch(GetConvertAppExecutionPath("JP"), "-a -q -p p11x17 \"" + sOutfileJpg + "\" > \"" + sOutfilePs + "\"");
                    ConvertPS2PDF(sOutfilePs, sOutfileTemp);
                    break;
                case ".jpeg":
                case ".jpg":
                case ".jpe":
                    ExecuteConvertFileCommandBatch(GetConvertAppExecutionPath("JP"), "-a -q -p p11x17 \"" + sFilePath + "\" > \"" + sOutfilePs + "\"");
                    ConvertPS2PDF(sOutfilePs, sOutfileTemp);
                    break;
                case ".ps":
                    ConvertPS2PDF(sFilePath, sOutfileTemp);
                    break;
                default:
                    // Unsupported extensions skip both conversion and cleanup, and the caller gets
                    // its own path back.
                    sOutfileTemp = sFilePath;
                    return sOutfileTemp;


            }

            if (File.Exists(sOutfileJpg))
            {
                File.Delete(sOutfileJpg);
            }

            if (File.Exists(sOutfilePs))
            {
                File.Delete(sOutfilePs);
            }

            return sOutfileTemp;


        }
        /// <summary>
        /// Uses the same dispatch as ConvertFile2PDF but stops at PostScript. The .ps result stays
        /// in the temp directory for the caller and only the intermediate .jpg is removed; a .ps or
        /// unknown extension returns the input path.
        /// </summary>
        public static string ConvertFile2PS(string sFilePath)
        {
            string sFilename = Path.GetFileNameWithoutExtension(sFilePath);
            string sExt = Path.GetExtension(sFilePath);
            string sOutfileJpg = Path.Combine(fDOTGSTempDirectory, sFilename + ".jpg");
            string sOutfilePs = Path.Combine(fDOTGSTempDirectory, sFilename + ".ps");

            switch (sExt.ToLower())
            {
                case ".bmp":
                case ".dib":
                case ".rle":
                case ".gif":
                case ".png":
                case ".tga":
                case ".tif":
                case ".tiff":
                case ".wmf":
                case ".psd":
                case ".psp":
                case ".clp":
                case ".jp2":
                case ".jpc":
                case ".j2k":
                case ".jpx":
                case ".j2c":
                    ExecuteConvertFileCommandBatch(GetConvertAppExecutionPath("2J"), "s=\"" + sFilePath + "\" d=\"" + fDOTGSTempDirectory + "\" -ov");
                    ExecuteConvertFileCommandBatch(GetConvertAppExecutionPath("JP"), "-a -q -p p11x17 \"" + sOutfileJpg + "\" > \"" + sOutfilePs + "\"");

                    break;
                case ".jpeg":
                case ".jpg":
                case ".jpe":
                    ExecuteConvertFileCommandBatch(GetConvertAppExecutionPath("JP"), "-a -q -p p11x17 \"" + sFilePath + "\" > \"" + sOutfilePs + "\"");
                    break;
                case ".pdf":
                    // The output PostScript path comes first and the source PDF second, matching
                    // ConvertPDF2PS(PSName, PDFName).
                    ConvertPDF2PS(sOutfilePs, sFilePath);
                    break;
                default:
                    sOutfilePs = sFilePath;
                    return sOutfilePs;


            }

            if (File.Exists(sOutfileJpg))
            {
                File.Delete(sOutfileJpg);
            }
            return sOutfilePs;
        }
        public static void ConvertPDF2PS(string PSName, string PDFName)
        {
            string sOptions = "";

            // Without -dBATCH, Ghostscript stays at its prompt after processing, which suits the
            // debug console. With it, the process exits so the timed wait can end.
            if (gsDebug)
            {
                sOptions = "-dNOPAUSE -sPAPERSIZE=ledger -sDEVICE=pswrite";
            }
            else
            {
                sOptions = "-dNOPAUSE -sPAPERSIZE=ledger -dBATCH -sDEVICE=pswrite";
            }
            // Options travel in the GS_OPTIONS environment variable; only the output and input
            // file names are passed as arguments.
            ExecuteConvertFileCommandGS("-sOutputFile=\"" + PSName + "\" \"" + PDFName + "\"", sOptions);
        }
        public static void ConvertPS2PDF(string PSName, string PDFName)
        {
            string sOptions = "";

            if (gsDebug)
            {
                sOptions = "-dNOPAUSE -sPAPERSIZE=ledger -sDEVICE=pdfwrite";
            }
            else
            {
                sOptions = "-dNOPAUSE  -sPAPERSIZE=ledger -dBATCH -sDEVICE=pdfwrite";
            }
            // Example arguments: -sOutputFile="temp\site.pdf" "temp\site.ps".
            ExecuteConvertFileCommandGS("-sOutputFile=\"" + PDFName + "\" \"" + PSName + "\"", sOptions);
        }
        //File Conversion


        private static string GetConvertAppExecutionPath(string sFileType)
        {
            string sPath = "";
            bool isPath = false;
            // Codes match case-insensitively. GS and DB name executables, GF and GL name
            // directories, and 2J and JP name the image converters, all below the utilities
            // directory. An unknown code leaves sPath empty, and the FileInfo below then throws
            // ArgumentException.
            switch (sFileType.ToUpper())
            {
                case "GS":
                    sPath = Path.Combine(pelteLinAppsUtlDirectory, "gs\\gswin32c.exe");
                    break;
                case "DB":
                    sPath = Path.Combine(pelteLinAppsUtlDirectory, "gs\\gswin32.exe");
                    break;
                case "GF":
                    sPath = Path.Combine(pelteLinAppsUtlDirectory, "gs\\fnt");
                    isPath = true;
                    break;
                case "GL":
                    sPath = Path.Combine(pelteLinAppsUtlDirectory, "gs\\lib");
                    isPath = true;
                    break;
                case "2J":
                    sPath = Path.Combine(pelteLinAppsUtlDirectory, "b2j\\2jpeg.exe");
                    break;
                case "JP":
                    sPath = Path.Combine(pelteLinAppsUtlDirectory, "j2p\\jpeg2ps.exe");
                    break;
            }

            // FullName resolves a relative utilities directory against the current directory. The
            // quotes keep a path containing spaces as one token on the batch line.
            if (isPath)
            {
                DirectoryInfo di = new DirectoryInfo(sPath);
                sPath = di.FullName;
            }
            else
            {
                FileInfo fi = new FileInfo(sPath);
                sPath = fi.FullName;
            }
            return "\"" + sPath + "\"";
        }
        /// <summary>
        /// Writes a single command line to temp\ps.bat, overwriting any earlier copy, and runs it.
        /// Every call uses that same file name, so two conversions running at once would overwrite
        /// each other's batch.
        /// </summary>
        private static void ExecuteConvertFileCommandBatch(string Command, string Arguments)
        {
            string sFilePS = Path.Combine(fDOTGSTempDirectory, "ps.bat");
            try
            {
                // If the temp directory cannot be created, the conversion is skipped silently and
                // the caller goes on to look for outputs that were never written.
                if (!Directory.Exists(fDOTGSTempDirectory))
                {
                    Directory.CreateDirectory(fDOTGSTempDirectory);
                }
            }
            catch (Exception)
            {
                return;
            }
            using (StreamWriter sw = new StreamWriter(sFilePS, false))
            {
                if (gsDebug)
                {
                    sw.WriteLine("echo on");
                    sw.WriteLine("cd");
                }

                sw.WriteLine(EscapeBatchPercent(Command + " " + Arguments));

                if (gsDebug)
                {
                    sw.WriteLine("Pause");
                }
            }

            Process p = new Process();

            p.StartInfo.FileName = sFilePS;

            if (gsDebug)
            {
                p.StartInfo.UseShellExecute = true;
                p.StartInfo.CreateNoWindow = false;
            }
            else
            {
                p.StartInfo.UseShellExecute = false;
                p.StartInfo.CreateNoWindow = true;
            }

            p.Start();

            if (gsDebug)
            {
                p.WaitForExit();
            }
            else
            {
                WaitForExit(p, 1000 * gsTimeout);
            }

            // This is reached after the debug wait, after the roughly 60 s bound runs out, or when
            // stopProcessing is set. A batch process still alive is ended here, before its file is
            // deleted.
            if (!p.HasExited)
            {
                p.Kill();
            }

            if (!gsDebug)
            {
                FileInfo psFile = new FileInfo(sFilePS);
                if (psFile.Exists)
                {
                    psFile.Delete();
                }
            }
        }
        /// <summary>
        /// Runs Ghostscript with GS_LIB and GS_OPTIONS set for that run only. In debug these go
        /// into a visible batch that also lists the whole environment with SET before running and
        /// pausing; otherwise they are set on the start info of a hidden direct launch.
        /// </summary>
        private static void ExecuteConvertFileCommandGS(string arguments, string options)
        {
            if (gsDebug)
            {

                string sFilePS = Path.Combine(fDOTGSTempDirectory,"ps.bat");
                using (StreamWriter sw = new StreamWriter(sFilePS))
                {
                    sw.WriteLine("echo on");
                    sw.WriteLine("cd");
                    sw.WriteLine("SET GS_OPTIONS=" + options);
                    sw.WriteLine("SET GS_LIB=" + fDOTGSLibDirectory);
                    sw.WriteLine("SET");
                    sw.WriteLine(EscapeBatchPercent(fDOTGSCommandDebug + " " + arguments));
                    sw.WriteLine("Pause");

                }
                Process p = new Process();
                p.StartInfo.FileName = "\"" + sFilePS + "\"";
                p.StartInfo.CreateNoWindow = false;
                p.StartInfo.WindowStyle = ProcessWindowStyle.Normal;
                p.StartInfo.UseShellExecute = true;
                p.Start();
                p.WaitForExit();
            }
            else
            {  
                ProcessStartInfo gsinfo = new ProcessStartInfo();
                // EnvironmentVariables takes effect only when UseShellExecute is false, as set
                // below. The child inherits the rest of this process's environment.
                gsinfo.EnvironmentVariables.Add("GS_LIB", fDOTGSLibDirectory);
                gsinfo.EnvironmentVariables.Add("GS_OPTIONS", options);
                gsinfo.FileName = fDOTGSCommandString;
                gsinfo.Arguments = arguments;
                gsinfo.CreateNoWindow = true;
                gsinfo.WindowStyle = ProcessWindowStyle.Hidden;
                gsinfo.UseShellExecute = false;
                Process p = new Process();
                p.StartInfo = gsinfo;
                p.Start();
                // Waits up to about 15 minutes and returns then, whether or not Ghostscript has
                // finished.
                WaitForExit(p, 1000 * 60 * gsTimeoutPDF);
            }
        }
        /// <summary>
        /// Example: a%b%.png becomes a%%b%%.png, which the batch interpreter reads back as
        /// a%b%.png.
        /// </summary>
        private static string EscapeBatchPercent(string line)
        {
            // A batch file expands %...% sequences; doubling keeps path text literal.
            return line.Replace("%", "%%");
        }
        /// <summary>
        /// Polls in 333 ms slices so that stopProcessing is noticed between waits. Returns true
        /// when the process has exited or processing was stopped, and false when time runs out.
        /// </summary>
        private static bool WaitForExit(Process p, int TimeToWait)
        {
            // Each pass adds 334 (i + 333, then i++). For 60000 ms that gives 180 passes (i = 1,
            // 335, ..., 59787) and at most 180 × 333 = 59940 ms of waiting.
            for (int i = 1; i <= TimeToWait; i = i + 333, i++)
            {
                p.WaitForExit(333);
                if ((stopProcessing | p.HasExited))
                {
                    return true;
                }
            }
            return false;
        }

    }
}

using System;
using System.IO;
using System.Windows.Forms;

namespace EvneDex
{
    /// <summary>
    /// Static, process-wide log writer with indentation that tracks method nesting.
    /// </summary>
    internal class Logging
    {

        //Output file
        internal static StreamWriter LogFileWriter = null;

        //logfile path
        internal static string LogFilePath = "";

        //Indents 
        internal static int Indents = 0;

        /// <summary>Closes the log file.</summary>
        internal static void CloseDocument()
        {
            if (LogFileWriter == null)
            {
                return;
            }

            LogFileWriter.Flush();
            LogFileWriter.Close();
            LogFileWriter = null;
        }

        /// <summary>Opens a log file, create it if needed</summary>
        /// <param name="logFilePath">Log file path</param>
        internal static void CreateDocument(string logFilePath)
        {
            try
            {
                LogFilePath = logFilePath;

                // Indentation restarts at zero for each new log file.
                Indents = 0;

                //Delete the file if it already exists.
                if (System.IO.File.Exists(LogFilePath))
                {
                    System.IO.File.Delete(LogFilePath);
                }

                string strLine;

                strLine = "ApplicationLogging";
                strLine += " date=\"" + System.DateTime.Now.ToLongDateString() + "\"";
                strLine += " time=\"" + System.DateTime.Now.ToLongTimeString() + "\"";
                strLine += "\r\n";

                //clear similar file
                Logging.SaveToFile(strLine, LogFilePath);

                //add additional lines to file
                FileInfo file = new FileInfo(LogFilePath);
                // Later writes go through this appending writer, which stays open until
                // CloseDocument.
                LogFileWriter = file.AppendText();
            }
            catch (Exception logError)
            {
                MessageBox.Show(logError.Message);
                // On failure the writer stays null, so every later log call does nothing.
                LogFilePath = "";
            }
        }

        /// <summary>Save the current, string based information to the logfile</summary>
        /// <param name="string_to_save">string to save</param>
        /// <param name="textfile_fullpath">file write path (full) to save to</param>
        internal static void SaveToFile(string string_to_save, string textfile_fullpath)
        {
            //textfile_fullpath - include '.txt' for file extension...    Ex: 'C:\MyTextFile.txt '
            FileInfo file = new FileInfo(textfile_fullpath);
            // Overwrites any existing file at that path.
            StreamWriter writer = file.CreateText();
            writer.Write(string_to_save);
            writer.Flush();
            writer.Close();
            writer = null;
            file = null;
        }

        /// <summary>Change INDENT to reflect that we are entering a new method</summary>
        /// <param name="fileName">file containing method</param>
        /// <param name="methodName">name of new method</param>
        internal static void NewMethod(string fileName, string methodName)
        {
            try
            {
                //dont print if the logger doesnt exist...
                if (LogFileWriter == null)
                {
                    return;
                }

                String strLine = "";

                //Add the indentation spaces to the string
                //lead with a '|' to allow better indent identification/navigation in Notepad++
                for (int i = 0; i < Indents; i++)
                {
                    strLine += "|  "; // Ex: '|  |  POC'
                }

                //Add method name and a new line with the indentation
                strLine = strLine + "|- " + methodName + " [" + fileName + "]\r\n";

                //Write to LogFileWriter
                LogFileWriter.Write(strLine);

                //Increment indentations as we have just ENTERED A NEW method
                Indents++;
            }
            catch
            {
                //ignore this error, its not worth stopping the logger while it is in the middle of a log.
            }
        }

        /// <summary>Add message string to log file</summary>
        /// <param name="logEntry">Log entry</param>
        internal static void Entry(string logEntry)
        {
            try
            {
                //dont print if the logger doesnt exist...
                if (LogFileWriter == null)
                {
                    return;
                }

                //add an EOL to log entry
                logEntry = logEntry + "\r\n";

                String strLine = "";

                //Add the indentation spaces to the string
                for (int i = 0; i < Indents; i++)
                {
                    strLine += "|  ";
                }


                //add the log entry to the indentation spaces.
                strLine = strLine + logEntry;

                //Write to LogFileWriter
                LogFileWriter.Write(strLine);
            }
            catch
            {
                //ignore this error, its not worth stopping the logger while it is in the middle of a log.
            }
        }

        /// <summary>Decrement indents - as the method has completed</summary>
        internal static void Finished()
        {
            try
            {
                //dont print if the logger doesnt exist...
                if (LogFileWriter == null)
                {
                    return;
                }

                // Nothing stops this going negative; a negative count just writes no indent.
                Indents--;
            }
            catch
            {
                //ignore this error, its not worth stopping the logger while it is in the middle of a log.
            }
        }
    }
}

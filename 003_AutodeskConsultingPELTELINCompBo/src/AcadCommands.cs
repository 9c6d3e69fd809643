/*
 * Loads as an AutoCAD extension and registers the plugin's report commands. On load it points
 * Common.Logging at a log4net adapter, unless a real adapter is already set, then fetches the
 * shared static logger. Each command builds a fresh form or report manager, runs it, and logs the
 * outcome. Any exception is caught, logged and shown to the user. The commands and Terminate rely
 * on Initialize having run first, because only Initialize assigns the logger.
 */
using System;
using System.Windows.Forms;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Geometry;
using Exception = System.Exception;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
  /// <summary>
  /// Commands which are registered with the AutoCAD API
  /// </summary>
  public class AcadCommands : IExtensionApplication
  {
    #region Class Member Variables
    /// <summary>
    /// Null until Initialize assigns it, after the adapter is chosen. Every command, including its
    /// catch block, calls through it.
    /// </summary>
    private static Common.Logging.ILog _logger = null;
    public static RuntimeSettings RuntimeSettings = new RuntimeSettings();
    #endregion

    #region IExtensionApplication

    /// <summary>
    /// IExtensionApplication.Initialize()
    /// </summary>
    void IExtensionApplication.Initialize()
    {
      this.InitializeLogging();
      AcadUtils.WriteMessage("PELTELIN CompBooksManager Loaded.");
      // Fetched after InitializeLogging so the logger comes from the adapter set there, not from
      // whatever adapter was active before.
      _logger = Common.Logging.LogManager.GetLogger(typeof(AcadCommands));
      _logger.Debug("IExtensionApplication.Initialize");
    }
    /// <summary>
    /// Initialize logging
    /// </summary>
    private void InitializeLogging()
    {
      // Replaces only a missing or no-op adapter, so an adapter that is already configured stays
      // in place.
      if (Common.Logging.LogManager.Adapter == null ||
           Common.Logging.LogManager.Adapter is Common.Logging.Simple.NoOpLoggerFactoryAdapter)
      {
        System.Collections.Specialized.NameValueCollection properties = new System.Collections.Specialized.NameValueCollection();
        // With FILE-WATCH, log4net is configured from the file and watches it, so edits to it
        // apply without reloading AutoCAD.
        properties["configType"] = "FILE-WATCH";
        properties["configFile"] = this.FindLoggingConfigurationFile();
        Common.Logging.LogManager.Adapter = new Common.Logging.Log4Net.Log4NetLoggerFactoryAdapter(properties);
      }
    }
    /// <summary>
    /// Find the logging configuration file
    /// </summary>
    private string FindLoggingConfigurationFile()
    {
      string configFile = string.Empty;
      // Allow the configuration file to be over-ridden if one exists in the
      // same directory as the executing DLLs.
      System.Reflection.Assembly assembly = System.Reflection.Assembly.GetExecutingAssembly();
      // CodeBase is a file URI. Its LocalPath gives the DLL's file-system path, and that path's
      // directory is searched for an overriding config file.
      Uri uri = new Uri(assembly.CodeBase);
      System.IO.FileInfo fileInfo = new System.IO.FileInfo(uri.LocalPath);
      if (System.IO.File.Exists(fileInfo.Directory + "/peltelinCompBooksLog4net.config"))
      {
        configFile = fileInfo.Directory + "/peltelinCompBooksLog4net.config";
      }
      // If no configuration file found, use the hard-coded default location.
      if (!string.IsNullOrEmpty(configFile))
      {
        return configFile;
      }
      else
      {
        // Returned without checking that the file exists. The adapter receives this path
        // unchanged.
        return "C:\\PELTELIN2012.C3D\\APPS\\Compbooks\\peltelinCompBooksLog4net.config";
      }
    }

    /// <summary>
    /// IExtensionApplication.Terminate()
    /// </summary>
    void IExtensionApplication.Terminate()
    {
      _logger.Debug("IExtensionApplication.Terminate");
    }

    #endregion

    #region Commands

    #region Quantity Take-off (QTO) Reports

    /// <summary>
    /// Peltelin_CompBooksReport command
    /// </summary>
    [CommandMethod("Peltelin_CompBooksReport")]
    public void PeltelinCompBooksReport()
    {
      try
      {
        _logger.Info("Beginning Peltelin_CompBooksReport");
        QTOReportSelectorForm rf = new QTOReportSelectorForm();
        // ShowDialog blocks until the form closes, so the "Finished" entry marks when the form
        // closed.
        rf.ShowDialog();
        _logger.Info("Finished Peltelin_CompBooksReport");
      }
      catch (Exception ex)
      {
        _logger.Error("Error caugh in Peltelin_CompBooksReport", ex);
        // Catching here keeps the failure from reaching AutoCAD. The user sees only the message,
        // and the full exception goes to the log.
        Program.ShowErrorMessage(ex.Message);
      }
    }

    #endregion

    #region Backuplinear.xls report
    /// <summary>
    /// Peltelin_LinearBackupReport
    /// </summary>
    [CommandMethod("Peltelin_LinearBackupReport")]
    public void PeltelinLinearBackupReport()
    {
      try
      {
        _logger.Info("Beginning Peltelin_LinearBackupReport");
        // A new manager is created on each run, so no report state carries over from one command
        // call to the next.
        LinearBackupReportManager rf = new LinearBackupReportManager();
        rf.GenerateReport();
        _logger.Info("Finished Peltelin_LinearBackupReport");
      }
      catch (Exception ex)
      {
        _logger.Error("Error caugh in Peltelin_LinearBackupReport", ex);
        Program.ShowErrorMessage(ex.Message);
      }
    }

    /// <summary>
    /// Peltelin_LinearBackupReport with no spreadsheet creation
    /// </summary>
    [CommandMethod("Peltelin_LinearBackupReport_AddLabels")]
    public void PeltelinLinearBackupReportAddLabels()
    {
      try
      {
        _logger.Info("Beginning Peltelin_LinearBackupReport_AddLabels");
        LinearBackupReportManager rf = new LinearBackupReportManager();
        rf.AddLabels();
        _logger.Info("Finished Peltelin_LinearBackupReport_AddLabels");
      }
      catch (Exception ex)
      {
        _logger.Error("Error caugh in Peltelin_LinearBackupReport_AddLabels", ex);
        Program.ShowErrorMessage(ex.Message);
      }
    }

    /// <summary>
    /// Peltelin_LinearBackupReport then spreadsheet creation
    /// </summary>
    [CommandMethod("Peltelin_LinearBackupReportAddLabelsAndReport")]
    public void PeltelinLinearBackupReportAddLabelsAndReport()
    {
      try
      {
        LinearBackupReportManager rf = new LinearBackupReportManager();
        // The report is generated only when AddLabels returns true. On false, the command ends
        // without a message or a log entry. This command writes no Info entries on either path.
        if (rf.AddLabels())
        {
          rf.GenerateReport();
        }
      }
      catch (Exception ex)
      {
        // This message names the AddLabels command, so log entries from the combined command read
        // as coming from Peltelin_LinearBackupReport_AddLabels.
        _logger.Error("Error caugh in Peltelin_LinearBackupReport_AddLabels", ex);
        Program.ShowErrorMessage(ex.Message);
      }
    }
    #endregion

    #endregion

  }
}

// Test helper: the palette is WPF, which Mono lacks, so these commands do what its parts do before and between the commands
// it sends, through the same plain classes: the start (PeltelinSigns.Initialize without its windows), the settings boxes,
// the Open button (ToolboxAssembly.buttonOpen_Click) and the Entity Manager's pay item database value. NETLOAD this DLL in
// the host to try them from a script.
using System;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using BelneVel.Properties;
using Microsoft.Win32;

namespace BelneVel.Tests
{
    public class PaletteButtons
    {
        /// <summary>SIGNSPID: the pay item database file, kept where the Entity Manager keeps it.</summary>
        [CommandMethod("SIGNSPID")]
        public static void SetPayItemDatabase()
        {
            string path = Active.Editor.GetString(new PromptStringOptions("\nPay item database: ") { AllowSpaces = true }).StringResult;
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(Program.PIDHiveKeyPath))
                key.SetValue("Custom", path);
        }

        /// <summary>SIGNSPALETTE: what PeltelinSigns.Initialize does besides building the windows.</summary>
        [CommandMethod("SIGNSPALETTE")]
        public static void StartPalette()
        {
            PeltelinSigns.appSettings = new ApplicationSettings();
            PeltelinSigns.documentEvents = new DocumentEvents();
            Forms.PeltelinSignsContextMenu.AddContextMenu();
            Upgrade.Upgrade2016();
            PeltelinSigns.ImportFromDrawing();
            PeltelinSigns.InitializeDoc();
            Program.GetAndEnsureCompanyFolder();
            LoggerUtility.Initialize(Program.GetAndEnsureLoggerFolder(), Program.LoggerUtilityFileName);
            Active.InfoMessage(PeltelinSigns.appSettings.panelDefs.Count + " panel definitions, " + PeltelinSigns.Assemblies.Count + " assemblies.");
        }

        /// <summary>SIGNSSET: a setting by name, then its value (what the palette's boxes write).</summary>
        [CommandMethod("SIGNSSET")]
        public static void SetSetting()
        {
            string name = Active.Editor.GetString("\nSetting: ").StringResult;
            string value = Active.Editor.GetString(new PromptStringOptions("\nValue: ") { AllowSpaces = true }).StringResult;
            Settings.Default[name] = Convert.ChangeType(value, Settings.Default[name].GetType(), System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>SIGNSVALIDATE: the User Settings tab's Validate Blocks button.</summary>
        [CommandMethod("SIGNSVALIDATE")]
        public static void ValidateBlocks() => CellValidation.ValidateCellsAvailable(Program.PeltelinSignsXmlPath);

        /// <summary>SIGNSOPEN: an assembly file, opened as the Open button does, with its settings.</summary>
        [CommandMethod("SIGNSOPEN")]
        public static void OpenAssembly()
        {
            string path = Active.Editor.GetString(new PromptStringOptions("\nAssembly file: ") { AllowSpaces = true }).StringResult;
            SignAssembly assembly = SignAssembly.XMLOpen(path, true);
            if (assembly == null) return;
            assembly.Name += "-";
            assembly.Name = PeltelinSigns.GetNextAssemblyName(assembly.Name);
            assembly.CreatedTime = DateTime.Now;
            PeltelinSigns.SetCurAssembly(assembly);
            Active.InfoMessage("Assembly " + assembly.Name + ": " + assembly.Panels.Count + " panel(s), post " + assembly.Post.BlockName + ".");
        }
    }
}

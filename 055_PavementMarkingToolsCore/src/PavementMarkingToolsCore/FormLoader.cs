/*
 * Builds and shows the plugin's AutoCAD palette set, which hosts a WPF main control inside an
 * ElementHost, and keeps the palette's theme and size in step. MainUserForm takes one of two
 * paths. If no pay item number is given and a palette already exists, it simply shows that palette
 * again. Otherwise it disposes any previous palette, creates a new one with a GUID derived from
 * its name, loads the pay item database, builds the static controls and subscribes to system
 * variable changes. The static fields keep these objects after the method returns. Size correction
 * runs immediately, again when the dispatcher is idle, and then on a short timer.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Forms.Integration;
using Autodesk.AutoCAD.Windows;
using Common;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Autodesk.AutoCAD.ApplicationServices;
using Renvoto.Logging;

namespace PavementMarkingToolsCore
{
    public static class FormLoader
    {
        /// <summary>
        /// Mixed into the hash so that the same palette name yields the same GUID on every load.
        /// </summary>
        private static readonly Guid PaletteGuidNamespace = new Guid("ED39DB47-0DB2-4F61-9233-DE709FA1DD93");

        public static ElementHost mainHost;
        /// <summary>
        /// Joins the namespace in "N" form (32 hex digits, no hyphens) to the value with ":",
        /// hashes the result with SHA-256 and keeps the first 16 bytes; a null value hashes the
        /// same as an empty one.
        /// </summary>
        private static Guid CreateDeterministicGuid(Guid namespaceId, string value)
        {
            string payload = $"{namespaceId:N}:{value ?? string.Empty}";
            byte[] hash = System.Security.Cryptography.SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(payload));

            Span<byte> rawGuid = stackalloc byte[16];
            hash.AsSpan(0, 16).CopyTo(rawGuid);

            // Keeps the low nibble and sets the high nibble to 5, so 0xA3 becomes 0x53; with
            // Guid's byte order this puts version 5 in the string form.
            rawGuid[7] = (byte)((rawGuid[7] & 0x0F) | 0x50);
            // Forces the top two bits to 10, the RFC 4122 variant, so 0xFF becomes 0xBF.
            rawGuid[8] = (byte)((rawGuid[8] & 0x3F) | 0x80);

            return new Guid(rawGuid.ToArray());
        }
        public static PaletteSet paletteset = null;
        public static mainuserform mainUC = null;
        public static StripingControl stripingUC = null;
        public static SeparationControl separationUC = null;
        public static DivergeControl divergeUC = null;
        public static EcpUC ecpUC = null;
        public static GreenBikeLane greenBikeLaneUC = null;

        /// <summary>
        /// Any non-null pay item number always rebuilds the palette so that StripingControl
        /// receives it. isRecover forces the size and position to be reset.
        /// </summary>
        public static void MainUserForm(string payItemNumber = null, bool isRecover = false)
        {
            TextBoxSelectionBehavior.Register();

            if (payItemNumber is null)
            {
                if (paletteset is not null)
                {
                    paletteset.Visible = true;
                    mainUC.LoadStripe();
                    UIUtility.SetThemes();
                    return;
                }
            }
            var appSettings = new AppSettings();
            var versionName = appSettings.VersionName;
            // Including the version name gives each version its own palette name and therefore its
            // own GUID.
            var paletteName = $"PELTELIN Pavement Marking - {versionName}";
            var paletteId = CreateDeterministicGuid(PaletteGuidNamespace, paletteName);
            // The old palette is hidden and disposed before its replacement is created under the
            // same GUID.
            if (paletteset is not null)
            {
                paletteset.Visible = false;
                paletteset.Dispose();
                paletteset = null;
            }
            paletteset = new PaletteSet(paletteName, paletteId)
            {
                MinimumSize = new System.Drawing.Size(450, 800),
                Size = new System.Drawing.Size(450, 800),
                Style = PaletteSetStyles.ShowPropertiesMenu |
                    PaletteSetStyles.ShowAutoHideButton |
                    PaletteSetStyles.ShowCloseButton |
                    PaletteSetStyles.Snappable
            };

            PayItemDBUtility.PID = new PayitemDatabase();

            // When pid is null, an error is shown, the new palette is dropped without ever being
            // shown, and the method returns before any controls or handlers are set up.
            if (PayItemDBUtility.pid == null)
            {
                string message = "Pay item database (PID) is unavailable. PID is usually found in the projects folder. Use Entity Manager to build new PIDs";
                MessageBox.Show(message, "Pay Item Database Error", MessageBoxButton.OK, MessageBoxImage.Error);
                LoggerUtility.Log("PlaceBlockGroupForm Constructor: " + message);

                paletteset = null;
                appSettings = null;
                return;
            }

            Program.aecdb = PayItemDBUtility.InitializeAECMergeDatabase();

            // The controls are created only after the database checks pass, so they are never
            // built for a palette that is abandoned.
            mainUC = new mainuserform();
            stripingUC = new StripingControl(payItemNumber);
            separationUC = new SeparationControl();
            divergeUC = new DivergeControl();
            ecpUC = new EcpUC();
            greenBikeLaneUC = new GreenBikeLane();

            mainHost = new ElementHost
            {
                AutoSize = true,
                Dock = System.Windows.Forms.DockStyle.Fill,
                Child = mainUC
            };

            try
            {
                // The host is added before the palette is made visible, and the bounds are applied
                // after that, once the palette has a real size to check.
                paletteset.Add("PMT", mainHost);
                paletteset.Visible = true;

                ApplyInitialPaletteBoundsIfNeeded(paletteset, isRecover);
                mainUC.LoadStripe();
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Palette load failed.");
                LoggerUtility.LogEx(ex);
                // Rethrowing skips the theme subscription below, so a failed load leaves no
                // handler attached.
                throw;
            }
            Application.SystemVariableChanged -= new SystemVariableChangedEventHandler(SysVarChanged); // This line ensures the event handler is only added once.
            Application.SystemVariableChanged += new SystemVariableChangedEventHandler(SysVarChanged);
            UIUtility.SetThemes();
            LoggerUtility.Log($"{Program.EnglishReadablePluginName} LOADED");
        }

        private static void SysVarChanged(object sender, SystemVariableChangedEventArgs e)
        {
            try
            {
                // Only COLORTHEME changes matter here. Errors are logged rather than rethrown
                // because this runs as a host event handler.
                if (e.Name == "COLORTHEME")
                {
                    if (e.Changed)
                        UIUtility.SetThemes();
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
                LoggerUtility.Log($"PeltelinSignsInitialize - SysVarChanged: {ex.Message}");
            }
        }

        public static string theme
        {
            get
            {
                // A value of 0 maps to DarkTheme and any other integer maps to LightTheme; a
                // non-integer value makes int.Parse throw.
                if (int.Parse(Application.GetSystemVariable("COLORTHEME").ToString()) == 0)
                    return Program.DarkTheme;
                else
                    return Program.LightTheme;
            }
        }

        private static void ApplyInitialPaletteBoundsIfNeeded(PaletteSet paletteSet, bool force = false)
        {
            if (paletteSet is null)
                return;

            void ApplySize()
            {
                if (paletteSet is null)
                    return;

                // A palette collapsed to 200 by 800 fails the width test and is reset to 450 by
                // 800 at (200, 200); force resets it whatever its size.
                if (force || paletteSet.Size.Width <= 250 || paletteSet.Size.Height <= 250)
                {
                    paletteSet.MinimumSize = new System.Drawing.Size(450, 800);
                    paletteSet.Size = new System.Drawing.Size(450, 800);
                    paletteSet.Location = new System.Drawing.Point(200, 200);
                }
            }

            // Apply immediately and once more after AutoCAD/WPF finishes layout.
            ApplySize();
            // ApplicationIdle priority runs the second pass after pending layout work has
            // finished.
            System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(new Action(ApplySize), System.Windows.Threading.DispatcherPriority.ApplicationIdle);

            // Safety net for cases where AutoCAD collapses the palette a few ticks after Show/load.
            var timer = new System.Windows.Forms.Timer
            {
                Interval = 500
            };
            // The closure captures this counter, so the timer stops after four ticks (about two
            // seconds) or sooner once both sides exceed 250. With force set, the first tick
            // already produces 450 by 800 and stops the timer.
            int attempts = 0;
            timer.Tick += (s, e) =>
            {
                attempts++;
                ApplySize();
                if (attempts >= 4 || (paletteSet.Size.Width > 250 && paletteSet.Size.Height > 250))
                {
                    timer.Stop();
                    timer.Dispose();
                }
            };
            timer.Start();
        }
    }
}

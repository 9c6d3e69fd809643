using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Windows;
using PlaceBlockGroup.My.Resources;
using PlaceBlockGroupCore.Drawing;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Security.Cryptography;
using System.Text;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using System.Windows.Threading;

namespace PlaceBlockGroupCore.Forms
{
    /// <summary>
    /// Builds and shows the single dockable palette that hosts the WPF form, keeping one palette
    /// set and one form for the session.
    /// </summary>
    public static class FormLoader
    {
        /// <summary>
        /// Fixed namespace for the palette GUID, so the same palette name always yields the same
        /// GUID and the host can restore saved size and dock state.
        /// </summary>
        private static readonly Guid PaletteGuidNamespace = new Guid("314F41B0-EC65-4A11-84EE-EDD3753A3D87");

        /// <summary>
        /// Host control for the WPF form inside the palette set
        /// </summary>
        public static ElementHost mainHost;

        public static PaletteSet paletteset = null;
        public static PlaceBlockGroupForm pbgForm = null;

        /// <summary>
        /// This code is for loading the Main User from Recover Button
        /// </summary>
        public static void MainUserFormRecover()
        {
            // Recover passes no pay items and forces the default bounds, so a palette that was
            // saved tiny or off screen is reset.
            MainUserForm(null, true);
        }

        /// <summary>
        /// This code is for loading the Main User form from a payItemCollection
        /// to then use in the PlaceBlockGroup Form.  Called from the Recover Button Event
        /// Also makes the form "visible" again after it has been closed.
        /// </summary>
        ///
        public static void MainUserForm(List<MiniPayItem> payitems = null,
            bool isRecover = false)
        {
            // Is the paletteset already available?
            if (paletteset is not null && pbgForm is not null)
            {
                // No need to rebuild it -- just make it visible, set the themes and load the payitem
                // collection into the form.
                paletteset.Visible = true;
                // Themes are reapplied on every show because the colour scheme may have changed
                // while the palette was hidden.
                UIUtility.SetControlThemes(pbgForm);

                // A null or empty list leaves the form's current pay items untouched.
                if (payitems is not null && payitems.Count > 0)
                {
                    pbgForm.LoadPayItemsFromExternal(payitems);
                }
            }
            else // We need to build the palette from scratch.
            {
                // The file version is part of the name, so each build gets its own GUID and its
                // own saved palette state.
                string paletteName = "PELTELIN Place Block Group - " + VersionName;
                Guid paletteGuid = CreateDeterministicGuid(PaletteGuidNamespace, paletteName);

                paletteset = new PaletteSet(paletteName, paletteGuid);

                paletteset.MinimumSize = new System.Drawing.Size(450, 800);
                paletteset.Size = new System.Drawing.Size(450, 800);
                paletteset.Style = PaletteSetStyles.ShowPropertiesMenu | PaletteSetStyles.ShowAutoHideButton | PaletteSetStyles.ShowCloseButton | PaletteSetStyles.NameEditable;

                // Create our WPF form, set the width, height, minimum width, minimum height
                pbgForm = new PlaceBlockGroupForm(payitems);

                // Width, height and minimums match the palette size so the hosted form does not
                // start smaller than its container.
                pbgForm.Width = 450;
                pbgForm.Height = 800;
                pbgForm.MinWidth = 450;
                pbgForm.MinHeight = 800;

                // Force layout - eliminates internal bounding box issues
                pbgForm.Measure(new System.Windows.Size(450, 800));
                pbgForm.Arrange(new System.Windows.Rect(0, 0, 450, 800));
                pbgForm.UpdateLayout();

                // When the pay item database is not loaded, the palette is dropped and nothing is
                // shown; the next call then tries a full build again.
                if (PayItemDBUtility.pid is null)
                {
                    paletteset = null;
                    return;
                }

                // Create the ElementHost
                ElementHost mainHost = new()
                {
                    AutoSize = false,
                    Dock = DockStyle.Fill,
                    MinimumSize = new System.Drawing.Size(450, 800),
                    Child = pbgForm
                };

                // Store as Form Loader property
                FormLoader.mainHost = mainHost;

                // Subscribe to WPF exceptions
                System.Windows.Threading.Dispatcher.CurrentDispatcher.UnhandledException +=
                    new DispatcherUnhandledExceptionEventHandler
                    ((s, e) =>
                    {
                        // This handler is added on every full build, so after repeated builds the
                        // same exception is logged more than once.
                        LoggerUtility.Log("WPF DispatcherUnhandledException");
                        LoggerUtility.LogEx(e.Exception);
                        e.Handled = false; // allows native treatment to handle exception -  AutoCAD wont crash behind a modal dialog, but console can see it.
                    });

                // Only first-chance exceptions from WPF assemblies or this add-in are logged, to
                // filter out the host's own noise.
                AppDomain.CurrentDomain.FirstChanceException += (s, e) =>
                {
                    if (e.Exception.Source?.Contains("Presentation") == true ||
                        e.Exception.Source?.Contains("WindowsBase") == true ||
                        e.Exception.Source?.Contains("PlaceBlockGroupCore") == true)
                    {
                        LoggerUtility.Log($"FirstChance: {e.Exception.GetType().FullName}: {e.Exception.Message}");
                        LoggerUtility.LogEx(e.Exception);
                    }
                };

                // Add the Element Host to the PaletteSet
                try
                {
                    // Bounds are applied only after the palette is visible, because the host
                    // restores saved size and position when it is shown.
                    paletteset.Add("PBG", mainHost);
                    paletteset.Visible = true;
                    ApplyInitialPaletteBoundsIfNeeded(paletteset, isRecover);
                }
                catch (System.Exception ex)
                {
                    LoggerUtility.Log("Palette load failed.");
                    LoggerUtility.LogEx(ex);
                    throw;
                }

                // We will monitor sysvar changed event during the time that
                // the palette set is loaded.
                // Unsubscrube first just in case previously subscribed.
                Autodesk.AutoCAD.ApplicationServices.Core.Application.SystemVariableChanged -= UIUtility.SysVarChanged;
                // Removing before adding keeps a single subscription if the palette is built
                // again.
                Autodesk.AutoCAD.ApplicationServices.Core.Application.SystemVariableChanged += UIUtility.SysVarChanged;

                // Force the set of theme colors (we do it here to also have colors during the
                // inital autoloading process.
                UIUtility.SetControlThemes(pbgForm);

                // Log completion
                LoggerUtility.Log($"{Program.EnglishReadablePluginName} LOAD COMPLETE");

                // The palette set and form stay in the static fields, so later calls take the
                // quick show path.
                return;
            }
        }

        /// <summary>
        /// The host can restore a collapsed palette size after showing it, so the bounds are
        /// checked now, once the UI is idle, and on a timer.
        /// </summary>
        private static void ApplyInitialPaletteBoundsIfNeeded(PaletteSet paletteSet, bool force = false)
        {
            if (paletteSet is null)
                return;

            void Resize()
            {
                if (paletteSet is null)
                    return;

                // A palette larger than 250 by 250 counts as already sized and is left as is
                // unless force is set.
                if (!force && paletteSet.Size.Width > 250 && paletteSet.Size.Height > 250)
                    return;

                paletteSet.MinimumSize = new System.Drawing.Size(450, 800);
                paletteSet.Size = new System.Drawing.Size(450, 800);
                paletteSet.Location = new System.Drawing.Point(200, 200);
            }

            Resize();

            // Runs again once pending layout work has finished, in case the host shrank the
            // palette after the first call.
            Dispatcher.CurrentDispatcher.BeginInvoke(new Action(Resize), DispatcherPriority.ApplicationIdle);

            var timer = new System.Windows.Forms.Timer
            {
                Interval = 500
            };

            // Stops after 4 ticks, about 2 seconds, or as soon as the size is acceptable; with
            // force it always runs all 4 ticks.
            int attempts = 0;

            timer.Tick += (s, e) =>
            {
                attempts++;

                Resize();

                if (attempts >= 4 ||
                    (paletteSet.Size.Width > 250 && paletteSet.Size.Height > 250))
                {
                    timer.Stop();
                    timer.Dispose();
                }
            };

            timer.Start();
        }

        /// <summary>
        /// The same namespace and string always give the same GUID; a null value is hashed as an
        /// empty string.
        /// </summary>
        private static Guid CreateDeterministicGuid(Guid namespaceId, string value)
        {
            string raw = namespaceId.ToString("N") + ":" + (value ?? string.Empty);

            byte[] hash = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(raw));
            byte[] bytes = new byte[16];
            Array.Copy(hash, bytes, 16);

            // RFC 4122 version 5-style GUID
            bytes[7] = (byte)((bytes[7] & 0x0F) | (5 << 4));
            bytes[8] = (byte)((bytes[8] & 0x3F) | 0x80);

            return new Guid(bytes);
        }

        /// <summary>
        /// Returns the file version of this assembly, for example 1.2.3.4.
        /// </summary>
        private static string VersionName
        {
            get
            {
                var assembly = Assembly.GetExecutingAssembly();
                var versionInfo = FileVersionInfo.GetVersionInfo(assembly.Location);
                return versionInfo.FileVersion;
            }
        }
    }
}

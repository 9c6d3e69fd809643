using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace Civil3DCleaner.Tests
{
    // Runs the program's Main in this process: its folders under a temporary XDG_CONFIG_HOME's parent, its registry key
    // in Mono's registry (created here and removed again). Needs MONO_IOMAP=all for the backslash paths (build/test.sh).
    public class CleanerTests : IDisposable
    {
        const string Key = @"Software\Autodesk\AutoCAD\R26.0\ACAD-A100:409";
        const string Sibling = @"Software\Autodesk\AutoCAD\R26.0\ACAD-A100:40C";
        readonly string root = Path.Combine(Path.GetTempPath(), "c3dclean" + Guid.NewGuid().ToString("N").Substring(0, 8));
        readonly string savedConfigHome = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
        readonly bool hadAutodeskKey;

        public CleanerTests()
        {
            Directory.CreateDirectory(Path.Combine(root, ".config"));
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(root, ".config"));
            using (RegistryKey k = Registry.CurrentUser.OpenSubKey(@"Software\Autodesk")) hadAutodeskKey = k != null;
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", savedConfigHome);
            Directory.Delete(root, true);
            foreach (string key in hadAutodeskKey ? new[] { Key, Sibling } : new[] { @"Software\Autodesk" })
                Registry.CurrentUser.DeleteSubKeyTree(key, false);
        }

        // Runs Main, closing each message box it shows; returns the boxes as "caption|text".
        static string[] RunMain()
        {
            var boxes = new System.Collections.Generic.List<string>();
            FieldInfo text = typeof(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)
                .GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
            using (var timer = new Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                    {
                        boxes.Add(f.Text + "|" + text.GetValue(f));
                        f.Close();
                    }
                };
                timer.Start();
                Assembly.Load("Civil3DCleaner").EntryPoint.Invoke(null, new object[] { new string[0] });
            }
            return boxes.ToArray();
        }

        [Fact]
        public void Main_DeletesBothProfileFoldersAndTheRegistryKey_AndSaysSo()
        {
            string local = Path.Combine(root, "Local", "Autodesk", "C3D 2027");
            string roaming = Path.Combine(root, "Roaming", "Autodesk", "C3D 2027");
            Directory.CreateDirectory(Path.Combine(local, "Support"));
            File.WriteAllText(Path.Combine(local, "Support", "acad.cuix"), "x");
            Directory.CreateDirectory(roaming);
            Directory.CreateDirectory(Path.Combine(root, "Roaming", "Autodesk", "C3D 2026"));
            using (RegistryKey k = Registry.CurrentUser.CreateSubKey(Key + @"\Profiles")) k.SetValue("Current", "PELTELIN");
            Registry.CurrentUser.CreateSubKey(Sibling).Dispose();

            string[] boxes = RunMain();

            Assert.Equal(new[] { "Civil 3D Cleaner (v1.0.0.0)|Cleanup Complete:\n- Local Folder: Existed and was deleted.\n" +
                "- Roaming Folder: Existed and was deleted.\n- Registry Key: Existed and was deleted." }, boxes);
            Assert.False(Directory.Exists(local));
            Assert.False(Directory.Exists(roaming));
            Assert.True(Directory.Exists(Path.Combine(root, "Roaming", "Autodesk", "C3D 2026")));
            using (RegistryKey k = Registry.CurrentUser.OpenSubKey(Key)) Assert.Null(k);
            using (RegistryKey k = Registry.CurrentUser.OpenSubKey(Sibling)) Assert.NotNull(k);
        }

        [Fact]
        public void Main_WithNothingToClean_ReportsEachAsNotFound()
        {
            string[] boxes = RunMain();

            Assert.Equal(new[] { "Civil 3D Cleaner (v1.0.0.0)|Cleanup Complete:\n- Local Folder: Not found or already deleted.\n" +
                "- Roaming Folder: Not found or already deleted.\n- Registry Key: Not found or already deleted." }, boxes);
        }
    }
}

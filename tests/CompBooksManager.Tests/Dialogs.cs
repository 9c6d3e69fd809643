using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace CompBooksManager.Tests
{
    /// <summary>Answers the dialogs a command opens, as a user would, while the command runs.</summary>
    static class Dialogs
    {
        /// <summary>
        /// Runs the action; each form it shows is handed once to answer (message boxes are closed and printed by the host).
        /// </summary>
        public static void Run(Action action, Action<Form> answer)
        {
            var seen = new HashSet<Form>();
            using (var timer = new Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    foreach (Form form in Application.OpenForms.Cast<Form>()
                                 .Where(f => f.Visible && f.GetType().Name != "MessageBoxForm" && seen.Add(f)).ToList())
                        form.BeginInvoke((Action)(() => answer(form)));   // out of the tick: Mono's timer doesn't tick inside its own handler
                };
                timer.Start();
                action();
            }
        }

        public static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true).Single();

        public static void Click(Form form, string buttonName) => Find<Button>(form, buttonName).PerformClick();

        /// <summary>Answers a save-file dialog with the path.</summary>
        public static void Save(Form dialog, string path)
        {
            dialog.Controls.OfType<ComboBox>().Single(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = path;
            dialog.Controls.OfType<Button>().Single(b => b.Text == "Save").PerformClick();
        }
    }
}

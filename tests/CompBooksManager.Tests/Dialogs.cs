using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace CompBooksManager.Tests
{
    /// <summary>Answers the dialogs a command opens, as a user would, while the command runs.</summary>
    static class Dialogs
    {
        /// <summary>
        /// Runs the action; each form it shows is handed once to answer (message boxes to answerMessage, with their
        /// text; closing them answers Cancel). Returns the message boxes' texts.
        /// </summary>
        public static List<string> Run(Action action, Action<Form> answer, Func<string, DialogResult> answerMessage = null)
        {
            var messages = new List<string>();
            var seen = new HashSet<Form>();
            using (var timer = new Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f.Visible && !seen.Contains(f)).ToList())
                    {
                        seen.Add(form);
                        if (form.GetType().Name == "MessageBoxForm")
                        {
                            string text = (string)form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
                            messages.Add(text);
                            form.DialogResult = answerMessage == null ? DialogResult.OK : answerMessage(text);
                        }
                        else form.BeginInvoke((Action)(() => answer(form)));   // out of the tick: Mono's timer doesn't tick inside its own handler
                    }
                };
                timer.Start();
                action();
            }
            return messages;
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

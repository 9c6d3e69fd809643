using System.Windows.Forms;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    /// <summary>
    /// What the add-in shows the user beyond its dialogs.
    /// </summary>
    public static class Program
    {
        public static void ShowErrorMessage(string message)
        {
            MessageBox.Show(message, Resources.Application_Error_MessageBoxTitle_Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }
}

using System;

namespace CreateFileGUI
{
    /// <summary>
    /// Raised with FormCreateFile.CreateFileButtonPushed; the pushed button and the chosen files
    /// are read from the form, the sender.
    /// </summary>
    public class CustomEventArgs : EventArgs
    {
    }
}

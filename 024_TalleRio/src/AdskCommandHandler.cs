using System;
using System.Windows.Input;
using Autodesk.Windows;

namespace TalleRio
{
    /// <summary>
    /// The ribbon buttons' command handler: a click sends the button's CommandParameter to the
    /// command line of the active drawing, as if typed.
    /// </summary>
    public class AdskCommandHandler : ICommand
    {
        public event EventHandler CanExecuteChanged;

        public bool CanExecute(object parameter)
        {
            return true;
        }

        public void Execute(object parameter)
        {
            RibbonCommandItem commandItem = parameter as RibbonCommandItem;
            if (commandItem == null || commandItem.CommandParameter == null) return;

            Autodesk.AutoCAD.ApplicationServices.Document document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument;
            if (document == null) return;
            document.SendStringToExecute((string)commandItem.CommandParameter, true, false, true);
        }
    }
}

using Autodesk.AutoCAD.ApplicationServices;

namespace BelneVel
{
    /// <summary>
    /// After a COPY the palette's assembly list is read again from the drawing, so it shows the
    /// copied signs.
    /// </summary>
    public class CopyEvent
    {
        public CopyEvent()
        {
            Active.Document.CommandEnded += CommandEnded;
        }

        private void CommandEnded(object sender, CommandEventArgs e)
        {
            if (e.GlobalCommandName == "COPY")
                PeltelinSigns.ImportFromDrawing();
        }
    }
}

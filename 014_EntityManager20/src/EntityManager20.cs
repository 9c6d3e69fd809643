/*
 * Registers the EMX20 command, which builds one shared palette set holding the Entity Manager and
 * Favorite Pay Items palettes and then shows it. The palettes live in static fields, so every run
 * of the command reuses the same instances. Each run also queues the CreatePropertySet command in
 * the active drawing and subscribes to document activation. On activation, the alignments list is
 * refreshed and CreatePropertySet is queued again for the newly active drawing.
 */
using System;
using System.Runtime.InteropServices;

using Acgme = Autodesk.AutoCAD.Geometry;
using Acgi = Autodesk.AutoCAD.GraphicsInterface;
using Acdb = Autodesk.AutoCAD.DatabaseServices;
using Accoll = Autodesk.AutoCAD.Colors;
using Acgs = Autodesk.AutoCAD.GraphicsSystem;

using Aras = Autodesk.AutoCAD.DatabaseServices.ResultBuffer;

using Acpal = Autodesk.AutoCAD.Windows;

using Acap = Autodesk.AutoCAD.ApplicationServices;
using Acadapp = Autodesk.AutoCAD.ApplicationServices.Application;

using Autodesk.AutoCAD.PlottingServices;      // Plot Job
using Autodesk.AutoCAD.Publishing;

using Acw = Autodesk.AutoCAD.Windows;
using Wf = System.Windows.Forms;
using EntityManager20.User_Controls;
using System.Drawing;

namespace EntityManager20
{
    public class EntityManager20
    {
        public static Acpal.PaletteSet entityManagerPaletteSet;
        public static EntityManagerPalette entityManagerPalette;
        public static FavoritePayItemsPalette favoritePayItemsPalette;

        /// <summary>
        /// Session flag runs the command in the application context rather than inside one
        /// document's command context.
        /// </summary>
        [Autodesk.AutoCAD.Runtime.CommandMethod("EMX20", Autodesk.AutoCAD.Runtime.CommandFlags.Session)]
        public void Launch()
        {
            // The palette set and its palettes are created only on the first run; later runs just
            // show them again.
            if (entityManagerPaletteSet == null)
            {
                // The fixed GUID identifies this palette set to AutoCAD so it can be recognised
                // across sessions.
                entityManagerPaletteSet = new Acpal.PaletteSet("Entity Manager 2.0", "Entity Manager 2.0", new System.Guid("31B34121-FAD9-4FFF-B455-4985E2FD040E"));
                entityManagerPaletteSet.Size = new Size(300, 550);
                entityManagerPalette = new EntityManagerPalette();
                entityManagerPaletteSet.Add("Entity Manager", entityManagerPalette);
                favoritePayItemsPalette = new FavoritePayItemsPalette();
                entityManagerPaletteSet.Add("Favorite Pay Items", favoritePayItemsPalette);
            }               

            entityManagerPaletteSet.Visible = true;
            entityManagerPalette.Focus();
            entityManagerPalette.Visible = true;

            // The trailing space acts as Enter to run the queued command. The arguments activate
            // the document, do not wrap up an inactive document, and echo the command.
            Acadapp.DocumentManager.MdiActiveDocument.SendStringToExecute("_.CreatePropertySet " ,true,false,true);
            Acadapp.DocumentManager.DocumentActivated += DocumentActivatedEventHandler;
        }
        public void DocumentActivatedEventHandler(object senderObj, Acap.DocumentCollectionEventArgs args)
        {
            // Activation can report no document, and then nothing is refreshed.
            if (args.Document != null)
            {
                entityManagerPalette.InitializeAlignmentsComboBox();
                Acadapp.DocumentManager.MdiActiveDocument.SendStringToExecute("_.CreatePropertySet ", true, false, true);
            }
        }
    }
}

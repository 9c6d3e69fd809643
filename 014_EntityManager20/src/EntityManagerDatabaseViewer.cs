/*
 * Registers the EMXDBVIEWER command, which opens the database viewer form as a modeless dialog.
 * The form is kept in a static field so other code can reach the most recently opened instance.
 */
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

namespace EntityManager20
{
    public static class EntityManagerDatabaseViewer
    {
        public static EntityManagerDatabaseViewerForm entityManagerDatabaseViewerForm;

        [Autodesk.AutoCAD.Runtime.CommandMethod("EMXDBVIEWER")]
        public static void Launch()
        {
            // A new form is created on every run, replacing the stored reference.
            entityManagerDatabaseViewerForm = new EntityManagerDatabaseViewerForm();
            // Modeless, so the user can keep working in the drawing while the viewer stays open.
            Acadapp.ShowModelessDialog(entityManagerDatabaseViewerForm);
        }
    }
}

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

namespace AssemblyLabelToggle
{
    /// <summary>
    /// Registered for Assembly objects only; the label appears only while bOverrule is true.
    /// </summary>
    public class MyDrawOverrule : DrawableOverrule
    {
        static bool bOverrule = false;

        public override bool WorldDraw
                        (Drawable drawable,
                         WorldDraw wd)
        {
            // Only do something if the overrule is "really on"
            if (bOverrule)
            {
                //Ignore any accidental overrule by type capture
                try
                {
                    var assembly = drawable as Assembly;

                    if (assembly != null)
                    {

                        // You can add the labels dynamically, instead of creating a box
                        var myName = assembly.Name;

                        // You can create MText on the fly
                        using (MText myText = new Autodesk.AutoCAD.DatabaseServices.MText())
                        {

                        Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

                        // INSUNITS is read as text; only "2" gets the larger 6-unit height, every
                        // other value, including unset, gets 1.5.
                        var u = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("INSUNITS").ToString();
                        // if it's feet, it's two. if it's meters, it's 6.
                        if (u == "2")
                            myText.TextHeight = 6;
                        else
                            myText.TextHeight = 1.5;

                        var bounds = assembly.Bounds.Value;

                        double x = (bounds.MaxPoint.X + bounds.MinPoint.X) / 2;
                        // The TopCenter attachment hangs the text down from its location, so
                        // starting one text height below the lowest point leaves a gap of one
                        // height under the assembly.
                        double y = bounds.MinPoint.Y - myText.TextHeight;
                        Point3d txtLoc = new Point3d(x, y, 0);
                        myText.Location = txtLoc;
                        myText.Contents = myName;
                        myText.Attachment = AttachmentPoint.TopCenter;
                        myText.ColorIndex = assembly.ColorIndex;
                        // The MText is never added to the database; it is only drawn into this
                        // graphics context, so nothing is saved with the drawing.
                        myText.WorldDraw(wd);
                        }
                    }
                }
                catch
                {
                }
            }


            // The base call still draws the assembly itself, whether or not a label was added.
            return base.WorldDraw(drawable, wd);
        }

        public class Commands
        {
            // A static (must be), pointer to our overrule derived class object
            private static MyDrawOverrule _drawOverrule = null;

            [CommandMethod("AssemblyLabelToggle")]
            public static void ToggleOverrule()
            {
                // The overrule object only needs to be created and added once.
                // So if it hasn't already been done, here we create and add it
                if (_drawOverrule == null)
                {
                    // Created and registered once per session; later calls only flip the flag.
                    _drawOverrule = new MyDrawOverrule();

                    Overrule.AddOverrule(
                        RXObject.GetClass(typeof(Assembly)),
                        _drawOverrule,
                        false);
                    Overrule.Overruling = true;
                }

                // Toggle the draw overrule and overrule on/off
                MyDrawOverrule.bOverrule = !MyDrawOverrule.bOverrule;

                // Overrule.Overruling is a global switch for every overrule in the session, so
                // turning the labels off also turns off any other overrule that is loaded.
                Overrule.Overruling = MyDrawOverrule.bOverrule;

                // Don't forget to regenerate so we can see the changes
                Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                // Regen makes existing assemblies redraw so the change shows immediately.
                doc.Editor.Regen();
            }
        }
    }
}

using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.DatabaseServices;
using AppServices = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AssemblyLabelToggle
{
    public class MyDrawOverrule : DrawableOverrule
    {
        static private bool bOverrule;

        public override bool WorldDraw(Drawable drawable, WorldDraw wd)
        {
            // Check to see whether to display this Text
            if (bOverrule == false) return base.WorldDraw(drawable, wd);

            // Only affect Assembly objects, of course!
            try
            {
                Assembly asm = drawable as Assembly;
                if (asm != null)
                {
                    // Decide the Text to display
                    string myText = asm.Name;

                    // Create the Text that we want to show
                    using (MText text = new MText())
                    {
                    Document doc = AppServices.DocumentManager.MdiActiveDocument;
                    object o = AppServices.GetSystemVariable("INSUNITS");
                    // Only an INSUNITS value of "2" gets the larger height of 6; every other unit
                    // setting gets 1.5.
                    if (o.ToString() == "2") text.TextHeight = 6;
                    else text.TextHeight = 1.5;

                    // Read the extents of the Assembly geometry
                    Extents3d ext = (Extents3d)asm.Bounds;

                    // Position it horizontally centered, just below the geometry
                    double x = (ext.MaxPoint.X + ext.MinPoint.X) / 2.0;
                    // With TopCenter attachment the top of the text sits one text height below the
                    // geometry, e.g. a bottom at Y 100 with height 1.5 puts the label's top at
                    // 98.5.
                    double y = ext.MinPoint.Y - text.TextHeight;
                    Point3d pt = new Point3d(x, y, 0);

                    // Set the properties on it
                    text.Location = pt;
                    text.Contents = myText;
                    text.Attachment = AttachmentPoint.TopCenter;
                    text.ColorIndex = asm.ColorIndex;

                    // Now use the Drawable's internal WorldDraw
                    // to ensure this gets displayed before the
                    // following call to our base class
                    text.WorldDraw(wd);
                    }
                }
            }
            catch
            {
                // Simply make sure we don't crash
            }
            // The assembly itself is always drawn by the base call, whether or not a label was
            // added or an exception was swallowed.
            return base.WorldDraw(drawable, wd);
        }

        public class Commands
        {
            private static MyDrawOverrule _drawOverrule;

            [CommandMethod("AssemblyLabelToggle")]
            public static void ToggleOverrule()
            {
                // Registration happens once per session; later toggles reuse the same instance.
                if (_drawOverrule == null)
                {
                    _drawOverrule = new MyDrawOverrule();
                    Overrule.AddOverrule(RXObject.GetClass(typeof(Assembly)), _drawOverrule, false);
                    Overrule.Overruling = true;
                }

                // The first run registers the overrule and flips the flag from its default false
                // to true, so the label appears; each later run only flips it.
                MyDrawOverrule.bOverrule = !MyDrawOverrule.bOverrule;
                // The global overruling switch follows the flag, so turning the labels off also
                // stops every other registered overrule in the session.
                Overrule.Overruling = MyDrawOverrule.bOverrule;

                // Regenerate now to show/hide overrule
                AppServices.DocumentManager.MdiActiveDocument.Editor.Regen();
            }
        }
    }
}

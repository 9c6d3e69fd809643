/*
 * Loads an external assembly from a file path at run time and starts a fixed entry method in it,
 * passing pay item data along. Each launcher loads the assembly with Assembly.LoadFrom and looks
 * up a fixed type name. It then creates an instance through the parameterless constructor and
 * invokes a fixed method name on it with one argument. Exceptions are caught and written to the
 * active document's command line rather than passed to the caller.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Aec.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.PlottingServices;
using Autodesk.AutoCAD.Publishing;
using System;
using System.Collections.Generic;
using System.Reflection;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace EntityManager20
{
    public class ExternalApplicationLauncher
    {
        public static void LaunchPlaceBlockGroup(string path, List<string> payItemsList)
        {
            try
            {
                Assembly PlaceBlockGroupAssembly = Assembly.LoadFrom(path);
                Type? PlaceBlockGroupAppType = PlaceBlockGroupAssembly.GetType("PlaceBlockGroupCore.ApplicationStartup");
                MethodInfo? myMethod = PlaceBlockGroupAppType?.GetMethod("LoadMainPlaceBlockGroupWithPayItem");
                // If the type is not found, the type is null and CreateInstance throws, which
                // lands in the catch block. If only the method is missing, the instance is still
                // created, the null-conditional call below does nothing, and no message is
                // written.
                var myClassInstance = Activator.CreateInstance(PlaceBlockGroupAppType);
                // The array holds the whole list as a single argument, so the target method must
                // take one List<string> parameter. Exceptions thrown inside the target arrive
                // wrapped in TargetInvocationException, and that wrapper's Message is what gets
                // printed.
                myMethod?.Invoke(myClassInstance, new object[] { payItemsList });
            }
            catch (Exception ex)
            {
                var doc = Application.DocumentManager.MdiActiveDocument;
                var ed = doc.Editor;
                ed.WriteMessage("\nUnable to Load Place Block Group: " + ex.Message);
            }
        }

        public static void LaunchPavementMarkingTools(string path, String payItemNumber)
        {
            try
            {
                Assembly PavementMarkingToolsAssembly = Assembly.LoadFrom(path);
                Type? PavementMarkingToolsAppType = PavementMarkingToolsAssembly.GetType("PavementMarkingToolsCore.ApplicationStartup");
                MethodInfo? myMethod = PavementMarkingToolsAppType?.GetMethod("LoadMainPavementMarkingToolWithPayItem");
                var myClassInstance = Activator.CreateInstance(PavementMarkingToolsAppType);
                // Here the single argument is the pay item number string, so the target method
                // must take one string parameter.
                myMethod?.Invoke(myClassInstance, new object[] { payItemNumber });
            }
            catch (Exception ex)
            {
                var doc = Application.DocumentManager.MdiActiveDocument;
                var ed = doc.Editor;
                ed.WriteMessage("\nUnable to Load Pavement Marking Tool: " + ex.Message);
            }
        }
    }
}

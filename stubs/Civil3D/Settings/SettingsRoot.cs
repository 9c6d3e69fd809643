// Stand-in for Civil 3D's Autodesk.Civil.Settings.SettingsRoot (see stubs/Civil3D): a drawing's Civil 3D settings. The stand-in
// takes the drawing units from INSUNITS (6 meters, else feet) and gives the pipe network settings their defaults in those units.
using System;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.Settings
{
    public class SettingsRoot
    {
        private readonly Database database;

        internal SettingsRoot(Database database)
        {
            this.database = database;
        }

        private bool Metric => database.Insunits == UnitsValue.Meters;

        public SettingsDrawing DrawingSettings => new SettingsDrawing(Metric ? DrawingUnitType.Meters : DrawingUnitType.Feet);

        public T GetSettings<T>() where T : class
        {
            if (typeof(T) == typeof(SettingsPipeNetwork)) return (T)(object)new SettingsPipeNetwork(Metric ? LinearUnitType.Meter : LinearUnitType.Foot);
            throw new NotSupportedException("no settings " + typeof(T).Name + " in the stand-in");
        }
    }
}

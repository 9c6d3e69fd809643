// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.LayerTableRecord (see stubs/AutoCAD).
using Autodesk.AutoCAD.Colors;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class LayerTableRecord : SymbolTableRecord
    {
        public Color Color { get; set; } = Color.FromColorIndex(ColorMethod.ByAci, 7);
        public bool IsFrozen { get; set; }
        public bool IsOff { get; set; }
        public bool IsLocked { get; set; }
        public bool IsPlottable { get; set; } = true;
        public string Description { get; set; } = "";

        /// <summary>The layer's linetype (Continuous when not set).</summary>
        public ObjectId LinetypeObjectId
        {
            get => Database == null ? ObjectId.Null : Database.Table<LinetypeTable>(Database.LinetypeTableId)[LinetypeName];
            set => LinetypeName = ((SymbolTableRecord)value.Target).Name;
        }

        private string LinetypeName { get; set; } = "Continuous";

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("color", Color.ToString());
            filer.Write("linetype", LinetypeName);
            if (IsFrozen) filer.Write("frozen", true);
            if (IsOff) filer.Write("off", true);
            if (IsLocked) filer.Write("locked", true);
            if (!IsPlottable) filer.Write("plottable", false);
            if (Description != "") filer.Write("description", Description);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Color = Color.Parse(filer.ReadString("color", "7"));
            LinetypeName = filer.ReadString("linetype", "Continuous");
            IsFrozen = filer.ReadBool("frozen");
            IsOff = filer.ReadBool("off");
            IsLocked = filer.ReadBool("locked");
            IsPlottable = filer.ReadBool("plottable", true);
            Description = filer.ReadString("description", "");
        }
    }
}

// Stand-in for Civil 3D's Autodesk.Civil.ApplicationServices.CivilDocument (see stubs/Civil3D): the Civil 3D side of one
// drawing: its alignments and surfaces, and the state of the corridor being built.
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.Runtime;

namespace Autodesk.Civil.ApplicationServices
{
    public class CivilDocument
    {
        internal CivilDocument(Database database)
        {
            Database = database;
            Styles.LabelStyles.GeneralNoteLabelStyles.Database = database;
            Styles.LabelStyles.GeneralNoteLabelStyles.DictionaryName = "AECC_GENERAL_NOTE_LABEL_STYLES";
        }

        internal Database Database { get; }

        public Autodesk.Civil.DatabaseServices.Styles.StylesRoot Styles { get; } = new Autodesk.Civil.DatabaseServices.Styles.StylesRoot();

        public CorridorState CorridorState { get; internal set; } = new CorridorState();

        /// <summary>The state of the pipe-network rules running (Network.ApplyRules).</summary>
        public PipeNetworkState NetworkState { get; internal set; } = new PipeNetworkState();

        /// <summary>The drawing's settings (drawing units from INSUNITS).</summary>
        public Autodesk.Civil.Settings.SettingsRoot Settings => new Autodesk.Civil.Settings.SettingsRoot(Database);

        public ObjectIdCollection GetAlignmentIds() => IdsOf<Autodesk.Civil.DatabaseServices.Alignment>();

        /// <summary>The alignments in no site: every alignment here.</summary>
        public ObjectIdCollection GetSitelessAlignmentIds() => GetAlignmentIds();

        public ObjectIdCollection GetSurfaceIds() => IdsOf<Autodesk.Civil.DatabaseServices.Surface>();

        private ObjectIdCollection IdsOf<T>()
        {
            var ids = new ObjectIdCollection();
            using (Transaction tr = Database.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)tr.GetObject(((BlockTable)tr.GetObject(Database.BlockTableId, OpenMode.ForRead))[BlockTableRecord.ModelSpace], OpenMode.ForRead);
                foreach (ObjectId id in space)
                    if (tr.GetObject(id, OpenMode.ForRead) is T) ids.Add(id);
                tr.Commit();
            }
            return ids;
        }
    }
}

using System;
using Autodesk.AutoCAD.DatabaseServices;
using BelneVel.Forms;

namespace BelneVel
{
    public static class AlignmentUtility
    {
        /// <summary>
        /// Fills the Assembly tab's alignment box with the drawing's alignments and selects the
        /// active one when it is still there.
        /// </summary>
        public static void SetAlignmentNames(ToolboxAssembly toolbox)
        {
            try
            {
                toolbox.cbAlignment.Items.Clear();
                using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    foreach (ObjectId id in Active.CivilDoc.GetAlignmentIds())
                        toolbox.cbAlignment.Items.Add(((Autodesk.Civil.DatabaseServices.Alignment)trans.GetObject(id, OpenMode.ForRead)).Name);
                    trans.Commit();
                }
                string active = Properties.Settings.Default.userActiveAlignmentName;
                if (toolbox.cbAlignment.Items.Contains(active))
                    toolbox.cbAlignment.SelectedItem = active;
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("AlignmentUtility - SetAlignmentNames: " + ex.Message);
            }
        }
    }
}

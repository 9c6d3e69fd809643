using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;

namespace BelneVel
{
    /// <summary>
    /// Builds the general note label style of a sign label: one text component a line, named L1,
    /// L2, .... Shapes, drag and spacing are told apart by the style's name.
    /// </summary>
    public class C3DLabelStyleBuilder
    {
        /// <summary>
        /// One line of a label and the shape drawn around it (0 none, 1 rounded, 2 rectangle).
        /// </summary>
        public class LabelLine
        {
            public LabelLine(string labelText, int shapeType)
            {
                LabelText = labelText;
                ShapeType = shapeType;
            }

            public string LabelText { get; set; }
            public int ShapeType { get; set; }
        }

        public List<LabelLine> LabelLines { get; set; } = new List<LabelLine>();
        public bool IsPanel { get; set; }
        public bool AddShapes { get; set; }
        public bool Drag { get; set; }
        public double Spacing { get; set; }

        public ObjectId CreateSignsLabelStyle(string name)
        {
            ObjectId styleId = Active.NoteLabelStyles.Add(name);
            using (Transaction trans = Active.Database.TransactionManager.StartTransaction())
            {
                var style = (LabelStyle)trans.GetObject(styleId, OpenMode.ForWrite);
                for (int i = 0; i < LabelLines.Count; i++)
                {
                    style.AddComponent("L" + (i + 1), LabelStyleComponentType.Text);
                }
                trans.Commit();
            }
            return styleId;
        }
    }
}

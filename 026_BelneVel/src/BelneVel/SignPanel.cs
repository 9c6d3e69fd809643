using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Xml.Serialization;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace BelneVel
{
    /// <summary>
    /// One panel of a sign assembly. Location ("F(r,c)" on the front, "B(r,c)" on the back) sets
    /// Front, Row and Column, which the layout reads.
    /// </summary>
    public class SignPanel : INotifyPropertyChanged
    {
        private string location = string.Empty;
        private string panelSize = string.Empty;
        private double panelRotation;

        public event PropertyChangedEventHandler PropertyChanged;

        private void Changed([CallerMemberName] string name = "") => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));

        public string Location
        {
            get => location;
            set
            {
                location = value ?? string.Empty;
                // "F(2,3)": the side letter, then the row and the column.
                string[] parts = location.Trim('F', 'B', '(', ')').Split(',');
                if (location.Length > 0 && parts.Length == 2 && int.TryParse(parts[0], out int row) && int.TryParse(parts[1], out int column))
                {
                    Front = location.StartsWith("F");
                    Row = row;
                    Column = column;
                }
                Changed();
            }
        }

        public bool Front { get; set; } = true;
        public int Row { get; set; }
        public int Column { get; set; }

        [XmlIgnore]
        public Extents3d BlockExtents { get; set; }

        [XmlIgnore]
        public Point3d BlockPlacementPoint { get; set; }

        public string BlockName { get; set; } = string.Empty;
        public string BlockLibrary { get; set; } = string.Empty;
        public string Application { get; set; } = string.Empty;
        public string PanelClass { get; set; } = string.Empty;
        public string PanelName { get; set; } = string.Empty;
        public string PanelNameDesc { get; set; } = string.Empty;
        public string PanelDescription { get; set; } = string.Empty;

        public string PanelSize
        {
            get => panelSize;
            set { panelSize = value ?? string.Empty; Changed(); }
        }

        public double PanelRotation
        {
            get => panelRotation;
            set { panelRotation = value; Changed(); }
        }

        public string State { get; set; } = string.Empty;
        public string AssemblyName { get; set; } = string.Empty;
        public string PayName { get; set; } = string.Empty;
        public string PayItem { get; set; } = string.Empty;
        public string PanelOnlyPayItem { get; set; } = string.Empty;

        public string[] Fields { get; set; } = new string[6];
        public bool[] FieldsUsed { get; set; } = new bool[6];

        public string Field1 { get => Fields[0]; set { Fields[0] = value; Changed(); } }
        public string Field2 { get => Fields[1]; set { Fields[1] = value; Changed(); } }
        public string Field3 { get => Fields[2]; set { Fields[2] = value; Changed(); } }
        public string Field4 { get => Fields[3]; set { Fields[3] = value; Changed(); } }
        public string Field5 { get => Fields[4]; set { Fields[4] = value; Changed(); } }
        public string Field6 { get => Fields[5]; set { Fields[5] = value; Changed(); } }

        /// <summary>
        /// Empties the six fields and marks them unused.
        /// </summary>
        public void ClearFields()
        {
            Fields = new string[6];
            FieldsUsed = new bool[6];
            for (int i = 1; i <= 6; i++) Changed("Field" + i);
        }

        /// <summary>
        /// The panel's area in square feet from its size in inches, width by height ("48x36" gives 12);
        /// 0 when the size is not of that form.
        /// </summary>
        public double Area
        {
            get
            {
                string[] parts = PanelSize.ToLower().Split('x');
                if (parts.Length == 2 && double.TryParse(parts[0], out double width) && double.TryParse(parts[1], out double height))
                    return new AreaBox().Area(width, height) / 144.0;
                return 0;
            }
        }

        /// <summary>
        /// The panel's width in inches, the first number of its size.
        /// </summary>
        public double Width => double.TryParse(PanelSize.ToLower().Split('x')[0], out double width) ? width : 0;

        public SignPanel Copy()
        {
            SignPanel copy = (SignPanel)MemberwiseClone();
            copy.PropertyChanged = null;
            copy.Fields = (string[])Fields.Clone();
            copy.FieldsUsed = (bool[])FieldsUsed.Clone();
            return copy;
        }
    }
}

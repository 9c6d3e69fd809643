/*
 * Stores the look of a text label (height, layer, text style, rotation and horizontal alignment)
 * as plain get/set properties over private fields. The System.ComponentModel attributes control
 * how designers such as a property grid show it: the object ids are hidden, and the names and
 * values appear with friendly captions.
 */
using Autodesk.AutoCAD.DatabaseServices;
using System.ComponentModel;

namespace Autodesk.Consulting.PELTELIN.CompBooksManager
{
    public class LabelSettings
    {

        private double _height;
        private string _layerName;
        /// <summary>
        /// Each id sits beside its name, and setting one never updates the other, so callers must
        /// keep each pair matching.
        /// </summary>
        private ObjectId _oidLayer;
        private ObjectId _oidTextStle;
        private TextHorizontalMode _textHorizontalMode;
        private string _textStyleName;
        private double _rotation;

        [DisplayName("Text Height")]
        public double Height
        {
            get { return _height; }
            set { _height = value; }

        }
        [Browsable(false)]
        public ObjectId LayerId
        {
            get { return _oidLayer; }
            set { _oidLayer = value; }
        }
        [DisplayName("Layer Name")]
        public string LayerName
        {
            get { return _layerName; }
            set { _layerName = value; }

        }
        [Browsable(false)]
        public ObjectId TextStyleId
        {
            get { return _oidTextStle; }
            set { _oidTextStle = value; }
        }
        [DisplayName("Text Style")]
        public string TextStyleName
        {
            get { return _textStyleName; }
            set { _textStyleName = value; }
        }


        /// <summary>
        /// Rotation has no DisplayName, so it is shown under its property name.
        /// </summary>
        public double Rotation
        {
            get { return _rotation; }
            set { _rotation = value; }
        }
        [DisplayName("Text Alignment")]
        public TextHorizontalMode TextHorizontalMode
        {
            get { return _textHorizontalMode; }
            set { _textHorizontalMode = value; }
        }
    }

}

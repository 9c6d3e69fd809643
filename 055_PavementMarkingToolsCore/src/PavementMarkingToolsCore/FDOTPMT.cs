/*
 * Holds two element types and two AutoCAD curves as settable properties, a first and a second of
 * each, with no behaviour of its own; how the values are paired or used lies with the code that
 * sets and reads them.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using System.Windows.Forms;
using PavementMarkingToolsCore;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Exception = System.Exception;
using Autodesk.AutoCAD.Colors;
using SelectionFilter = System.Collections.Generic.List<string>;
using DSP = Autodesk.AutoCAD.DatabaseServices;
using GeometryX = Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Region = Autodesk.AutoCAD.DatabaseServices.Region;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Autodesk.AutoCAD.PlottingServices;
using static PavementMarkingToolsCore.Program;

namespace PavementMarkingToolsCore
{
    public class FDOTPMT
    {
        public mainuserform.ElementType firstelementtype { get; set; }
        public mainuserform.ElementType secondelementtype { get; set; }
        /// <summary>
        /// Typed as the base Curve, so any curve entity, such as a line, arc or polyline, can be
        /// stored here.
        /// </summary>
        public DSP.Curve separation_firstline { get; set; }
        public DSP.Curve separation_secondline { get; set; }
    }
}

// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsSystem.Device (see stubs/AutoCAD): an off-screen device; its size and
// background colour go to the snapshots of its views (the stand-in has no renderer).
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Autodesk.AutoCAD.GraphicsSystem
{
    public class Device : IDisposable
    {
        private readonly List<View> views = new List<View>();

        internal Device() { }

        public RendererType DeviceRenderType { get; set; }

        public Color BackgroundColor { get; set; } = Color.Black;

        public void OnSize(Size size) { }

        public void Add(View view)
        {
            views.Add(view);
            view.Device = this;
        }

        public void Update() { }

        public void Dispose() { }
    }
}

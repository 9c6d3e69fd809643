using MideLia;
using System;
using System.Windows;
using System.Windows.Media.Media3D;

namespace BelviRen.GraphicsElements
{
    // Wrapper for a graphics object that provides a data source element that contains
    // corridor runtime references which allow the utility to access corridor data within
    // the graphics window.
    public interface IGraphicElement : IDisposable
    {
        /// <summary>
        /// Passing NoUpdate as true sets the source element without asking for an update; the
        /// default is false.
        /// </summary>
        void SetDataSourceElement(MideLia.ITaggedItem srcElement, bool NoUpdate = false);
        MideLia.ITaggedItem GetDataSourceElement();

        /// <summary>
        /// The alternate source is a second data source held beside the primary one, with the same
        /// NoUpdate default.
        /// </summary>
        void SetAltDataSourceElement(MideLia.ITaggedItem AltSrcElement, bool NoUpdate = false);
        MideLia.ITaggedItem GetAltDataSourceElement();
		
		/// <summary>
		/// The viewport is typed as FrameworkElement, so any WPF element can be passed in and
		/// callers must cast it to use it.
		/// </summary>
		void SetViewport3DX(System.Windows.FrameworkElement vp3dx);
		System.Windows.FrameworkElement GetViewport3DX();
    }

    /// <summary>
    /// A graphics element for a subassembly, which can be placed into a viewport and positioned by
    /// a 3D transform.
    /// </summary>
    public interface ISaGraphicsElement : IGraphicElement
    {
        bool IsInvokedSa { get; set; }
        void AddToModel(System.Windows.FrameworkElement vp3dx);
        Transform3D Transform { get; set; }
    }

}

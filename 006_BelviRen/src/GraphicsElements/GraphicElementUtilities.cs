/*
 * Holds one process-wide factory delegate for ISaGraphicsElement instances, so callers can create
 * them without knowing the concrete type. Registration must come before creation: until a method
 * is registered creation returns null, and a later registration replaces the earlier one.
 */
using BelviRen.GsaGeometry;
using BelviRen.Interfaces;
using TordaVel.ParamDatabase;

namespace BelviRen.GraphicsElements
{
    public static class GraphicElementUtilities
    {
        public delegate ISaGraphicsElement CreateNewSaGraphicsElementInstanceDelegate();

        private static CreateNewSaGraphicsElementInstanceDelegate _createNewMethod;

        public static void RegisterCreateNewInvokedSaGraphicElementInstanceMethod(CreateNewSaGraphicsElementInstanceDelegate method)
        {
            _createNewMethod = method;
        }

        public static ISaGraphicsElement CreateNewInvokedSaGraphicElementInstance()
        {
            if (_createNewMethod != null)
            {
                return _createNewMethod();
            }
            return null;
        }
    }
}

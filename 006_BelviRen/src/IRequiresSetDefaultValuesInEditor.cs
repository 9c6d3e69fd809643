using System.Linq;

namespace BelviRen
{
    /// <summary>
    /// Defines a method that may be called during Editor OnLoad, if the editor doesn't derive from SpParamBasedEditorBase
    /// </summary>
    public interface IRequiresSetDefaultValuesInEditor
    {
        /// <summary>
        /// execute this code when default parameter values should be populated in the editor. 
        /// Note that this method will be called from OnLoad so any references to things like Dispatcher should be handled with care
        /// This is needed as setting default values through this method allows the framework to do things like automatically select the 
        /// item when it is added.
        /// </summary>
        void SetDefaultValues();
    }
}

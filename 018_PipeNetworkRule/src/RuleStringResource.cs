/*
 * Defines a single string constant under a name, so it need not be written as a literal.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using C3DPipeNetworkRules;
using PipeNetworkRule;
using Autodesk.Civil.DatabaseServices.Styles;

namespace PipeNetworkRule
{
    class RuleStringResource
    {
        /// <summary>
        /// The value is text, not a number.
        /// </summary>
        public const string PICK_TOLERANCE = "104";
    }
}

// Namespaces that files name in a using directive and that hold nothing of their own.
namespace PavementMarkingToolsCore.Util { }
namespace PavementMarkingToolsCore.Utilities { }
// Common/AlignmentUtility.cs names Civil 3D's settings namespace and uses nothing from it.
namespace Autodesk.Civil.Settings { }

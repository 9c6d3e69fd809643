// Stand-in for SybeTraUiAttributes (outside library, not served by any registry): a namespace that 006 imports and
// whose members it no longer uses. A namespace reaches another assembly only through a type, so it holds an empty one.
namespace SybeTraUiAttributes.Xml { internal static class NamespaceMarker { } }

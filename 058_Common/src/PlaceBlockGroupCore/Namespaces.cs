// Namespaces that files name in a using directive and that hold nothing of their own.
namespace PlaceBlockGroupCore.Utils { }
namespace PlaceBlockGroup.My.Resources { }

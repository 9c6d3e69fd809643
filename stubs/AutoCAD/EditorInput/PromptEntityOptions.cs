// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptEntityOptions (see stubs/AutoCAD).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptEntityOptions : PromptOptions
    {
        private readonly List<KeyValuePair<Type, bool>> allowed = new List<KeyValuePair<Type, bool>>();

        public PromptEntityOptions(string message) : base(message) { }

        public bool AllowNone { get; set; }
        public bool AllowObjectOnLockedLayer { get; set; }
        internal string RejectMessage { get; private set; } = "";

        public void SetRejectMessage(string message) => RejectMessage = message;

        public void AddAllowedClass(Type type, bool match) => allowed.Add(new KeyValuePair<Type, bool>(type, match));

        public void RemoveAllowedClass(Type type) => allowed.RemoveAll(a => a.Key == type);

        internal bool Allows(Type type) => allowed.Count == 0 || allowed.Any(a => a.Value ? a.Key == type : a.Key.IsAssignableFrom(type));
    }
}

/*
 * Runs one callback as soon as the object is constructed and the other when it is disposed, so a
 * using block brackets a scope.
 */
using System;

namespace BelneVel
{
    public class ExplicitLifeCycle : IDisposable
    {
        private Action OnDisposal;

        public ExplicitLifeCycle(Action onConstruction, Action onDisposal)
        {
            OnDisposal = onDisposal;
            onConstruction.Invoke();
        }
        public void Dispose()
        {
            OnDisposal.Invoke();
        }
    }
}

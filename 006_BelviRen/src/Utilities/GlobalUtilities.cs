using System;
using System.Collections.Generic;

namespace BelviRen.Utilities
{
    /// <summary>
    /// Actions that clear cached data, queued by components and run when the host releases its
    /// resources.
    /// </summary>
    public static class GlobalUtilities
    {
        private static readonly Queue<Action> DisposalQueue = new Queue<Action>();

        public static void PushToDisposalQueue(Action action)
        {
            lock (DisposalQueue)
            {
                DisposalQueue.Enqueue(action);
            }
        }

        /// <summary>Runs and removes every queued action, in the order queued.</summary>
        public static void RunDisposalQueue()
        {
            while (true)
            {
                Action action;
                lock (DisposalQueue)
                {
                    if (DisposalQueue.Count == 0) return;
                    action = DisposalQueue.Dequeue();
                }
                action();
            }
        }
    }
}

using System;
using System.Collections.Concurrent;
using System.Threading;
using System.Threading.Tasks;

namespace ElbeRa.C7000.Companion
{
    /// <summary>
    /// The official C-7000 SDK is a vendor COM/OLE component. Keep it on one persistent STA thread
    /// so connect, coordinate, signal, multi-measure, keepalive and disconnect always obey COM rules.
    /// </summary>
    internal sealed class SerialStaWorker : IDisposable
    {
        /// <summary>
        /// Every vendor call goes through this one queue, so calls run one at a time in the order
        /// they were added.
        /// </summary>
        private readonly BlockingCollection<Action> _queue = new BlockingCollection<Action>();
        private readonly Thread _thread;
        private bool _disposed;

        public SerialStaWorker()
        {
            _thread = new Thread(Run);
            _thread.Name = "ElbeRa C-7000 SDK";
            _thread.IsBackground = true;
            // The apartment must be set before Start; setting it later has no effect.
            _thread.SetApartmentState(ApartmentState.STA);
            _thread.Start();
        }

        public Task<T> Enqueue<T>(Func<T> work)
        {
            if (work == null) throw new ArgumentNullException("work");
            if (_disposed) throw new ObjectDisposedException("SerialStaWorker");

            // Continuations run off the STA thread, so awaiting code never blocks the worker loop.
            TaskCompletionSource<T> completion = new TaskCompletionSource<T>(TaskCreationOptions.RunContinuationsAsynchronously);
            _queue.Add(() =>
            {
                try
                {
                    completion.SetResult(work());
                }
                catch (Exception error)
                {
                    // Exceptions go into the task and do not reach the worker thread, so one
                    // failure cannot stop the loop.
                    completion.SetException(error);
                }
            });
            return completion.Task;
        }

        public Task Enqueue(Action work)
        {
            return Enqueue<object>(delegate
            {
                work();
                return null;
            });
        }

        private void Run()
        {
            // Blocks until work arrives and ends only after CompleteAdding once the queue is
            // empty.
            foreach (Action work in _queue.GetConsumingEnumerable())
                work();
        }

        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            _queue.CompleteAdding();
            // Waits up to five seconds; if work is still running, the background thread is left to
            // finish the queue and end with the process, and the queue stays undisposed for it.
            if (_thread.Join(TimeSpan.FromSeconds(5))) _queue.Dispose();
        }
    }
}

// Part of the phone stand-in: the platform's main loop. One thread runs every queued action, and
// it is the SynchronizationContext, so awaits in the app come back to it.
using System;
using System.Collections.Concurrent;
using System.Threading;

namespace Phone
{
    public class MainLoop : SynchronizationContext
    {
        readonly BlockingCollection<Action> queue = new BlockingCollection<Action>();
        public Thread Thread { get; private set; }

        /// <summary>Runs after each batch of work, once the queue is empty.</summary>
        public Action Idle { get; set; }

        public override void Post(SendOrPostCallback d, object state) => queue.Add(() => d(state));

        public override void Send(SendOrPostCallback d, object state)
        {
            if (Thread.CurrentThread == Thread) { d(state); return; }
            using (var done = new ManualResetEventSlim())
            {
                Exception failure = null;
                queue.Add(() => { try { d(state); } catch (Exception ex) { failure = ex; } finally { done.Set(); } });
                done.Wait();
                if (failure != null) throw new Exception("main loop action failed", failure);
            }
        }

        public void Post(Action action) => queue.Add(action);

        public void Start()
        {
            Thread = new Thread(() =>
            {
                SetSynchronizationContext(this);
                foreach (var action in queue.GetConsumingEnumerable())
                {
                    try { action(); }
                    catch (Exception ex) { Console.Error.WriteLine("[loop] " + ex); }
                    if (queue.Count == 0)
                    {
                        try { Idle?.Invoke(); }
                        catch (Exception ex) { Console.Error.WriteLine("[screen] " + ex); }
                    }
                }
            }) { IsBackground = true, Name = "main" };
            Thread.Start();
        }
    }
}

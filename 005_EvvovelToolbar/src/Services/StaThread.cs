/*
 * Runs queued actions one at a time, in order, on a dedicated background thread in a
 * single-threaded apartment. Post enqueues an action with its own cancellation source and returns
 * a task that completes after the action runs, faulting with any exception the action threw. Send
 * posts an action and blocks until that task finishes. Clear cancels every action still queued so
 * the thread skips it. The thread exits once the token passed to the constructor is cancelled.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using zallevel;

namespace EvvovelToolbar.Services
{
    public class StaThread : IStaThread
    {
        private readonly CancellationTokenSource cancelTokenSource;
        private readonly AutoResetEvent queueEvent;
        private readonly Queue<KeyValuePair<CancellationTokenSource, Action>> queue;
        private readonly object syncRoot = new object();

        public StaThread(CancellationTokenSource _cancelTokenSource)
        {
            queueEvent = new AutoResetEvent(false);
            queue = new Queue<KeyValuePair<CancellationTokenSource, Action>>();
            cancelTokenSource = _cancelTokenSource;

            var staThread = new Thread(() =>
            {
                while (!cancelTokenSource.Token.IsCancellationRequested)
                {
                    // The 200 ms timeout lets the loop re-check cancellation even when nothing is
                    // posted.
                    if (queueEvent.WaitOne(200))
                    {
                        var task = Dequeue();
                        if (task != null)
                        {
                            task();
                        }
                        
                        // The AutoResetEvent resets on each wake, so it is set again while items
                        // remain; otherwise queued actions would wait for the next Post.
                        if (queue.Count > 0)
                        {
                            queueEvent.Set();
                        }
                    }
                }
            });

            staThread.SetApartmentState(ApartmentState.STA);
            staThread.IsBackground = true;
            staThread.Start();
        }

        public void Clear()
        {
            lock (syncRoot)
            {
                while (queue.Count > 0)
                {
                    var item = queue.Dequeue();
                    item.Key.Cancel();
                }
            }
        }

        public Task Post(Action action)
        {
            var tokenSource = new CancellationTokenSource();
            var cancelToken = tokenSource.Token;
            Exception error = null;
            // A cold task whose only job is to rethrow the captured exception. It is started after
            // the action finishes, which makes it the action's completion signal.
            var task = new Task(() =>
            {
                if (error != null)
                {
                    throw error;
                }
            }, cancelToken);

            lock (syncRoot)
            {
                queue.Enqueue(new KeyValuePair<CancellationTokenSource, Action>(
                    tokenSource,
                    new Action(() =>
                    {
                        // The action is skipped when Clear has cancelled this entry.
                        if (!cancelToken.IsCancellationRequested)
                        {
                            try
                            {
                                action();
                            }
                            catch (Exception e)
                            {
                                error = e;
                            }
                            finally
                            {
                                task.Start();
                            }
                        }
                    })
                ));
            }

            queueEvent.Set();

            return task;
        }
        
        public void Send(Action action)
        {
            var task = Post(action);
            try
            {
                task.Wait();
            }
            catch (AggregateException ex)
            {
                // Unwraps the exception so callers see the action's own exception rather than an
                // AggregateException. Calling Send from an action already running on this thread
                // would block that thread waiting on itself.
                throw ex.InnerException;
            }
        }

        private Action Dequeue()
        {
            Action action = null;

            lock (syncRoot)
            {
                // The queue can be empty here when Clear emptied it after the signal was set; the
                // method then returns null.
                if (queue.Count > 0)
                {
                    var nextTask = queue.Dequeue().Value;

                    action = nextTask;
                }
            }

            return action;
        }
    }
}

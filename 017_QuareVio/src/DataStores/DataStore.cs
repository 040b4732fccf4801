using System;
using System.Threading;
using System.Threading.Tasks;
using QuareVio.Extensions;

namespace QuareVio.DataStores
{

    /// <summary>
    /// Thrown to indicate that a backing data store has flagged itself for active download and a repeat refresh should be done once it returns.
    /// </summary>
    public class DataRequestedException : Exception
    {

        public DataRequestedException()
        {
        }

        public DataRequestedException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// Simple data store protocol and implementation for accessing data on a server. It maintains a request queue with an
    /// adjustable queue size to control network loading in a multi-threaded environment. All thread counts are combined within
    /// each backing data store, they are not aggregated externally. Do not mix uses. Use this class if you require network
    /// throttling and queue management. 
    /// <para>Version 1.1</para>
    /// </summary>
    public class DataStore : IDisposable
    {

        /// <summary>
        /// The initial and maximum counts are both threadCount, so Release must be paired exactly
        /// with each successful Wait. An extra Release throws SemaphoreFullException.
        /// </summary>
        protected readonly SemaphoreSlim WebSemaphore;
        /// <summary>
        /// Milliseconds. Callers wait at most 30 seconds for a free slot before the timeout path
        /// runs.
        /// </summary>
        protected int WebRequestWaitTime { get; set; } = 30000;
        protected CancellationTokenSource WebCancellationTokenSource = new CancellationTokenSource();
        /// <summary>
        /// A null source is treated as cancelled, so no request can start without one.
        /// </summary>
        protected bool IsRequestCanceled => WebCancellationTokenSource?.IsCancellationRequested ?? true;

        protected DataStore(int threadCount)
        {
            // threadCount must be at least 1. Zero would make every wait time out, and a negative
            // value throws.
            WebSemaphore = new SemaphoreSlim(threadCount, threadCount);
        }

        /// <summary>
        /// Disposes of any necessary resources. It will attempt to stop any in-process network calls. No network calls
        /// will be accepted after dispose is called.
        /// </summary>
        public virtual void Dispose()
        {
            CancelNetworkCalls();
        }

        /// <summary>
        /// Allows local network calls to be queued. This should only be called when the rest of the device is network capable.
        /// </summary>
        public virtual void EnableNetworkCalls()
        {
            // Requests already queued keep the old token, so they stay cancelled. Only requests
            // made after this call use the new source.
            WebCancellationTokenSource.Dispose();
            WebCancellationTokenSource = new CancellationTokenSource();
        }

        /// <summary>
        /// Cancels any network calls currently being executed and it will not accept any others until <code>EnableNetworkCalls()</code> is called.
        /// </summary>
        public virtual void CancelNetworkCalls()
        {
            //Cancel any pending items in the queue
            WebCancellationTokenSource.Cancel();
        }

        /// <summary>
        /// Queue a "fire-and-forget" request. Any unhandled exceptions in the callers code are captured by the queue and provided on
        /// the listener with a call to <code>OnUnknownError</code>. The listener must wrap their implementation in a try/catch
        /// to prevent this error from propagating and bubbling up the stack.
        /// </summary>
        /// <param name="listener">Expecting to be notified of different events</param>
        /// <param name="request">Request to queue</param>
        protected void QueueRequest(IDataListener listener, Task request)
        {
            if (listener == null)
            {
                throw new ArgumentNullException(nameof(listener), "Cannot queue a request without a valid listener");
            }

            if (request == null)
            {
                throw new ArgumentNullException(nameof(request), "Cannot queue a null request");
            }

            // Cancellation is reported through the listener instead of an exception, because this
            // method is fire-and-forget.
            if (IsRequestCanceled)
            {
                listener.OnTaskCancellation(this);
                return;
            }

            // The token is captured now, so EnableNetworkCalls swapping the source does not revive
            // this request.
            var token = WebCancellationTokenSource.Token;
            Task.Factory.StartNewLongRunning(() =>
            {
                try
                {
                    if (!WebSemaphore.Wait(WebRequestWaitTime, token))
                    {
                        // We were canceled
                        AssertRequestNotCanceled();

                        // We timed out on the wait
                        this.Log("Failed to lock thread for request");
                        // The slot was not acquired, so this return must not reach the finally
                        // that releases.
                        listener.OnSemaphoreTimeout(this);
                        return;
                    }
                }
                catch (OperationCanceledException)
                {
                    this.Log("Request was canceled before thread was locked");
                    listener.OnTaskCancellation(this);
                    return;
                }

                // This try begins only after the slot is held, so the finally releases exactly
                // once per acquired slot.
                try
                {
                    try
                    {
                        AssertRequestNotCanceled();

                        this.Log($"Executing request with {WebSemaphore.CurrentCount}");
                        // This waits on the caller's task; it does not start it. A task that was
                        // never started blocks this slot until the token is cancelled.
                        request.Wait(token);
                        listener.OnRequestComplete(this);
                    }
                    catch (OperationCanceledException)
                    {
                        listener.OnTaskCancellation(this);
                    }
                    catch (Exception exception)
                    {
                        // OnRequestComplete is not called here, so the listener hears only about
                        // the failure.
                        listener.OnUnknownError(exception);
                    }
                }
                finally
                {
                    WebSemaphore.Release();
                }
            }, token);
        }

        /// <summary>
        /// Queue a request for a specific result. If successful the request will be executed and the caller will be available
        /// to receive the async result. Otherwise a <code>Exception</code> will be thrown to the caller.
        /// </summary>
        /// <typeparam name="TReturn">Expected result type</typeparam>
        /// <param name="request">Request to queue</param>
        /// <returns>Awaitable task with expected result type</returns>
        protected async Task<TReturn> WaitForRequest<TReturn>(Task<TReturn> request)
        {
            if (request == null)
            {
                throw new ArgumentNullException(nameof(request), "Cannot queue a null request");
            }

            // Fails fast without touching the semaphore.
            if (IsRequestCanceled)
            {
                throw new TaskCanceledException();
            }

            var token = WebCancellationTokenSource.Token;
            try
            {
                // This is a synchronous Wait inside an async method, so the calling thread blocks
                // for up to WebRequestWaitTime.
                if (!WebSemaphore.Wait(WebRequestWaitTime, token))
                {
                    // We were canceled
                    AssertRequestNotCanceled();

                    // We timed out on the wait
                    this.Log("Failed to lock thread for request");
                    throw new TimeoutException("Failed to lock thread for request");
                }
            }
            catch (OperationCanceledException)
            {
                this.Log("Request was canceled before thread was locked");
                throw new TaskCanceledException();
            }

            try
            {
                AssertRequestNotCanceled();

                this.Log($"Executing request with {WebSemaphore.CurrentCount}");
                // Awaited inside the try, so the slot stays held until the request finishes or
                // faults.
                return await request;
            }
            catch (OperationCanceledException)
            {
                // Both token cancellation and AssertRequestNotCanceled surface to the caller as
                // TaskCanceledException.
                throw new TaskCanceledException();
            }
            finally
            {
                WebSemaphore.Release();
            }
        }

        /// <summary>
        /// This throws OperationCanceledException, which the surrounding catch blocks turn into
        /// listener calls or TaskCanceledException.
        /// </summary>
        private void AssertRequestNotCanceled()
        {
            if (!IsRequestCanceled) { return; }
            this.Log("Request has been canceled");
            throw new OperationCanceledException("The request has been canceled by the user or the system.");
        }
    }

    public interface IDataListener
    {
        /// <summary>
        /// Action taken when a network timeout occurs.
        /// </summary>
        /// <param name="exception">Exception describing the timeout</param>
        void OnNetworkTimeout(Exception exception);

        /// <summary>
        /// Action taken when the device cannot occupy the network thread of execution.
        /// </summary>
        /// <param name="sender">Original caller</param>
        void OnSemaphoreTimeout(object sender);

        /// <summary>
        /// Task was proactively canceled.
        /// </summary>
        /// <param name="sender">Original caller</param>
        void OnTaskCancellation(object sender);

        /// <summary>
        /// Some error happened with the request
        /// </summary>
        /// <param name="exception">Exception describing the error</param>
        /// <seealso cref="DataStore.QueueRequest(IDataListener, System.Threading.Tasks.Task)"/>
        void OnUnknownError(Exception exception);

        /// <summary>
        /// Request was completed successfully
        /// </summary>
        /// <param name="sender">Original caller</param>
        void OnRequestComplete(object sender);
    }
}

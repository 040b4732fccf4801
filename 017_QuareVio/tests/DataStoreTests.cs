/*
 * Exercises DataStore's request throttling through a subclass that exposes its protected
 * WaitForRequest and QueueRequest and sets a short WebRequestWaitTime. A listener records which
 * callback fired, with any exception, and sets an event so tests can wait for reports that arrive
 * asynchronously. The tests expect a limit on concurrent requests given to the base constructor,
 * and a timeout when no slot frees up in time. They also cover a cancel switch that refuses
 * requests until re-enabled, and faults and completion reaching the listener.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using QuareVio.DataStores;
using Xunit;

namespace QuareVio.Tests
{
    public class DataStoreTests
    {
        private class Store : DataStore
        {
            /// <summary>
            /// The thread count goes to the base constructor as the number of requests allowed at
            /// once; waitMs becomes WebRequestWaitTime, which sets how long a request may wait for
            /// a free slot.
            /// </summary>
            public Store(int threads, int waitMs) : base(threads) { WebRequestWaitTime = waitMs; }
            public Task<T> Wait<T>(Task<T> request) => WaitForRequest(request);
            public void Queue(IDataListener listener, Task request) => QueueRequest(listener, request);
        }

        private class Listener : IDataListener
        {
            public readonly ManualResetEventSlim Heard = new ManualResetEventSlim();
            public string Event;
            public Exception Error;
            /// <summary>
            /// Each callback overwrites the previous event and error and Heard is never reset, so
            /// one listener serves for one report.
            /// </summary>
            private void Hear(string e, Exception ex = null) { Event = e; Error = ex; Heard.Set(); }
            public void OnNetworkTimeout(Exception exception) => Hear("timeout", exception);
            public void OnSemaphoreTimeout(object sender) => Hear("semaphore");
            public void OnTaskCancellation(object sender) => Hear("cancelled");
            public void OnUnknownError(Exception exception) => Hear("error", exception);
            public void OnRequestComplete(object sender) => Hear("complete");
        }

        [Fact]
        public async Task WaitForRequestReturnsResultAndFreesItsSlot()
        {
            var store = new Store(1, 200);
            // Two requests in a row on a single slot both succeed only if the first one gave its
            // slot back.
            Assert.Equal(1, await store.Wait(Task.FromResult(1)));
            Assert.Equal(2, await store.Wait(Task.FromResult(2)));
        }

        [Fact]
        public async Task SecondRequestTimesOutWhileTheOnlySlotIsHeld()
        {
            var store = new Store(1, 100);
            var blocker = new TaskCompletionSource<int>();
            var first = Task.Run(() => store.Wait(blocker.Task));
            // The sleep gives the first request time to take the only slot before the second asks
            // for it.
            Thread.Sleep(100);
            await Assert.ThrowsAsync<TimeoutException>(() => store.Wait(Task.FromResult(2)));
            blocker.SetResult(1);
            Assert.Equal(1, await first);
            var listener = new Listener();
            var holder = new TaskCompletionSource<int>();
            var second = Task.Run(() => store.Wait(holder.Task));
            Thread.Sleep(100);
            // With the slot held again, a queued request is expected to report OnSemaphoreTimeout
            // to the listener rather than throw.
            store.Queue(listener, Task.FromResult(3));
            Assert.True(listener.Heard.Wait(5000));
            Assert.Equal("semaphore", listener.Event);
            holder.SetResult(0);
            await second;
        }

        [Fact]
        public async Task CancelledStoreRefusesUntilEnabledAgain()
        {
            var store = new Store(1, 200);
            store.CancelNetworkCalls();
            await Assert.ThrowsAsync<TaskCanceledException>(() => store.Wait(Task.FromResult(1)));
            var listener = new Listener();
            store.Queue(listener, Task.FromResult(1));
            // The event is checked without waiting, so the cancellation is expected to be reported
            // before Queue returns.
            Assert.Equal("cancelled", listener.Event);
            store.EnableNetworkCalls();
            Assert.Equal(1, await store.Wait(Task.FromResult(1)));
        }

        [Fact]
        public void QueuedRequestFaultAndCompletionReachTheListener()
        {
            var store = new Store(1, 200);
            var listener = new Listener();
            // A null listener is rejected at once with ArgumentNullException.
            Assert.Throws<ArgumentNullException>(() => store.Queue(null, Task.FromResult(1)));
            store.Queue(listener, Task.Run(() => throw new InvalidOperationException("boom")));
            Assert.True(listener.Heard.Wait(5000));
            Assert.Equal("error", listener.Event);
            Assert.Contains("boom", listener.Error.ToString());

            var done = new Listener();
            store.Queue(done, Task.FromResult(1));
            Assert.True(done.Heard.Wait(5000));
            Assert.Equal("complete", done.Event);
        }
    }
}

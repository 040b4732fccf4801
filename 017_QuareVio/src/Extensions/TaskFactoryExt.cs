using System;
using System.Threading;
using System.Threading.Tasks;

namespace QuareVio.Extensions
{
    /// <summary>
    /// Some extensions for the task factory
    /// </summary>
    public static class TaskFactoryExt
    {
        /// <summary>
        /// Start a new action as a <code>LongRunning</code> task.
        /// </summary>
        /// <param name="factory">Extended factory</param>
        /// <param name="action">Action to execute</param>
        public static void StartNewLongRunning(this TaskFactory factory, Action action)
        {
            // LongRunning hints the scheduler to use a dedicated thread, because the action may
            // block for a long time. The returned Task is discarded, so callers cannot observe
            // completion or faults.
            factory.StartNew(action, TaskCreationOptions.LongRunning);
        }

        /// <summary>
        /// Start a new action as a <code>LongRunning</code> task with the specified cancellation token.
        /// </summary>
        /// <param name="factory">Extended factory</param>
        /// <param name="action">Action to execute</param>
        /// <param name="token">Task cancellation token</param>
        public static void StartNewLongRunning(this TaskFactory factory, Action action, CancellationToken token)
        {
            // The token only stops the task if it is cancelled before the task starts. The action
            // itself must watch the token after that.
            factory.StartNew(action, token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
        }
    }
}

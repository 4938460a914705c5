/*
 * Blocks on tasks and returns their result or exception, and provides ConfigureAwait(false) under
 * a clearer name. The DoNotCaptureContext methods are used before both blocking waits and awaits,
 * so continuations do not resume on a captured synchronization context.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace Dornetor {
    public static class TaskExtensions {
        public static void WaitAndUnwrapException(this Task task) {
            try {
                task.DoNotCaptureContext().GetAwaiter().GetResult();
            } catch (AggregateException ex) {
                // GetResult already throws the task's own exception unwrapped, so this catch sees
                // only an AggregateException the task faulted with itself. One inner exception is
                // rethrown alone; several are rethrown as the aggregate.
                if (ex.InnerExceptions.Count == 1) {
                    throw ex.InnerExceptions[0];
                } else {
                    throw;
                }
            }
        }

        public static T WaitAndUnwrapException<T>(this Task<T> task) {
            try {
                return task.DoNotCaptureContext().GetAwaiter().GetResult();
            } catch (AggregateException ex) {
                if (ex.InnerExceptions.Count == 1) {
                    throw ex.InnerExceptions[0];
                } else {
                    throw;
                }
            }
        }

        public static ConfiguredTaskAwaitable DoNotCaptureContext(this Task task) {
            // With false, the await resumes on any thread instead of the captured context.
            return task.ConfigureAwait(false);
        }

        public static ConfiguredTaskAwaitable<T> DoNotCaptureContext<T>(this Task<T> task) {
            return task.ConfigureAwait(false);
        }
    }
}

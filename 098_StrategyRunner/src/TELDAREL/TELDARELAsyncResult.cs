/*
 * Wraps a payload of type T, a caller state object and an optional callback as an IAsyncResult.
 * The completion flag and a ManualResetEvent wait handle are guarded by a ReaderWriterLock whose
 * every acquisition waits up to 30 seconds. The handle starts unsignalled, and the producer later
 * calls SignalCompletion to set the flag and release waiters. InvokeCallback runs the callback
 * separately, so the producer decides whether to signal before or after calling back. The
 * constructor, SignalCompletion and InvokeCallback catch exceptions and pass them to
 * modOTError.LogError; the lock-taking getters do not catch.
 */
using System;
using System.Threading;

using System.Runtime.Serialization;

using ZenveLor;

namespace TELDAREL
{
    [DataContract]
    public class TELDARELAsyncResult<T> : IAsyncResult
    {
        #region Private members

        /// <summary>
        /// Timeout in milliseconds for each lock acquisition; if it runs out, ReaderWriterLock
        /// throws, and IsCompleted and AsyncWaitHandle let that propagate.
        /// </summary>
        private const int LOCK_TIMEOUT = 30000;

        private T moData;
        private object moState;
        private AsyncCallback moCallback;
        private bool mbCompleted;
        private ReaderWriterLock moSyncLock;
        private ManualResetEvent moWaitHandle;

        #endregion

        #region Public Constructors

        public TELDARELAsyncResult(T oData, object oState, AsyncCallback oCallback)
        {
            try
            {
                moData = oData;
                moState = oState;
                moCallback = oCallback;
                moSyncLock = new ReaderWriterLock();
                moSyncLock.AcquireWriterLock(LOCK_TIMEOUT);
                try
                {
                    // The handle is a ManualResetEvent, so once signalled every waiter,
                    // including later ones, is let through while IsCompleted stays true.
                    this.moWaitHandle = new ManualResetEvent(false);
                    mbCompleted = false;
                }
                finally
                {
                    moSyncLock.ReleaseWriterLock();
                }
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        #endregion

        #region Public methods

        #region Implementation of IAsyncResult
        [DataMember]
        public object AsyncState
        {
            get
            {
                return moState;
            }
        }
        [DataMember]
        public WaitHandle AsyncWaitHandle
        {
            get
            {
                moSyncLock.AcquireReaderLock(LOCK_TIMEOUT);
                try
                {
                    return moWaitHandle;
                }
                finally
                {
                    moSyncLock.ReleaseReaderLock();
                }
            }
        }

        public bool IsCompleted
        {
            get
            {
                moSyncLock.AcquireReaderLock(LOCK_TIMEOUT);
                try
                {
                    return mbCompleted;
                }
                finally
                {
                    moSyncLock.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Nothing shown sets this auto-property, so it reads false unless the producer sets it.
        /// </summary>
        public bool CompletedSynchronously
        {
            get;
            set;
        }
        #endregion

        [DataMember]
        public T Data
        {
            get
            {
                return this.moData;
            }
        }

        public void SignalCompletion()
        {
            try
            {
                moSyncLock.AcquireWriterLock(LOCK_TIMEOUT);
                try
                {
                    // The flag and the handle change together under the writer lock, so a caller
                    // blocked in IsCompleted reads true only once the handle is set.
                    mbCompleted = true;
                    moWaitHandle.Set();
                }
                finally
                {
                    moSyncLock.ReleaseWriterLock();
                }
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        public void InvokeCallback()
        {
            try
            {
                if (moCallback != null)
                {
                    // The callback receives this instance, so it can read Data and AsyncState; an
                    // exception it throws is caught and logged here rather than reaching the
                    // producer.
                    moCallback(this);
                }
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }
        #endregion
    }
}

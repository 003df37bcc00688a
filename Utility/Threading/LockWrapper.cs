/*
 * Wraps a held ReaderWriterLockSlim read or write lock in a disposable object, so that disposing
 * it releases the lock. The static factories try to enter the lock within a timeout and return a
 * wrapper only on success. Disposal runs the optional callbacks around the release.
 */
using System;
using System.Threading;

namespace Utility.Threading
{
    public class LockWrapper
        : IDisposable
    {
        bool _isDisposed = false;
        public ReaderWriterLockSlim Lock { get; }
        public string TaskName { get; }
        public bool IsWriter { get; }

        readonly Action<LockWrapper> _onDisposing;
        readonly Action<LockWrapper> _onDisposed;

        /// <summary>
        /// Private, so every instance comes from a factory that already holds the lock.
        /// </summary>
        LockWrapper(ReaderWriterLockSlim lck, string intent, bool isWriter, Action<LockWrapper> onDisposing = null, Action<LockWrapper> onDisposed = null)
        {
            this.Lock = lck;
            this.TaskName = intent;
            this.IsWriter = isWriter;

            _onDisposing = onDisposing;
            _onDisposed = onDisposed;
        }

        public static LockWrapper TryGetReaderLock(ReaderWriterLockSlim lck, int msTimeout, string intent, Action<LockWrapper> onDisposing, Action<LockWrapper> onDisposed)
        {
            // A timeout of 0 tries once without waiting, and -1 waits with no limit.
            bool readerLockObtained = lck.TryEnterReadLock(msTimeout);
            if (readerLockObtained)
            {
                return new LockWrapper(lck, intent, false, onDisposing, onDisposed);
            }
            // Null means the lock was not taken, so callers must check before disposing.
            return null;
        }

        public static LockWrapper TryGetWriterLock(ReaderWriterLockSlim lck, int msTimeout, string intent, Action<LockWrapper> onDisposing, Action<LockWrapper> onDisposed)
        {
            bool writerLockObtained = lck.TryEnterWriteLock(msTimeout);
            if (writerLockObtained)
            {
                return new LockWrapper(lck, intent, true, onDisposing, onDisposed);
            }
            return null;
        }

        protected virtual void Dispose(bool disposing)
        {
            // This guard stops a repeated Dispose from exiting the lock a second time.
            if (!_isDisposed)
            {
                // onDisposing runs while the lock is still held, and onDisposed runs after it is
                // released.
                _onDisposing?.Invoke(this);

                if (IsWriter)
                    Lock.ExitWriteLock();
                else
                    Lock.ExitReadLock();

                _isDisposed = true;

                _onDisposed?.Invoke(this);
            }
        }

        ~LockWrapper()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: false);
        }

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            // After an explicit dispose, the finalizer is skipped.
            GC.SuppressFinalize(this);
        }
    }
}

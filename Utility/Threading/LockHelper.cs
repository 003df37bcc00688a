/*
 * Wraps a ReaderWriterLockSlim, fetched through a delegate on each acquisition, with logging and a
 * record of held locks. Reader locks are added to OutstandingLocks and the writer lock is stored
 * in _writeLock. RemoveLock or ClearWriteLock is handed to LockWrapper as the callback for each
 * kind. Every change to either record raises OnLockChanged with null sender and arguments.
 */
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Utility.Threading;

public class LockHelper
{
	public const int WriteLockTimeoutMS = 250;
	public const int ExtendedWriteLockTimeoutMS = 1000;

	private static readonly ILogger _logger = LogHelper.GetLogger("LockHelper");

	private readonly Func<ReaderWriterLockSlim> _getUnderlyingLock;

	public string Name { get; set; }

	public List<LockWrapper> OutstandingLocks = new();
	private readonly object _writeLockLock = new object();
	private LockWrapper _writeLock = null;
	public LockWrapper WriteLock => _writeLock;

	public event EventHandler OnLockChanged;

	public LockHelper(Func<ReaderWriterLockSlim> getUnderlyingLock, string logName)
	{
		_getUnderlyingLock = getUnderlyingLock;
		Name = logName;
	}

	public LockWrapper TryGetReaderLock(string intent, int msTimeout = WriteLockTimeoutMS)
	{
		var lw = LockWrapper.TryGetReaderLock(_getUnderlyingLock(), msTimeout, intent, null, RemoveLock);
		if (lw != null)
		{
			_logger.LogInformation("TryGetReaderLock for {Name} succeeded. Intent: {Intent}", Name, intent);
			AddLock(lw);
		}
		else
		{
			_logger.LogInformation("TryGetReaderLock for {Name} FAILED. Intent: {Intent}", Name, intent);
		}
		return lw;
	}

	public bool IsWriteLockHeld()
	{
		return WriteLock != null;
	}

	public LockWrapper TryGetWriterLock(string intent, int msTimeout = WriteLockTimeoutMS)
	{
		// A write lock already recorded here makes the call fail at once without touching the
		// underlying lock.
		var existingWriteLock = WriteLock;
		if (existingWriteLock != null)
		{
			_logger.LogInformation("Tried to acquire write lock for {Intent} with one already in use for {OtherIntent}", intent, existingWriteLock.TaskName);
			return null;
		}
		var lw = LockWrapper.TryGetWriterLock(_getUnderlyingLock(), msTimeout, intent, ClearWriteLock, null);
		if (lw != null)
		{
			_logger.LogInformation("TryGetWriterLock for {Name} succeeded. Intent: {Intent}", Name, intent);
			SetWriteLock(lw);
		}
		else
		{
			_logger.LogInformation("TryGetWriterLock for {Name} FAILED. Intent: {Intent}", Name, intent);
		}
		return lw;
	}

	/// <summary>
	/// Makes nAttempts + 1 tries with a delay between tries but not after the last; e.g. nAttempts
	/// 2 gives three tries and two delays. Each try still blocks the thread for up to msTimeout.
	/// </summary>
	public async Task<LockWrapper> TryGetWriterLockAsync(int msTimeout, int nAttempts, int retryTimeoutMs, string intent)
	{
		for (int ii = 0; ii <= nAttempts; ii++)
		{
			var lw = TryGetWriterLock(intent, msTimeout);
			if (lw != null)
			{
				return lw;
			}
			if (ii != nAttempts)
			{
				await Task.Delay(retryTimeoutMs);
			}
		}
		return null;
	}

	/// <summary>
	/// OutstandingLocks itself serves as the monitor, and the event is raised after the monitor is
	/// released.
	/// </summary>
	private void AddLock(LockWrapper lw)
	{
		lock (OutstandingLocks)
		{
			OutstandingLocks.Add(lw);
		}
		OnLockChanged?.Invoke(null, null);
	}

	private void RemoveLock(LockWrapper lw)
	{
		lock (OutstandingLocks)
		{
			OutstandingLocks.Remove(lw);
		}
		OnLockChanged?.Invoke(null, null);
	}

	private void SetWriteLock(LockWrapper lw)
	{
		lock (_writeLockLock)
		{
			// Keeps at most one recorded write lock; a second assignment throws.
			if (WriteLock != null)
			{
				throw new Exception("Cannot assign a 2nd write-lock when there is one already present.");
			}
			_writeLock = lw;
		}
		OnLockChanged?.Invoke(null, null);
	}

	private void ClearWriteLock(LockWrapper lw)
	{
		lock (_writeLockLock)
		{
			// Only the wrapper currently recorded may clear it; any other wrapper throws.
			if (WriteLock != lw)
			{
				throw new Exception("Clearing WriteLock with incorrect wrapper");
			}
			_writeLock = null;
		}
		OnLockChanged?.Invoke(null, null);
	}
}

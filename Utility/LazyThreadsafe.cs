/*
 * Creates values lazily and only once, with a lock guarding creation. Static helpers fill a
 * caller-owned field, an array slot or a version-tagged cache, and an instance wrapper holds one
 * item that is built on the first Acquire. Each locked helper checks without the lock and then
 * checks again inside it, so only the first caller to win the lock runs the factory and the rest
 * reuse its result. On the null-checked paths, a factory that returns null leaves the slot empty,
 * so the next call runs the factory again.
 */
using System;
using System.Runtime;
using System.Threading;
using System.Threading.Tasks;

namespace Utility
{
	public class LazyThreadsafe<T>
	{
		private T _item;
		private readonly object _lock = new object();
		private readonly Func<T> _creator;

		/// <param name="lockItem">REQUIRES access to be synchronized with SemaphoreSlim if using AllocateOnceAsync, othewise just inifinite blockage.</param>
		public static T AllocateOnce(ref T inst, object lockItem, Func<T> alloc)
		{
			// The lock is taken only while inst is still null; once it is set, callers read it
			// without locking.
			if ( inst is null ) lock ( lockItem )
				{
					if ( inst is null ) inst = alloc.Invoke();
				}
			return inst;
		}

		public static T AllocateOnce<K>(ref T inst, object lockItem, K k, Func<K, T> alloc)
		{
			if ( inst is null ) lock ( lockItem )
				{
					if ( inst is null ) inst = alloc.Invoke(k);
				}
			return inst;
		}

		public static T AllocateOnce<K>(ref T inst, System.Threading.Lock lockItem, K k, Func<K, T> alloc)
		{
			if ( inst is null ) using ( var scope = lockItem.EnterScope() )
				{
					if ( inst is null ) inst = alloc.Invoke(k);
				}
			return inst;
		}


		public static async Task<T> AllocateOnceAsync<K>(T inst, SemaphoreSlim semaphore, K context, Func<K, Task<T>> alloc)
		{
			if ( inst is null )
			{
				try
				{
					await semaphore.WaitAsync();
					var ret = await alloc.Invoke(context);
					return ret;
				}
				finally
				{
					semaphore.Release();
				}
			}
			else return inst;
		}

		public static T AllocateOnce(T[] coll, int idx, object lockItem, Func<T> alloc)
		{
			var item = coll[idx];
			// The slot is read again under the lock because another thread may have filled it
			// between the first read and entering the lock.
			if ( item is null ) lock ( lockItem )
				{
					item = coll[idx];
					if ( item is not null ) return item;
					item = alloc.Invoke();
					coll[idx] = item;
				}
			return item;
		}

		public static T EnsureVersion(ref T currentValue, ref long currentVersion, long actualVersion, object computeLock, Func<T> compute)
		{
			// Example: with currentVersion 3 and actualVersion 4, compute runs once and
			// currentVersion becomes 4; later calls passing 4 return the cached value without
			// locking.
			if ( currentVersion == actualVersion ) return currentValue;
			lock ( computeLock )
			{
				if ( currentVersion == actualVersion ) return currentValue;
				currentValue = compute.Invoke();
				currentVersion = actualVersion;
				return currentValue;
			}
		}

		public static T EnsureVersion_NotThreadsafe(ref T currentValue, ref long currentVersion, long actualVersion, Func<T> compute)
		{
			if ( currentVersion == actualVersion ) return currentValue;
			if ( currentVersion == actualVersion ) return currentValue;
			currentValue = compute.Invoke();
			currentVersion = actualVersion;
			return currentValue;
		}

		public static T EnsureVersion<K>(ref T currentValue, ref long currentVersion, long actualVersion, object computeLock, K k, Func<K, T> compute)
		{
			if ( currentVersion == actualVersion ) return currentValue;
			lock ( computeLock )
			{
				if ( currentVersion == actualVersion ) return currentValue;
				currentValue = compute.Invoke(k);
				currentVersion = actualVersion;
				return currentValue;
			}
		}

		public static T EnsureVersion_NotThreadsafe<K>(ref T currentValue, ref long currentVersion, long actualVersion, K k, Func<K, T> compute)
		{
			if ( currentVersion == actualVersion ) return currentValue;
			if ( currentVersion == actualVersion ) return currentValue;
			currentValue = compute.Invoke(k);
			currentVersion = actualVersion;
			return currentValue;
		}

		public LazyThreadsafe(Func<T> creator)
		{
			_creator = creator;
		}

		public T Touch()
		{
			return _item;
		}

		public T Acquire()
		{
			var item = _item;
			if ( item != null ) return item;

			lock ( _lock )
			{
				item = _item;
				if( item != null ) return item;

				item = _creator.Invoke();
				_item = item;
				return item;
			}
		}

		public void Evict()
		{
			// After eviction, the next Acquire calls the creator again, and until then Touch
			// returns the default value.
			_item = default(T);
		}
	}
}

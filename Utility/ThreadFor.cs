//A multi-thread compute loop. The idea here is to avoid 
//downtime and thread creation overhead between successive
//parallel loops. The ThreadFor is created where you want
//multi-threading to span some larger task. The parallelism
//used on the tasks controlled by a ThreadFor is then dictated
//by the size of the ThreadFor, which is created at the outer
//extent of the parallelized task. The benefit is reduced
//overhead from creating threads.

//Threads are only created when the ThreadFor loop is 
//created and are reused on each successive call.
// So the parallelism is optimal across successive parallel
//sections. A parallel section could have only one "parallel" 
//call, but most of the time you will have several holding
//the ThreadFor alive: MyThreadFor.Run(...)

using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Utility
{
	public class ThreadFor : IDisposable
	{
		/// <summary>
		/// Uses SmartFor with a parallelism of 1, so work runs serially.
		/// </summary>
		public static ThreadFor DefaultSingleThread = new ThreadFor(1, true);


		private static readonly Microsoft.Extensions.Logging.ILogger _logger = LogHelper.GetLogger(nameof(ThreadFor));

		public class Worker
		{
			private readonly int rank;
			public Thread thread;
			private readonly ThreadFor parent;

			// Each worker has a rank in the range 0..p-1. Creating a worker 
			// with rank 0 is special, as is done in ThreadFor for the main
			// thread.
			public Worker(int rank, ThreadFor parent)
			{
				this.rank = rank;
				this.parent = parent;

				// Rank 0 gets no thread. The thread that calls Run does its share.
				if ( rank > 0 )
				{
					thread = new Thread(new ThreadStart(WorkLoop));
					thread.Start();
				}
			}

			//This divides up the work so each worker computes only a portion.
			public void SliceWork(int count, out int start, out int stop)
			{
				// Example: count 10 on 4 threads gives [0,1], [2,4], [5,6], [7,9]. When count is
				// below numThreads, some ranks get start > stop, and the action must allow this.
				start = (int)(((float)(count * (rank))) / ((float)parent.numThreads));
				stop = (int)(((float)(count * (rank + 1))) / ((float)parent.numThreads)) - 1;
			}

			// The work loop is virtually identical for all workers
			public void WorkLoop()
			{
				try
				{
					// canExit is read only after the second barrier. Dispose sets it between the
					// two barriers.
					while ( !parent.canExit )
					{
						// The first barrier waits until Run has published operation and count. The
						// second barrier tells Run the slice is done.
						parent.barrier.SignalAndWait();

						int start;
						int stop;
						SliceWork(parent.count, out start, out stop);

						try
						{
							parent.operation(start, stop);
						}
						catch ( Exception ex )
						{
							// Run throws it after the second barrier.
							Interlocked.CompareExchange(ref parent.workerError, ex, null);
						}

						parent.barrier.SignalAndWait();
					}
				}
				catch ( Exception ex )
				{
					_logger.LogTrace("Exception in ThreadFor: {ex}", ex);
				}
			}
		}

		// The number of threads being used in this loop
		public readonly int numThreads;

		// The barrier object used to synchronize successive
		// parallel sections. .NET Barrier objects allow
		// the participant count to change within a loop. This
		// can add some complexity, but is a good choice if the
		// number of threads is a runtime parameter.
		public readonly Barrier barrier;

		// The array of worker objects doing the work. 
		public readonly Worker[] workers;

		// The user action to operate on index in [start, stop]
		private Action<int, int> operation;

		// End of the work range
		private int count;

		private bool active;

		// The first exception thrown by a worker's slice during the current Run
		private Exception workerError;

		// Controls shutdown of workers
		private bool canExit;

		// Set to true to hand the work to Parallel.SmartFor instead of the worker threads.
		public readonly bool useParallelFor = true;


		public readonly ParallelOptions parallelOptions;

		// Create a ThreadFor with the specified number of threads
		// Usually the count is anticipated to be the number of 
		// available processor cores. 
		public ThreadFor(int numThreads, bool useSmartFor = false)
		{
			// In SmartFor mode no threads, barrier or workers are created, and numThreads stays 0.
			useParallelFor = useSmartFor;

			if ( useParallelFor )
			{
				parallelOptions = new ParallelOptions();
				parallelOptions.MaxDegreeOfParallelism = numThreads;
			}
			else
			{
				// Number of threads we will use to execute the work
				this.numThreads = numThreads;

				// The synchronization barrier used to separate successive
				// parallel invocations. 
				barrier = new Barrier(numThreads);

				// Array of worker objects doing the work
				workers = new Worker[numThreads];

				active = false;

				// Thread ids are recorded before the workers start, so that new threads can be
				// told apart.
				ProcessThreadCollection currentThreads = System.Diagnostics.Process.GetCurrentProcess().Threads;
				System.Collections.Generic.List<int> activeIds = new System.Collections.Generic.List<int>();
				foreach ( ProcessThread thread in currentThreads )
				{
					activeIds.Add(thread.Id);
				}

				for ( int i = 0; i < numThreads; ++i )
				{
					workers[i] = new Worker(i, this);
				}

				ProcessThreadCollection allThreads = System.Diagnostics.Process.GetCurrentProcess().Threads;

				if ( numThreads > 1 )
				{
					int ctWrites = 0;
					// A warm-up run takes every worker through one full barrier cycle before
					// pinning.
					Run(numThreads, (start, stop) => { ctWrites++; });
					int i = 0;
					foreach ( ProcessThread procThread in allThreads )
					{
						// A thread is pinned unless it is waiting and already existed before the
						// workers started.
						if ( procThread.ThreadState != System.Diagnostics.ThreadState.Wait || !activeIds.Contains(procThread.Id) )
						{
							if ( RuntimeInformation.IsOSPlatform(OSPlatform.Windows) )
							{
								procThread.IdealProcessor = i;
								try
								{
									procThread.ProcessorAffinity = (IntPtr)(1 << i);
								}
								catch ( System.InvalidOperationException e )
								{
									_logger.LogWarning(e, "Error setting affinity in ThreadFor");
								}
							}
							// Cores are handed out even first. With 8 processors the order is
							// 0,2,4,6, then 1,3,5,7, then 0 again.
							i += 2;
							if ( i >= Environment.ProcessorCount )
							{
								if ( i % 2 == 0 ) { i = 1; } //Let's get the hyperthreaded thread in there.
								else { i = 0; }
							}
						}
					}
				}
			}
		}

		// Tear down the pool
		public void Dispose()
		{
			// SmartFor mode owns no threads to tear down.
			if ( useParallelFor ) return;
			// A no-op operation makes the shutdown round do no work.
			operation = (start, stop) => { };
			if ( numThreads > 1 )
			{
				// When using more than one thread, we synchronize the shutdown
				// through the worker loop.
				barrier.SignalAndWait();
				// Workers are already in their no-op round when this is set, so each one sees it
				// after the next barrier and leaves.
				canExit = true;
				barrier.SignalAndWait();

				for ( int i = 1; i < numThreads; ++i )
					// Joining using private Thread object
					workers[i].thread.Join();
			}
			for ( int i = 1; i < numThreads; ++i )
				// Joining using private Thread object
				workers[i].thread = null;
		}

		// Main method used to assign work to the ThreadFor pool once
		// it's created. This method distributes the work out among the
		// workers
		public void Run(int count, Action<int, int> action, int chunkSize = 128)
		{
			// chunkSize is the block length only in SmartFor mode. The worker threads ignore it.
			if ( useParallelFor )
			{
				Parallel.SmartFor(count, action, parallelOptions, chunkSize);
				return;
			}
			// Run must not be called from inside its own action.
			if ( active ) throw new Exception("Attempt to reenter ThreadFor Run");
			active = true;

			// Assign the operation that will be applied to ThreadFor's
			// [start, stop] index range. This operation will be passed to
			// the workers each of whom computes only a subsection of the
			// index range.
			operation = action;

			// Set the end of the work range
			this.count = count;
			workerError = null;

			// The main thread starts and runs
			// the loop, this releases the other threads
			barrier.SignalAndWait();

			// The main thread does work too.
			int start;
			int stop;
			workers[0].SliceWork(count, out start, out stop);

			try
			{
				operation(start, stop);
			}
			finally
			{
				// The main thread waits for the others to finish.
				barrier.SignalAndWait();

				active = false;
			}

			if ( workerError != null ) throw new AggregateException(workerError);
		}


		/// <summary>
		/// Lowers location only when newValue is smaller, retrying if another thread changed it
		/// between the read and the exchange. Example: 5 with 3 becomes 3 and returns true; 5 with
		/// 7 stays 5 and returns false.
		/// </summary>
		public static bool InterlockedInplaceMin(ref int location, int newValue)
		{
			int collidingValue;
            // Wait until it gets through without contention
            do
			{
                collidingValue = location;
                if ( collidingValue <= newValue ) return false; //Updated value wasn't the smallest, wasn't updated
				//Note that the CompareExchange will compare the old value.  If it changed then we keep loopin till the value is no longer at the last location we saw
			} while ( Interlocked.CompareExchange(ref location, newValue, collidingValue) != collidingValue );
			return true; //A new minimum was achieved.
		}
	}
}

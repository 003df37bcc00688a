using System;
using System.Buffers;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Threading;
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Utility
{
	public static class Parallel
	{
		private static readonly Microsoft.Extensions.Logging.ILogger _logger = LogHelper.GetLogger(nameof(Parallel));
		public const Int32 DefaultLoopSize = 4000;

		/// <summary>
		/// For loop that operates on starting and ending index values, with a fixed length per block.
		/// Only syntax sugar to more easily do this, i.e. no direct benefit other than less code on your end.
		/// </summary>
		public static void SmartFor(Int32 count, Action<Int32, Int32> StartToEndSubLoop, Int32 loopSize = DefaultLoopSize)
		{
			// Example: count 10000 with loopSize 4000 gives 3 blocks: [0,3999], [4000,7999],
			// [8000,9999]. Ends are inclusive.
			var numLoops = (Int32)Math.Ceiling((Double)count / (Double)(loopSize));
			var greatestIdx = count - 1;
			// A single block runs inline on the caller. Count 0 gives zero blocks, so the action
			// is never called.
			if ( numLoops == 1 ) { StartToEndSubLoop(0, count - 1); return; }
			System.Threading.Tasks.Parallel.For(0, numLoops, (n) =>
			{
				Int32 start = n * loopSize;
				Int32 end = ((n + 1) * loopSize) - 1;
				if ( end > greatestIdx ) end = greatestIdx;
				StartToEndSubLoop(start, end);
			});
		}

		/// <summary>
		/// For loop that operates on starting and ending index values, with a fixed length per block.
		/// Only syntax sugar to more easily do this, i.e. no direct benefit other than less code on your end.
		/// </summary>
		public static void SmartFor(Int32 count, Action<Int32, Int32> StartToEndSubLoop, ParallelOptions parallelOptions, Int32 loopSize = DefaultLoopSize)
		{
			var numLoops = (Int32)Math.Ceiling((Double)count / (Double)(loopSize));
			var greatestIdx = count - 1;
			// Null options fall back to one serial call over the whole range.
			if ( numLoops == 1 || parallelOptions == null ) { StartToEndSubLoop(0, count - 1); return; }
			System.Threading.Tasks.Parallel.For(0, numLoops, parallelOptions, (n) =>
			{
				Int32 start = n * loopSize;
				Int32 end = ((n + 1) * loopSize) - 1;
				if ( end > greatestIdx ) end = greatestIdx;
				StartToEndSubLoop(start, end);
			});
		}

		/// <summary>
		/// For loop that operates on starting and ending index values, with a fixed length per block.
		/// Only syntax sugar to more easily do this, i.e. no direct benefit other than less code on your end.
		/// </summary>
		/// <param name="loopSize">Optional! Defaultly set to '4000'.</param>
		public static void SmartForEach(List<Int32> items, SpanAction<Int32,Int32> SpanSubLoop, ParallelOptions parallelOptions, Int32 loopSize = DefaultLoopSize)
		{
			Int32 count = items.Count;

			var numLoops = (Int32)Math.Ceiling((Double)count / (Double)(loopSize));
			// Unlike SmartFor, a slice here has an exclusive end, and the second argument is
			// always 0.
			if ( numLoops == 1 || parallelOptions == null ) 
			{
				// The span views the list's own storage, so the list must not be resized while
				// this runs.
				var span = System.Runtime.InteropServices.CollectionsMarshal.AsSpan(items);
				SpanSubLoop(span, 0); return; 
			}

			System.Threading.Tasks.Parallel.For(0, numLoops, parallelOptions, (n) =>
			{
				var span = System.Runtime.InteropServices.CollectionsMarshal.AsSpan(items);
				Int32 start = n * loopSize;
				Int32 end = ((n + 1) * loopSize);
				if ( end > count ) end = count;

				SpanSubLoop(span[start..end], 0);
			});
		}

		/// <summary>
		/// Tasks must be unstarted, because RunSynchronously throws on a task that has already
		/// started. At most parallelLimitCount tasks run at once.
		/// </summary>
		public static async Task LimitAsyncLoadBalanced(IList<Task> tasks, Int32 parallelLimitCount = 8)
		{
			if ( parallelLimitCount < 1 ) throw new ArgumentException("Parallel limit set too low.");
			var ctTotal = 0;
			//Create the workers that will handle the tasks
			Task[] workers = new Task[parallelLimitCount];
			for ( int i = 0; i < parallelLimitCount; i++ )
			{
				workers[i] = Task.Run(() =>
				{
					while ( true ) //Threads will terminate after they have no more work to take.
					{
						// The interlocked claim hands each index to exactly one worker. An index
						// past the end stops that worker.
						Int32 myTaskNum = Interlocked.Increment(ref ctTotal) - 1;
						if ( myTaskNum >= tasks.Count ) break;
						var nullable_nextTask = tasks[myTaskNum];
						//Start ongoing task and await its completion before starting the next one.
						nullable_nextTask.RunSynchronously();
					}
					//If no more tasks to complete, the thread stops. Once all threads across the workers stop, the whole WhenAll completes.
				});
			}
			await Task.WhenAll(workers);
		}

		/// <summary>
		/// Tasks go round-robin into parallelLimitCount chains. With a limit of 8, tasks 0, 8 and
		/// 16 run one after another in slot 0. Null entries are skipped and take no slot.
		/// </summary>
		public static async Task LimitAsyncWorse(Func<IEnumerable<Task>> NextTask, Int32 parallelLimitCount = 8)
		{
			if ( parallelLimitCount < 1 ) throw new ArgumentException("Parallel limit set too low.");
			Int32 ctActive = 0;
			Int32 ctTotal = 0;
			//Create the workers that will handle the tasks
			Task[] workers = new Task[parallelLimitCount];
			List<Task> aggAll = new List<Task>();
			foreach ( var nullable_nextTask in NextTask() )
			{
				if ( nullable_nextTask is not null )
				{
					//Await the task running in a specific queue after the tasks before it by restarting a new task chained on the other, and leaving that one as the representative task of the worker for the remaining time.
					var idx = ctTotal % (parallelLimitCount);

					if ( workers[idx] is null )
					{
						workers[idx] = nullable_nextTask;
						nullable_nextTask.Start();
						Interlocked.Increment(ref ctActive);
					}
					else
					{
						// ContinueWith runs even when the earlier task faulted or was cancelled,
						// so the chain keeps going.
						var prevTask = workers[idx].ContinueWith((prevTask) =>
						{
							nullable_nextTask.Start();
							Interlocked.Increment(ref ctActive);
						});
						workers[idx] = nullable_nextTask;
					}
					var continuation = nullable_nextTask.ContinueWith(tDone =>
					{
						Interlocked.Decrement(ref ctActive);
					});
					aggAll.Add(nullable_nextTask);
					++ctTotal;
				}
			}
			// This awaits the user tasks themselves, so a fault in any of them surfaces here.
			await Task.WhenAll(aggAll);
		}

		public static ParallelOptions GetReasonableParallelOptions()
		{
			return new ParallelOptions() { MaxDegreeOfParallelism = 32 };
		}

		public static ParallelOptions FORCE_SERIAL_OPTIONS()
		{
			return new ParallelOptions() { MaxDegreeOfParallelism = 1 };
		}
	}
}

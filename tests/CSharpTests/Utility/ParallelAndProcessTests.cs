/*
 * Checks the parallel loop helpers and the process runner. Every index must be visited exactly
 * once, and an exception in a worker must reach the caller. The output lines, error lines and
 * progress ticks of a shell child must reach a parser.
 */
using Utility.Processes;
using Utility.Progress;

namespace CSharpTests.Utility;

public class ParallelAndProcessTests
{
	[Fact]
	public void SmartForCoversEveryIndexOnce()
	{
		var hits = new int[10_001];
		global::Utility.Parallel.SmartFor(hits.Length, (start, end) =>
		{
			// The end passed to the body is inclusive, hence <=; Interlocked lets a double visit
			// show up as a count of 2.
			for (int i = start; i <= end; i++) Interlocked.Increment(ref hits[i]);
		}, 4000);
		Assert.All(hits, h => Assert.Equal(1, h));
	}

	[Fact]
	public void ThreadForRaisesAnExceptionFromAWorkerSlice()
	{
		var pool = new global::Utility.ThreadFor(2);
		var run = Task.Run(() => pool.Run(2, (start, stop) =>
		{
			if (start == 1) throw new InvalidOperationException();
		}));
		// The exception thrown in the slice that starts at 1 is expected to come out of Wait
		// wrapped in an AggregateException.
		Assert.Throws<AggregateException>(() => { run.Wait(5000); });
		pool.Dispose();
	}

	[Fact]
	public void RunFeedsOutputLinesAndGdalProgressToTheParser()
	{
		var parser = new GDALConsoleProgressParser();
		var lines = new List<string>();
		var progress = new List<int>();
		parser.MessageReported += (s, m) => { lock (lines) lines.Add(m.EvaluatedMessage); };
		parser.ProgressReported += (s, p) => progress.Add(p);

		// The shell prints one stdout line, one stderr line and a progress string with no newline.
		// The parser must report both lines as messages, keep the stderr text, and report 10, 20
		// and 30 but not 0.
		var p = ProcessHelper.Run("/bin/sh", "-c \"echo Input file size; echo oops >&2; printf 0...10...20...30\"", false, parser);

		Assert.Equal(0, p.ExitCode);
		Assert.Contains("Input file size", lines);
		Assert.Contains("oops", lines);
		Assert.Equal("oops\n", parser.StandardErrorText.ToString());
		Assert.Equal([10, 20, 30], progress);
	}
}

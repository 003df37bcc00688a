namespace Utility;

/// <summary>
/// How a caller wants an operation spread over threads. The names grew in several places; each
/// names one of two ways of running, serial or parallel, so that every operation understands each
/// name it is given.
/// </summary>
public enum ParallelizationIntent
{
	/// <summary>Run on the calling thread.</summary>
	Serial = 0,
	None = Serial,
	Single = Serial,
	/// <summary>Tiles through one pair of buffers, in order.</summary>
	Performance = Serial,
	/// <summary>The caller may be waiting on other work; do not add threads.</summary>
	Stalling = Serial,
	YIELD_TO_PARENTS_PROCESSING = Serial,

	/// <summary>Run over several threads where the operation supports it.</summary>
	ParallelFor = 1,
	ParallelIfSupported = ParallelFor,
	Parallelized = ParallelFor,
	UseParallel = ParallelFor,
	Default = ParallelFor,
	WeakParallelism = ParallelFor,
	HeavyInternally = ParallelFor,
	Write = ParallelFor,
	Surfacing = ParallelFor,
}

/*
 * Round-trips data through the Pipe helpers and the BinaryWriter/BinaryReader extensions: strings,
 * string arrays, typed arrays including bools, DateTime and empty ones, a 2D char grid, a long
 * string and a streamable sparse matrix. Several tests read through TrickleStream, which returns
 * at most three bytes a call, so a reader has to keep reading until each item is complete. The
 * last test checks that a progress server nobody joined can still be disposed.
 */
using Utility.Extensions;
using Utility.Matrices;
using Utility.Progress;
using Utility.Systems;

namespace CSharpTests.Utility;

public class PipeTests
{
	[Fact]
	public void StringsRoundTripThroughABinaryStream()
	{
		var ms = new MemoryStream();
		var w = new BinaryWriter(ms);
		Pipe.WriteString(w, "Perimeter 1");
		// The empty middle entry checks that a zero-length string keeps its place in the array.
		Pipe.WriteStringArray(w, new[] { "a", "", "c" });
		ms.Position = 0;
		var r = new BinaryReader(ms);
		Assert.Equal("Perimeter 1", Pipe.ReadString(r));
		Assert.Equal(new[] { "a", "", "c" }, Pipe.ReadStringArray(r));
	}

	[Fact]
	public void ArraysOfValuesFlagsAndDatesRoundTrip()
	{
		var ms = new MemoryStream();
		var w = new BinaryWriter(ms);
		var when = new[] { new DateTime(2026, 1, 2, 3, 4, 5) };
		Pipe.WriteArray(w, new[] { 1.5, -2.0 });
		Pipe.WriteArray(w, new[] { true, false, true });
		Pipe.WriteArray(w, when);
		// The empty array, written last, must read back as empty after the three arrays before it.
		Pipe.WriteArray(w, Array.Empty<int>());
		ms.Position = 0;
		var r = new BinaryReader(ms);
		Assert.Equal(new[] { 1.5, -2.0 }, Pipe.ReadArray<double>(r));
		Assert.Equal(new[] { true, false, true }, Pipe.ReadArray<bool>(r));
		Assert.Equal(when, Pipe.ReadArray<DateTime>(r));
		Assert.Empty(Pipe.ReadArray<int>(r));
	}

	[Fact]
	public async Task StringsWrittenByWriteStringAReadBackOneAtATimeAsync()
	{
		var ms = new MemoryStream();
		var w = new BinaryWriter(ms);
		w.WriteStringA("fort63.h5");
		// A 1500-character string sits between two short ones, so its read has to consume exactly
		// its own bytes for the third string to come back intact.
		w.WriteStringA(new string('d', 1500));
		w.WriteStringA("fort64.h5");
		ms.Position = 0;
		var r = new BinaryReader(ms);
		Assert.Equal("fort63.h5", await r.ReadStringAsync());
		Assert.Equal(new string('d', 1500), await r.ReadStringAsync());
		Assert.Equal("fort64.h5", await r.ReadStringAsync());
	}

	[Fact]
	public void CharGridRoundTripsThroughWriteArrayAndReadBuffer()
	{
		var ms = new MemoryStream();
		char[,] grid = { { 'a', 'b' }, { 'c', 'd' } };
		new BinaryWriter(ms).WriteArray(grid);
		ms.Position = 0;
		new BinaryReader(ms).ReadBuffer(out char[,] back);
		Assert.Equal(grid, back);
	}

	// A pipe hands out a few bytes a read, as TrickleStream does.
	private class TrickleStream(byte[] data) : MemoryStream(data)
	{
		/// <summary>
		/// Both Read overloads cap each call at three bytes, so a reader that expects one call to
		/// fill its buffer gets short data.
		/// </summary>
		public override int Read(Span<byte> buffer) => base.Read(buffer[..Math.Min(3, buffer.Length)]);
		public override int Read(byte[] buffer, int offset, int count) => base.Read(buffer, offset, Math.Min(3, count));
	}

	[Fact]
	public void BufferReadsEveryItemFromAStreamThatHandsOutAFewBytesARead()
	{
		var ms = new MemoryStream();
		// 1000 doubles make 8000 bytes, which takes about 2667 reads of at most 3 bytes each.
		var values = Enumerable.Range(0, 1000).Select(i => i * 0.5).ToArray();
		new BinaryWriter(ms).WriteBuffer(values.AsMemory());
		Assert.Equal(values, new BinaryReader(new TrickleStream(ms.ToArray())).ReadBuffer<double>());
	}

	[Fact]
	public async Task StringReadsAsyncFromAStreamThatHandsOutAFewBytesARead()
	{
		var ms = new MemoryStream();
		new BinaryWriter(ms).WriteStringA("fort63.h5");
		Assert.Equal("fort63.h5", await new BinaryReader(new TrickleStream(ms.ToArray())).ReadStringAsync());
	}

	[Fact]
	public async Task StreamableObjectReadsFromAStreamThatHandsOutAFewBytesARead()
	{
		var a = new SparseMatrix<double>(1, 1);
		a.BuildRow(0, [0], [2.0]);
		var ms = new MemoryStream();
		StreamableObjectHelper.Write(ms, a);
		// Read asynchronously through the trickling stream, the matrix must still come back with
		// its single stored value 2.0.
		var back = Assert.IsType<SparseMatrix<double>>(await StreamableObjectHelper.ReadAsync(new TrickleStream(ms.ToArray())));
		Assert.Equal(2.0, back.GetDataRowColumn(0, 0));
	}

	[Fact]
	public void ProgressServerThatNoClientJoinedDisposes()
	{
		// A new Guid makes the pipe name unique to this server.
		var server = new NamedPipeProgressServer("progress-" + Guid.NewGuid().ToString("N"));
		server.ReportMessage("no one listens");
		// Record.Exception returns null only when Dispose throws nothing, even after a message was
		// reported to no client.
		Assert.Null(Record.Exception(server.Dispose));
	}
}

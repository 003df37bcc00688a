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
		Pipe.WriteStringArray(w, new[] { "a", "", "c" });
		ms.Position = 0;
		var r = new BinaryReader(ms);
		Assert.Equal("Perimeter 1", Pipe.ReadString(r));
		Assert.Equal(new[] { "a", "", "c" }, Pipe.ReadStringArray(r));
	}
}

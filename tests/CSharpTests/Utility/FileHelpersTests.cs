/*
 * Checks two path helpers: a relative name, written with backslashes or bare, resolves against the
 * folder that holds a project file, and a unique-name search steps past a taken name's counter.
 */
using Utility.Files;

namespace CSharpTests.Utility;

public class FileHelpersTests
{
	[Fact]
	public void RelativeNamesWrittenWithWindowsSeparatorsResolveBesideTheProject()
	{
		string project = Path.Combine(Path.GetTempPath(), "proj", "p.rasmap");
		string dir = Path.GetDirectoryName(project);
		Assert.Equal(Path.Combine(dir, "Terrain", "T1.hdf"), FileHelpers.MakeAbsoluteOLD(@".\Terrain\T1.hdf", project));
		Assert.Equal(Path.Combine(dir, "proj.prj"), FileHelpers.MakeAbsoluteOLD("proj.prj", project));
	}

	[Fact]
	public void UniqueNameBumpsACounterWrittenWithoutASpace()
	{
		// The predicate marks only report(2).txt as taken, and the expected result shows the
		// counter is read, bumped to 3 and rewritten with a space.
		Assert.Equal("report (3).txt", FileHelpers.GetUniqueFileName("report(2)", "txt", p => p == "report(2).txt"));
	}
}

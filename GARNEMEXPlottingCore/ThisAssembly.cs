[System.CodeDom.Compiler.GeneratedCode("Nerdbank.GitVersioning.Tasks", "3.5.109.64445")]
[System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
internal static class ThisAssembly
{
	internal const string AssemblyConfiguration = "Release";
	internal const string AssemblyFileVersion = "1.0.0.56328";
	internal const string AssemblyInformationalVersion = "1.0.0-beta+dc08aa8621";
	internal const string AssemblyName = "PlottingLibraryCore";
	internal const string AssemblyTitle = "PlottingLibraryCore";
	internal const string AssemblyVersion = "1.0.0.0";
	internal const string GitCommitId = "dc08aa8621be2c20acfd4adf079896d6694cefc0";
	internal static readonly global::System.DateTime GitCommitDate = new global::System.DateTime(637959202540000000L, global::System.DateTimeKind.Utc);
	internal const bool IsPrerelease = true;
	internal const bool IsPublicRelease = false;
	internal const string RootNamespace = "GARNEMEX.Plotting.Core";
}

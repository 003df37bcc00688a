namespace CSharpTests.H5Assist;

/// <summary>A file name in a fresh temporary folder, removed with the folder at the end of a test.</summary>
public sealed class TempH5 : IDisposable
{
    readonly string _dir = Directory.CreateTempSubdirectory("h5test").FullName;
    public string File(string name = "t.h5") => Path.Combine(_dir, name);
    public void Dispose() { try { Directory.Delete(_dir, true); } catch (IOException) { } }
}

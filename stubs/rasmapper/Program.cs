// Stand-in for the map program that is not in the tree (rasmapper.exe, started by LaunchRasMapper):
// a plain console program that prints the files it was started with.
Console.WriteLine("rasmapper stand-in started with:");
foreach (var file in args)
	Console.WriteLine(file);

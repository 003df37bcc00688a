/*
 * Static helpers for everyday file-system work. They pick names that don't collide with existing
 * files or directories, hash single files or whole directory trees, and convert paths between
 * relative and absolute forms. They also retry opens, deletes and write checks within a time
 * limit, format byte counts, and open files or folders with Windows shell tools. Several methods
 * use CanReadFile as their existence check and TryDelete as their way of clearing a file, so a
 * change to either one affects GetUniqueFileName, IsFileWritable and TryCopy.
 */
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Extensions.Logging;
using Utility.Extensions;
using Utility.Hashing;
using Utility.Progress;
using Utility.Logging;

namespace Utility.Files;

public static class FileHelpers {

    /// <summary>
    /// Used in two unrelated roles: as the character limit for paths in CanReadFile and
    /// FileExistsLongInternal, and as the byte size of read buffers in ComputeFileSHA256Async and
    /// CopyToAsync.
    /// </summary>
    const int MAX_PATH = 4096;


    /// <summary>
    /// Only LaunchExplorerAndSelect writes to this logger, to warn when it runs on a platform other
    /// than Windows.
    /// </summary>
    static readonly ILogger _logger = LogHelper.GetLogger("FileHelpers");


    /// <summary>
    /// Builds a shell item ID list for a path; the returned pointer has to be released with ILFree.
    /// </summary>
    [DllImport("shell32.dll")]
    static extern nint ILCreateFromPathW([MarshalAs(UnmanagedType.LPWStr)] string pszPath);

    /// <summary>
    /// With cild set to 0, pidlFolder is taken as the item itself, so the folder that contains it
    /// is opened with that item selected.
    /// </summary>
    [DllImport("shell32.dll")]
    static extern int SHOpenFolderAndSelectItems(nint pidlFolder, int cild, nint apidl, int dwFlags);

    [DllImport("shell32.dll")]
    static extern void ILFree(nint pidl);

    /// <summary>
    /// Returns the name unchanged when no file has it; otherwise splits it into directory, stem and
    /// extension and lets the three-argument overload add a counter, so "report.txt" becomes
    /// "report (1).txt" if that name is free.
    /// </summary>
    public static string UniqueFilename(string baseFilename) {
        if(File.Exists(baseFilename) == false) {
            return baseFilename;
        }

        string directory = Path.GetDirectoryName(baseFilename);
        string fn = Path.GetFileNameWithoutExtension(baseFilename);
        string extension = Path.GetExtension(baseFilename);

        return UniqueFilename(directory, fn, extension);
    }

    /// <summary>
    /// Only files are checked, not directories. Counters run from 1 to 999, and once all of them
    /// are taken the method throws instead of returning a name.
    /// </summary>
    public static string UniqueFilename(string directory, string baseFilename, string extension) {
        string filename = Path.Combine(directory, baseFilename + extension);

        if(File.Exists(filename) == false) {
            return filename;
        }
        
        for(int i = 1; i < 1000; i++) {
            filename = Path.Combine(directory, $"{baseFilename} ({i})" + extension);

            if(File.Exists(filename) == false) {
                return filename;
            }
        }
        throw new Exception("Error - do you really have 1000 files with the same name in the same directory?");
    }

    /// <summary>
    /// A name counts as taken if either a directory or a file has it, and no extension is added, so
    /// "out" becomes "out (1)", then "out (2)".
    /// </summary>
    public static string GetUniqueDirectory(string path) {
        return GetUniqueFileName(path, "", d => Directory.Exists(d) || File.Exists(d));
    }
    
    /// <summary>
    /// A missing leading dot is added to the extension, so "txt" and ".txt" give the same result.
    /// Without a custom checker, a name counts as taken when CanReadFile reports an existing file.
    /// </summary>
    public static string GetUniqueFileName(string pathWithoutExtension, string extension, Func<string, bool>? checkExists = null) {
        if(extension.Length > 0 && extension[0] != '.') {
            extension = extension.Insert(0, ".");
        }

        bool defaultChecker(string p) {
            return CanReadFile(p);
        }
        checkExists ??= defaultChecker;

        // Each pass either appends " (1)" or bumps an existing trailing counter, and the loop ends
        // at the first name the checker reports as free.
        while(checkExists(pathWithoutExtension + extension)) {
            // Walks back from the closing parenthesis to the opening one, collecting the text
            // between them. For "report (2)" that text is "2", which parses to 2; the space and
            // "(2)" are cut off and " (3)" is appended.
            if(pathWithoutExtension[^1] == ')') {
                int r = pathWithoutExtension.Length - 2;;
                string dig = "";
                while(pathWithoutExtension[r] != '(') {
                    dig = dig.Insert(0, pathWithoutExtension[r].ToString());
                    r--;
                }
                
                // Text inside the parentheses that isn't a number is left alone and a new counter
                // is added, so "a (b)" becomes "a (b) (1)".
                if(!int.TryParse(dig, out int num)) {
                    pathWithoutExtension += " (1)";
                } else {
                    pathWithoutExtension = pathWithoutExtension.Remove(r > 0 && pathWithoutExtension[r - 1] == ' ' ? r - 1 : r);
                    pathWithoutExtension = pathWithoutExtension +  " (" + (num + 1) + ")";
                }
            } else {
                pathWithoutExtension += " (1)";
            }
        }
        return pathWithoutExtension + extension;
    }


    /// <summary>
    /// Throws ArgumentException if the directory doesn't exist. Every file matching the pattern in
    /// the whole tree is read fully into memory and passed to the Hash in the order
    /// Directory.GetFiles returns them. Only file contents are passed in, not names.
    /// </summary>
    public static string DirectoryHash(string directory, string fileSearchPattern) {
        if(Directory.Exists(directory) == false) {
            throw new ArgumentException();
        }

        string[] files = Directory.GetFiles(directory, fileSearchPattern, SearchOption.AllDirectories);

        Hash hash = new();
        foreach(var fn in files) {
            byte[] bytes = File.ReadAllBytes(fn);
            hash.Add(bytes);
        }

        return hash.HashString();
    }


    /// <summary>
    /// Computes the MD5 of a given file. Returns an upper-case string representation.
    /// </summary>

    public static string ComputeFileMD5(string filename) {
        // Throws FileNotFoundException before opening the file. The stream is hashed in one call
        // and the digest is turned into hex.
        if(File.Exists(filename) == false) {
            throw new FileNotFoundException(nameof(filename));
        }

        using FileStream fs = File.OpenRead(filename);
        byte[] hashBytes = MD5.HashData(fs);

        return Convert.ToHexString(hashBytes);
    }

    /// <summary>
    /// Same steps as ComputeFileMD5, but uses SHA-256 and opens the stream explicitly with read
    /// access.
    /// </summary>
    public static string ComputeFileSHA256(string filename) {
        if(File.Exists(filename) == false) {
            throw new FileNotFoundException(nameof(filename));
        }

        using FileStream fs = new (filename, FileMode.Open, FileAccess.Read);
        byte[] hashBytes = SHA256.HashData(fs);

        return Convert.ToHexString(hashBytes);
    }
    
    // Computes SHA256 in 4096 byte chunks
    public static async Task<string> ComputeFileSHA256Async(string filename, ProgressReporter? pr = null) {

        // Without a reporter, ProgressReporter.None() is used, so the progress calls below never
        // need a null check.
        if(File.Exists(filename) == false) {
            throw new FileNotFoundException(nameof(filename));
        }
        pr ??= ProgressReporter.None();

        // The file is opened for asynchronous reads, and other readers may share it while it is
        // hashed.
        using var fs = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read, bufferSize: MAX_PATH, useAsync: true);
        using var hs = SHA256.Create();

        var buffer = new byte[MAX_PATH];
        long totalBytes = 0;
        long fileLen = fs.Length;
        int bytesRead;

        // Every read that fills the whole 4096-byte buffer is hashed as an intermediate block and
        // reported as a fraction of the file length. For a 10000-byte file, two full reads report
        // about 0.41 and 0.82, and the last 1808 bytes end the loop.
        while((bytesRead = await fs.ReadAsync(buffer)) > 0) {
            totalBytes += bytesRead;
            
            // DO NOT call TransformFinalBlock here - wait until we've read the entire file!
            if(bytesRead < MAX_PATH) {
                // A read shorter than the buffer is treated as the last chunk; it is left in the
                // buffer for TransformFinalBlock to hash.
                break;
            }
            hs.TransformBlock(buffer, 0, MAX_PATH, null, 0);
            pr.ReportProgressFraction((float)totalBytes / fileLen);
        }
        
        // A final read of zero bytes means the file size is exactly divisible by MAX_PATH; the hash still has to be finalized.
        hs.TransformFinalBlock(buffer, 0, bytesRead);

        byte[] hashBytes = hs.Hash!;
        // Completion is reported as 100 through ReportProgress, not as a fraction.
        pr.ReportProgress(100);

        return Convert.ToHexString(hashBytes);
    }
    
    // uses default fs settings
    public static async Task<string> ComputeFileMD5Async(string filename) {
        if(File.Exists(filename) == false) {
            throw new FileNotFoundException(nameof(filename));
        }

        using FileStream fs = new (filename, FileMode.Open, FileAccess.Read);
        // Hashes with the stream's default buffering and doesn't report progress.
        byte[] hashBytes = await MD5.HashDataAsync(fs);

        return Convert.ToHexString(hashBytes);
    }
    
    
    public static void EnsurePathExists(string filename) {
        // A bare name has no directory part to create. CreateDirectory also creates missing parents.
        string directory = Path.GetDirectoryName(filename);
        if(string.IsNullOrEmpty(directory) == false && Directory.Exists(directory) == false) {
            Directory.CreateDirectory(directory);
        }
    }

    /// <summary>
    /// Retries only on IOException, sleeping the given number of milliseconds between tries (a
    /// negative value is treated as 0). Any other exception, such as a missing permission, reaches
    /// the caller. Returns null after num failed tries, or at once if num is 0 or less. The caller
    /// owns the returned stream and must dispose it.
    /// </summary>
    public static FileStream? WaitForFile(string fullPath, FileMode mode, FileAccess access, FileShare share, int num = 20, int sleepBetweenTries = 50) {
        for(int i = 0;i < num; i++) {
            FileStream? fs = null;
            try {
                fs = new (fullPath, mode, access, share);
                return fs;
            } catch(IOException) {
                fs?.Dispose();
                Thread.Sleep(Math.Max(0, sleepBetweenTries));
                continue;
            }
        }
        return null;
    }

    /// <summary>
    /// Returns true if <c>FileStream</c> can be used to open <c>filename</c> with the combo of FileMode.Append, FileAccess.Write and FileShare.None.
    /// </summary>
    public static bool IsFileWritable(string filename) {
        // The existence check comes first because opening in Append mode creates a missing file.
        // If the file didn't exist before, the empty file this probe created is deleted again, so
        // the probe leaves no file behind. Any exception counts as not writable.
        try {
            bool canRead = CanReadFile(filename);
            
            using(FileStream fs = new(filename, FileMode.Append, FileAccess.Write, FileShare.None)) {
            }
            if(!canRead) {
                TryDelete(filename);
            }
            return true;
        } catch {
            return false;
        }
    }
    
    
    /// <summary>
    /// Attempts to <c>File.Copy</c>. Will not throw an exception.
    /// </summary>
    public static bool TryCopy(string baseFilename, string destFilename) {
        try {
            // The source must exist. The destination is cleared through TryDelete, and the copy
            // runs only if that succeeds, because File.Copy is called without overwrite and would
            // fail on an existing destination.
            if(CanReadFile(baseFilename) == false) {
                return false;
            }
            if(TryDelete(destFilename)) {
                File.Copy(baseFilename, destFilename);
                return true;
            }
            return false;
        } catch {
            return false;
        }
    }


    /// <summary>
    /// Attempts to delete a file, repeatedly, with timeout specified.
    /// </summary>
    /// <param name="fullPath">Name of file to try delete.</param>
    /// <param name="timeoutMS">Timeout in MS.</param>
    /// <returns>True if file was deleted within timeout specified.</returns>
    public static bool TryDelete(string fullPath, int timeoutMS = 1000) {
        // A timeout of 0 or less becomes 1 ms, so the delete is still tried once.
        if(timeoutMS <= 0) {
            timeoutMS = 1;
        }

        // Tries the delete once per 50 ms of timeout, rounded up, and sleeps 50 ms after each
        // failure. The default 1000 ms gives 20 tries, and 120 ms gives 3. Because File.Delete
        // doesn't throw for a missing file, a path that doesn't exist returns true on the first
        // try.
        for(int i = (int)Math.Ceiling(timeoutMS / 50.0); i > 0; i--) {
            try {
                File.Delete(fullPath);
                return true;
            } catch {
                Thread.Sleep(50);
            }
        }
        return false;
    }


    /// <summary>
    /// Checks write access of a file by opening an empty write buffer, repeatedly until write access is possible.
    /// </summary>
    /// <param name="fullPath">Name of file to check write access.</param>
    /// <param name="timeoutMS">Timeout in MS.</param>
    /// <returns>True if writing to file succeeds within timeout specified.</returns>
    public static bool WaitUntilFileIsWriteable(string fullPath, int timeoutMS = 1000) {
        if(timeoutMS <= 0) {
            timeoutMS = 1;
        }

        // Uses the same retry count as TryDelete. File.OpenWrite opens the file, or creates it if
        // it is missing, and closes it straight away; only the fact that it opened matters.
        for(int i = (int)Math.Ceiling(timeoutMS / 50.0); i > 0; i--) {
            try {
                using(File.OpenWrite(fullPath)) {
                    return true;
                }
            } catch {
                Thread.Sleep(50);
            }
        }
        return false;
    }


    /// <summary>
    /// Tests whether an existing file can be moved away and back by renaming it
    /// </summary>
    public static bool TestCanDelete(string path) {
        try {
            // GetTempFileName creates an empty temporary file, and the first move overwrites it.
            // Moving the file back restores the original path, so on success the file ends up
            // where it started.
            string tn = Path.GetTempFileName();
            File.Move(path, tn, overwrite: true);
            File.Move(tn, path, overwrite: true);
            return true;
        } catch( Exception ) {
            return false;
        }
    }


    /// <summary>
    /// Throws if the target isn't rooted. A trailing separator is added to the base directory, so
    /// MakeRelative(@"C:\a", @"C:\a\b\c.txt") gives @"b\c.txt".
    /// </summary>
    public static string MakeRelative(string relativeToDirectory, string targetPath) {
        if(Path.IsPathRooted(targetPath) == false) {
            throw new ArgumentException($"{targetPath.InDoubleQuotes()} is not rooted.");
        }
        if(relativeToDirectory.EndsWith("/") == false && relativeToDirectory.EndsWith("\\") == false) {
            relativeToDirectory = $"{relativeToDirectory}{Path.DirectorySeparatorChar}";
        }

        return Path.GetRelativePath(relativeToDirectory, targetPath);
    }

    public static string MakeRelative(string relativeToDirectory, string targetPath, out bool isRelative) {
        var rel = MakeRelative(relativeToDirectory, targetPath);
        // Path.GetRelativePath returns the target unchanged when no relative form exists, for
        // example on a different drive; in that case the result is fully qualified and isRelative
        // is false.
        isRelative = Path.IsPathFullyQualified(rel) == false;
        return rel;
    }

    /// <summary>
    /// Rejects a fully qualified second argument. Path.GetFullPath resolves ".." segments, so base
    /// C:\a\b with "..\c" gives C:\a\c.
    /// </summary>
    public static string MakeAbsolute(string baseDirectory, string relativePath) {
        if(Path.IsPathFullyQualified(relativePath)) {
            throw new ArgumentException($"{nameof(relativePath)} cannot be fully qualified.");
        }

        return Path.GetFullPath(Path.Combine(baseDirectory, relativePath));
    }

    public static string SanitizeForOS(string path) {
        // Turns every separator into the one the current OS uses: backslashes on Windows, forward
        // slashes elsewhere.
        if(RuntimeInformation.IsOSPlatform(OSPlatform.Windows)) {
            path = path.Replace("/", "\\");
        } else {
            path = path.Replace("\\", "/");
        }
        return path;
    }


    /// <summary>
    /// Creates a relative path
    /// ex: MakeRelativeOLD(@"c:\folder1\folder2\game.exe", @"c:\folder1\") => @".\folder2\game.exe"
    /// </summary>
    /// <param name="filename">file path to make relative</param>
    /// <param name="baseFilename">base path to make relative to</param>
    /// <returns></returns>
    public static string MakeRelativeOLD(string filename, string baseFilename) {
        // An empty or null filename gives an empty string. Both paths are reduced to their
        // directories, and the directory segments are compared from the front with RoughlyEquals.
        if(string.IsNullOrEmpty(filename)) {
            return "";
        }

        string output = "";

        string d1 = Path.GetDirectoryName(baseFilename);
        string d2 = Path.GetDirectoryName(filename);

        // If both directories are the same, the result is just ".\" followed by the file name.
        if(d1 == d2) {
            output = Path.Combine(".", Path.GetFileName(filename));
        } else {
            string[] list2 = d2.Split(Path.DirectorySeparatorChar);
            string[] list1 = d1.Split(Path.DirectorySeparatorChar);
            int index = -1;


            // index ends at the last leading segment the two directories share. For base
            // c:\folder1\ and file c:\folder1\folder2\game.exe the segments are [c:, folder1] and
            // [c:, folder1, folder2], so index is 1.
            for(int i = 0; i < list1.Length; i++) {
                if(i > list2.Length - 1 || !list1[i].RoughlyEquals(list2[i])) {
                    break;
                }
                index = i;
            }

            // If not even the first segment matches, for example on different drives, the filename
            // is returned unchanged.
            if(index < 0) {
                output = filename;
            } else {
                // If the base directory is fully shared, the result starts at "."; otherwise there
                // is one ".." for each base segment past the shared part. Base c:\f1\f2\x with
                // file c:\f1\y.txt gives ..\y.txt.
                if(index == list1.Count() - 1) {
                    output = ".";
                } else {
                    for(int i = index + 1; i < list1.Length; i++) {
                        output = Path.Combine(output, "..");
                    }
                }

                for(int i = index + 1; i < list2.Length; i++) {
                    output = Path.Combine(output, list2[i]);
                }

                output = Path.Combine(output, Path.GetFileName(filename));
            }
        }
        return output;
    }

    /// <summary>
    /// An empty or null filename gives an empty string. Backslashes in the filename are turned into
    /// the OS separator first, and then the filename's segments are resolved against the directory
    /// of baseFilename.
    /// </summary>
    public static string MakeAbsoluteOLD(string filename, string baseFilename) {
        if(string.IsNullOrEmpty(filename)) {
            return "";
        }


        string output;
        filename = filename.Replace('\\', Path.DirectorySeparatorChar); // names stored with Windows separators

        string d1 = Path.GetDirectoryName(baseFilename);
        string[] list1 = d1.Split(Path.DirectorySeparatorChar);
        string[] list2 = filename.Split(Path.DirectorySeparatorChar);

        // A name with a single segment is joined to the base directory. A name starting with "."
        // has its later segments joined to the base directory.
        if(list2.Length == 1) {
            output = d1 + Path.DirectorySeparatorChar + filename;
        } else if(list2[0] == ".") {
            output = d1;
            for(int i = 1; i < list2.Length; i++) {
                output = Path.Combine(output, list2[i]);
            }
        } else if(list2[0] == "..") {
            int index = -1;

            for(int i = 0; i <= list2.Count() - 1; i++) {
                if(list2[i] != "..") {
                    break;
                }
                index = i;
            }

            output = Path.GetPathRoot(d1);
            index++;
            for(int i = 1; i < list1.Length - index; i++) {
                output = Path.Combine(output, list1[i]);
            }

            for(int i = index; i < list2.Length; i++) {
                output = Path.Combine(output, list2[i]);
            }

        } else {
            // Any other path with more than one segment, whether rooted or a bare relative one
            // like "sub\file", is returned unchanged.
            output = filename;
        }

        return output;
    }


    /// <summary>
    /// The thresholds are strict and use powers of 1024, with three decimal places. 1024 gives
    /// "1024 Bytes" and 1536 gives "1.5 KB". The gigabyte case divides in decimal so that the long
    /// value converts without loss.
    /// </summary>
    public static string PrettyByteCount(long numBytes) {
        if(numBytes > 1024 * 1024 * 1024L) {
            return decimal.Round((decimal)numBytes / (1024 * 1024 * 1024), 3) + " GB";
        }

        if(numBytes > 1024 * 1024) {
            return Math.Round(numBytes / (1024.0 * 1024), 3) + " MB";
        }

        if(numBytes > 1024) {
            return Math.Round(numBytes / 1024.0, 3) + " KB";
        }

        return numBytes + " Bytes";
    }


    /// <summary>
    /// Copies the source stream to destination stream asynchronously.
    /// </summary>
    /// <param name="source">The source stream to copy from.</param>
    /// <param name="destination">The destination stream to copy to.</param>
    /// <param name="cancellationToken">Token to cancel the operation.</param>
    /// <param name="bufferSize">The buffer size for copying operations.</param>
    public static async Task CopyToAsync(this Stream source, Stream destination, CancellationToken cancellationToken = default, int bufferSize = MAX_PATH) {
        // Each chunk read is written out in full before the next read. The token is passed to both
        // calls and is also checked after every write.
        byte[] buffer = new byte[bufferSize];
        int totalRead = 0;
        while (await source.ReadAsync(buffer, 0, buffer.Length, cancellationToken) is var bytesRead && bytesRead > 0) {
            await destination.WriteAsync(buffer, 0, bytesRead, cancellationToken);
            cancellationToken.ThrowIfCancellationRequested();
            totalRead += bytesRead;
        }
    }

    /// <summary>
    /// Rejects null, empty and whitespace-only strings, and any string that contains a character
    /// from Path.GetInvalidPathChars. It doesn't check whether the path exists.
    /// </summary>
    public static bool IsValidPath(string path) {
        return !string.IsNullOrWhiteSpace(path) && path.IndexOfAny(Path.GetInvalidPathChars().ToArray()) == -1;
    }

    public static bool IsValidAbsolutePath(string path) {
        // Adds two checks to IsValidPath: the path must be rooted, and its root must not be just
        // the separator character. A path like @"\temp" on Windows, whose root is "\", is
        // rejected.
        return !string.IsNullOrWhiteSpace(path) && path.IndexOfAny(Path.GetInvalidPathChars().ToArray()) == -1 && Path.IsPathRooted(path) && !Path.GetPathRoot(path).Equals(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal);
    }

    // Seems like FileInfo.Exists has problems with paths >= MAX_PATH since it converts it to short name first.
    // Note OS/shell may need to have long-path enabled via user groups or local policies, or .app config.
    public static bool CanReadFile(string path) => CanReadFile(path, out _, out _);
    public static bool CanReadFile(string path, out FileState status, out string message) {

        // Paths of 4096 characters or more are reported as PathTooLong without any file-system
        // call. A null path skips this check and is reported as FileNotFound.
        if(path?.Length >= MAX_PATH) {
            status = FileState.PathTooLong;
            message = "File path exceeds max allowable characters in Windows: " + MAX_PATH.ToString();
            return false;
        }

        try {
            // Only files count: an existing directory at the path is reported as FileNotFound.
            // Exceptions are turned into a status and message, so this method never throws.
            bool exists = File.Exists(path);
            if(exists) {
                status = FileState.Exists;
                message = "";
                return true;
            }
            status = FileState.FileNotFound;
            message = "File not found.";
            return false;

        } catch(DriveNotFoundException) {
            status = FileState.DriveLetterNotFound;
            message = "Drive not found.";
            return false;
        } catch(Exception e) {
            status = FileState.UnknownError;
            message = e.Message;
            return false;
        }
    }

    /// <summary>
    /// Helpful for giving a list of filenames without using full paths for each: the directory common to all of them is replaced by "...",
    /// e.g. C:\folder1\folder2\game.exe and C:\folder1\folder3\data.bin become ...\folder2\game.exe and ...\folder3\data.bin
    /// </summary>
    /// <param name="absolutePaths">strings of absolute paths to be condensed</param>
    /// <returns></returns>
    public static List<string> CondenseFilenames(IList<string> absolutePaths) {
        // Works on a copy, so the caller's list is never changed. Each round cuts every entry back
        // to its parent directory until all entries share the same directory.
        IList<string> absoluteFilenames = new List<string>(absolutePaths);

        List<string> result = [];


        foreach(var abs in absoluteFilenames) {
            var d = Path.GetDirectoryName(abs);
            if(d != null && !d.EndsWith(Path.DirectorySeparatorChar)) {
                d = d + Path.DirectorySeparatorChar;
            }
            result.Add(d);
        }

        bool ex = false;


        // For C:\folder1\folder2\game.exe and C:\folder1\folder3\data.bin, the first round finds
        // the directories ...folder2\ and ...folder3\, which differ, so each entry is cut back to
        // its directory. In the second round both give C:\folder1\, which is then removed from
        // each original path.
        while(result.Count > 0 && !ex) {
            result.Clear();
            foreach(var abs in absoluteFilenames) {
                var dirPath = Path.GetDirectoryName(abs);
                if (dirPath != null && !dirPath.EndsWith(Path.DirectorySeparatorChar)) {
                    dirPath = dirPath + Path.DirectorySeparatorChar;
                }
                result.Add(dirPath);
            }

            // Succeeds once every entry has the same non-null directory; that shared directory is
            // removed once from each original path, and "..." plus a separator is put in front.
            if (result.Distinct().Count() == 1 && result.First() != null) {
                List<string> actual = [];
                foreach(var str in absolutePaths) {
                    StringBuilder temp = new();
                    if(!ex) {
                        temp.Append("..." + Path.DirectorySeparatorChar);
                    }

                    temp.Append(str.RemoveFirstInstance(result.First()));
                    actual.Add(temp.ToString());
                }
                return actual;

            } else {
                for(int i = 0; i < absoluteFilenames.Count; i++) {
                    // Stops the search once an entry has no parent, such as a root, or contains no
                    // separator; the original paths are then returned unchanged. An empty input
                    // skips the loop and gives an empty list.
                    if(result[i] == null || absoluteFilenames[i].Contains(Path.DirectorySeparatorChar) == false) {
                        ex = true;
                    } else {
                        absoluteFilenames[i] = result[i][0..^1];
                    }
                }
            }
        }
        return absolutePaths.ToList();

    }
        
    /// <summary>
    /// avoids .Exists() problems in PathTooLong case
    /// </summary>
    private static bool FileExistsLongInternal(string path) {

        // Splits on backslashes and builds a prefix of whole segments until adding the next one
        // would reach 4096 characters. The segments that don't fit stay in split for the walk
        // below.
        string[] split = path.Split('\\');
        StringBuilder buildPath = new StringBuilder(split[0]);
        for(int i = 1;i < split.Length; i++) {
            if((buildPath.Length + split[i].Length) >= MAX_PATH) {
                split = split.Skip(i).ToArray();
                break;
            }
            buildPath.Append("\\" + split[i]);
        }

        DirectoryInfo dir = new DirectoryInfo(buildPath.ToString());
        bool exists = dir.Exists;
        if(exists) {
            // Each remaining segment except the last must match a subdirectory name exactly,
            // compared case-sensitively, and the last one must match a file name in the directory
            // reached. The directory listings are read through DirectoryInfo, not through a full
            // path lookup.
            for(int i = 0; i < split.Length - 1 & exists; i++) {
                exists = false;
                foreach(DirectoryInfo d in dir.GetDirectories()) {
                    if(d.Name == split[i]) {
                        dir = d;
                        exists = true;
                        break;
                    }
                }
            }

            if(exists) {
                exists = false;
                foreach(FileInfo f in dir.GetFiles()) {
                    if(f.Name == split[split.Length - 1]) {
                        exists = true;
                        break;
                    }
                }
            }
        }
        return exists;
    }



    /// <summary>
    /// Opens windows explorer and selects the indicated file or directory. Intended for user-curiousity purposes only.
    /// </summary>
    public static void OpenFolderAndSelect(string fileOrDirectory) {
        LaunchExplorerAndSelect(fileOrDirectory);
    }

    public static void LaunchExplorerAndSelect(this string fileOrDirectory) {

        // On any platform other than Windows, nothing is opened; a warning naming the OS
        // description is logged.
        if(RuntimeInformation.IsOSPlatform(OSPlatform.Windows)) {
            LaunchExplorerAndSelect_Windows(fileOrDirectory);
        } else {
            _logger.LogWarning("Launching file explorer not supported on {Platform}", RuntimeInformation.OSDescription);
        }
    }

    private static void LaunchExplorerAndSelect_Windows(string filePath) {
        // Throws ArgumentNullException for an empty string as well as for null.
        if(string.IsNullOrEmpty(filePath)) {
            throw new ArgumentNullException(nameof(filePath));
        }

        // The item ID list is freed right after the shell call, so the pointer is never used
        // outside this method.
        var pidl = ILCreateFromPathW(filePath);
        SHOpenFolderAndSelectItems(pidl, 0, IntPtr.Zero, 0);
        ILFree(pidl);
    }

    public static void LaunchWithDefaultViewer(string fn) {
        string ext = Path.GetExtension(fn);

        // .txt and .log files, compared with RoughlyEquals, go to the text viewer on every
        // platform. Other files are opened through shell execution, but only on Windows and only
        // for a non-empty name.
        if(ext.RoughlyEquals(".txt") || ext.RoughlyEquals(".log")) {
            OpenTextFileWithDefaultViewer(fn);
        } else if(RuntimeInformation.IsOSPlatform(OSPlatform.Windows) && !string.IsNullOrEmpty(fn)) {
            Process ps = Process.Start(new ProcessStartInfo(fn) { UseShellExecute = true });
        }
    }

    public static void OpenTextFileWithDefaultViewer(string fn, bool tryScrollToEnd = false) {
        if(RuntimeInformation.IsOSPlatform(OSPlatform.Windows)) {
            // notepad++ is used if it can be found through GetFullPath, otherwise notepad. On
            // platforms other than Windows this method does nothing.
            if(ExistsOnPath("notepad++.exe")) {
                List<string> args = new() { fn ?? "" };
                if(tryScrollToEnd) {
                    // Passes a very large line number so notepad++ opens at the last line.
                    args.Add("-n");
                    args.Add("99999999");
                }
                Process ps = Process.Start("notepad++.exe", args);
            } else {
                Process ps = Process.Start("notepad.exe", new[] { fn ?? "" });
            }
        }
    }

    public static bool ExistsOnPath(string fileName) {
        return GetFullPath(fileName) != null;
    }

    /// <summary>
    /// Looks for the name relative to the current directory first, then in each directory listed in
    /// PATH in order. Returns null if no match is found, which ExistsOnPath turns into false.
    /// </summary>
    public static string GetFullPath(string fileName) {
        if(File.Exists(fileName))
            return Path.GetFullPath(fileName);

        var values = Environment.GetEnvironmentVariable("PATH");
        foreach(var path in values.Split(Path.PathSeparator)) {
            var fullPath = Path.Combine(path, fileName);
            if(File.Exists(fullPath))
                return fullPath;
        }
        return null;
    }

    public static int CountFilesInDirectory(string basePath, string folderName) {
        return CountFilesInDirectory(Path.Combine(basePath, folderName));
    }

    /// <summary>
    /// Counts only the files directly in the directory, not those in subdirectories. A missing
    /// directory gives 0 and no exception.
    /// </summary>
    public static int CountFilesInDirectory(string path) {
        if(Directory.Exists(path) == false) {
            return 0;
        }

        return Directory.GetFiles(path).Length;
    }
}

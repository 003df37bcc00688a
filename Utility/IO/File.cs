/*
 * Reads text files of key-delimiter-value lines into dictionaries, and forwards a few file calls
 * to System.IO.File. The single-value overload keeps the first value seen for each key. The list
 * overloads collect every value of a repeated key in line order. The filename list overload reads
 * all lines and hands them to the string-array overload.
 */
using System;
using System.Collections.Generic;

namespace Utility.IO;

public static class File
{
    public static void ParseKVPDelimitedFile(string filename, char delimeter, out Dictionary<string, string> kvp)
    {
        var lines = System.IO.File.ReadAllLines(filename);
        kvp = new();

        foreach (var line in lines)
        {
            var split = line.Split(delimeter);

            // Lines without the delimiter give only one field and are skipped.
            if (split.Length >= 2)
            {
                var lhs = split[0].Trim();

                // join all remaining into rhs
                var rhs = "";
                if (split.Length == 2)
                {
                    rhs = split[1].Trim();
                }
                else
                {
                    // With three or more fields, the value is everything after the first
                    // delimiter, untrimmed; for "a=b=c" with '=', the key is "a" and the value is
                    // "b=c".
                    rhs = line[(line.IndexOf(delimeter) + 1)..];
                }

                // The first occurrence of a key wins; later lines with the same trimmed key are
                // dropped.
                if (!kvp.ContainsKey(lhs))
                {
                    kvp[lhs] = rhs;
                }
            }
        }
    }

    public static void ParseKVPDelimitedFile(string filename, char delimeter,
        out Dictionary<string, List<string>> kvp)
    {
        var lines = System.IO.File.ReadAllLines(filename);

        ParseKVPDelimitedFile(lines, delimeter, out kvp);
    }

    public static void ParseKVPDelimitedFile(string[] lines, char delimeter, out Dictionary<string, List<string>> kvp)
    {
        kvp = new();

        foreach (var line in lines)
        {
            var split = line.Split(delimeter);
            // Only lines with exactly one delimiter count here, so "a=b=c" is skipped.
            if (split.Length == 2)
            {
                var lhs = split[0].Trim();
                var rhs = split[1].Trim();

                if (kvp.ContainsKey(lhs))
                {
                    var existing = kvp[lhs];
                    existing.Add(rhs);
                }
                else
                {
                    var newList = new List<string>();
                    newList.Add(rhs);
                    kvp[lhs] = newList;
                }
            }
        }
    }

    // Callers that import Utility reach these as IO.File; each hands on to System.IO.
    public static bool Exists(string path) => System.IO.File.Exists(path);

    public static void Delete(string path) => System.IO.File.Delete(path);

    public static DateTime GetLastWriteTime(string path) => System.IO.File.GetLastWriteTime(path);
}

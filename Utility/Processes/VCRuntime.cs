/*
 * Represents one installed Visual C++ runtime, built from a registry display name that ends in a
 * dotted version such as "12.0.21005". The constructor parses the version and an x86/x64 tag out
 * of that string. ReadCppRegistryKeys collects matching names from two registry locations, removes
 * exact duplicates and returns them sorted by version and then architecture.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Versioning;
using Utility.Extensions;
using Utility.Reflection;

namespace Utility.Processes
{
    [SupportedOSPlatform("windows")]
    public class VCRuntime
    {
        public VersionNumber Version { get; private set; }

        public string VersionString
        {
            get
            {
                // For example, 14.0.24215.1 on x64 gives "14.0.24215.1 (x64)".
                return $"{Version.Major}.{Version.Minor}.{Version.Build}.{Version.Rebuild} ({Version.Architecture})";
            }
        }


        public string FriendlyName
        {
            get
            {
                // Drops the last two tokens, normally a dash and the version; for example,
                // "Microsoft Visual C++ 2013 x86 - 12.0.1" gives "Microsoft Visual C++ 2013 x86".
                string[] split = RegistryValue.Split(' ', StringSplitOptions.RemoveEmptyEntries);
                if(split.Length <= 2) // no version sequence at the end, keep whole name.
                    return RegistryValue;
                // keep all but the last 2.
                string name = split[0];
                for(int i=1;i<split.Length-2;i++)
                {
                    name += " " + split[i];
                }
                return name;
            }
        }

        public string RegistryValue { get; }

        public VCRuntime(string regValue)
        {
            RegistryValue = regValue;
            Version = ParseVersion(regValue);
        }

        public static List<VCRuntime> ReadCppRegistryKeys()
        {
            List<string> vcKeyDisplayNames = new List<string>();

            // Installer products store the name under ProductName; the Dependencies location read
            // next stores it under DisplayName.
            using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Classes\Installer\Products"))
            {
                if(key != null)
                {
                    string[] subkeys = key.GetSubKeyNames();
                    foreach(string str in subkeys)
                    {
                        // GetValue takes the full key path, including the hive, and returns null
                        // when the value is absent.
                        object productName = Microsoft.Win32.Registry.GetValue(key.Name + "\\" + str, "ProductName", null);
                        if (productName != null && productName.ToString().StartsWith("Microsoft Visual C++"))
                        {
                            vcKeyDisplayNames.Add(productName.ToString());
                        }
                    }
                }
            }
            using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Classes\Installer\Dependencies\"))
            {
                if (key != null)
                {
                    string[] subkeys = key.GetSubKeyNames();
                    foreach (string str in subkeys)
                    {
                        object productName = Microsoft.Win32.Registry.GetValue(key.Name + "\\" + str, "DisplayName", null);
                        if (productName != null && productName.ToString().StartsWith("Microsoft Visual C++"))
                        {
                            vcKeyDisplayNames.Add(productName.ToString());
                        }
                    }
                }
            }


            // Distinct removes a name only when it appears as exactly the same string under both
            // registry locations.
            IEnumerable<VCRuntime> runtimes = vcKeyDisplayNames.Distinct().Select(str => new VCRuntime(str));

            return Sort(runtimes);
        }

        /// <summary>
        /// Sorts in ascending order by Major, Minor, Build and Rebuild, then by architecture.
        /// </summary>
        public static List<VCRuntime> Sort(IEnumerable<VCRuntime> runtimes)
        {
            return runtimes.OrderBy(rt => rt.Version.Major).ThenBy(rt => rt.Version.Minor).ThenBy(rt => rt.Version.Build).ThenBy(rt => rt.Version.Rebuild).ThenBy(rt => rt.Version.Architecture).ToList();
        }

        private static VersionNumber ParseVersion(string displayName)
        {
            VersionNumber version = new VersionNumber();

            string[] split = displayName.Split(' ', StringSplitOptions.RemoveEmptyEntries);
            if(split.Length <= 2) // no version sequence at the end!
                return version;
            // The version is taken as the last space-separated token, so a name with fewer than
            // three tokens keeps an unparsed version.
            string verSequence = split.Last();

            string[] vers = verSequence.Split('.');
            if (vers == null || vers.Length <= 1) // need at least one period (e.g. 2012.2.5335 should be okay)
                return version;

            // Both tags are looked for anywhere in the name, and x86 wins if both appear.
            if(displayName.Contains("x86"))
            {
                version.Architecture = Architechture.x86;
            }
            else if(displayName.Contains("x64"))
            {
                version.Architecture = Architechture.x64;
            }
            else
            {
                version.Architecture = Architechture.Unknown;
            }

            string major = vers[0];
            string minor = vers[1];
            string build = "";
            string rebuild = "";
            if (vers.Length >= 3)
            {
                build = vers[2];
            }
            if (vers.Length >= 4)
            {
                rebuild = vers[3];
            }

            // The parts are parsed in order, and parsing stops at the first failure; TryParse
            // stores 0 in the field that failed.
            if (!int.TryParse(major, out version.Major))
                return version;
            if (!int.TryParse(minor, out version.Minor))
                return version;
            if (!int.TryParse(build, out version.Build))
                return version;
            // For example, "12.0.21005" has no fourth part, so the empty string fails to parse and
            // Rebuild becomes 0.
            int.TryParse(rebuild, out version.Rebuild);
            // Rebuild is special, though. Don't try too hard to get it, because it might not even be numeric in the case of "2012.2.5335"
            return version;
        }
    }
}

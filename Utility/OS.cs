/*
 * Prepends a directory to PATH on Windows or to LD_LIBRARY_PATH elsewhere, unless an entry already
 * matches it.
 */
using System;
using System.Runtime.InteropServices;

namespace Utility
{
	public static class OS
	{
		public static void PrependToPathIfDNE(string dir)
		{
			string varName;
			char delim;
			if ( RuntimeInformation.IsOSPlatform(OSPlatform.Windows) ) { varName = "PATH"; delim = ';'; }
			else { varName = "LD_LIBRARY_PATH"; delim = ':'; }

			string currVar = Environment.GetEnvironmentVariable(varName);
			bool preExist = false;
			if ( !String.IsNullOrEmpty(currVar) )
			{
				var split = currVar.Split(delim);
				foreach ( var item in split )
				{
					// Matching ignores case under the current culture, so an entry with different
					// casing counts as present and nothing is added.
					if ( string.Equals(item, dir, StringComparison.CurrentCultureIgnoreCase) )
					{ preExist = true; break; }
				}
			}

			if ( !preExist )
			{
				// If the variable was unset or empty, the result is the directory followed by a
				// trailing delimiter.
				currVar = dir + delim + currVar;
				Environment.SetEnvironmentVariable(varName, currVar);
			}
		}
	}
}

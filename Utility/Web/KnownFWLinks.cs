using System.Collections.Concurrent;
using System.Collections.Immutable;

namespace Utility.Web;

/// <summary>
/// Was supposed to facilitate a drag and drop management of endpoints in a flexible manner. I think it's just overkill
/// </summary>
public static class KnownFWLinks
{
	public static class RAS
	{
		/// <summary>
		/// These are link keys, not URLs; the values are matched elsewhere, so changing the strings
		/// breaks lookups.
		/// </summary>
		public const string YouTubeChannel = "ras-2025-yt";
		public const string BugReports = "ras-2025-bugreports";
		public const string Home = "ras-2025-project";
		/// <summary>
		/// Nested class keeps Docs.Home distinct from RAS.Home, which holds a different key.
		/// </summary>
		public static class Docs
		{
			public const string Home = "ras-2025-docs-home";
			public const string QuickStartGuide = "ras-2025-docs-quickstart";
			public const string AdvancedMeshGuide = "ras-2025-docs-meshguide";
			public const string ReleaseNotes = "ras-2025-docs-releasenotes";
			public const string Announcements = "ras-2025-docs-announcements";
			public const string KnownIssues = "ras-2025-docs-knownissues";
		}
	}
}

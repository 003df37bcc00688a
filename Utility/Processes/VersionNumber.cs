/*
 * Plain struct of four version components plus an Architechture value.
 */
namespace Utility.Processes {
	public struct VersionNumber {
		public int Major;
		public int Minor;
		public int Build;
		public int Rebuild;
		public Architechture Architecture;
	};

}

namespace Utility.Processes
{
    public enum Architechture
    {
        //
        // Summary:
        //     An unknown architecture.
        Unknown,
        //
        // Summary:
        //     An x86 architecture.
        x86,
        //
        // Summary:
        //     An x64 architecture.
        x64
    }

}

namespace Utility.ORM;
/// <summary>
/// Utility to make it clear which type of access is allowed to a file
/// </summary>
public enum ReadWriteMode
{
	ReadWrite,
	ReadOnly,
	WriteOnly
};

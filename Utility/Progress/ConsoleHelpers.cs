/*
 * Cursor helpers that swallow all exceptions, so they do nothing where no console exists.
 */
namespace Utility.Progress;

public static class ConsoleHelpers
{
	public static void JumpUpOneLine()
	{
		try
		{
			(int col, int row) = Console.GetCursorPosition();
			if (row > 0)
			{
				Console.SetCursorPosition(0, row - 1);	
			}
			else
			{
				_ = OperatingSystem.IsLinux();
			}
		}
		catch
		{
			// Might fail because the host has no console :(
		}
	}

	public static void ClearCurrentConsoleLine()
	{
		try
		{
			int currentLineCursor = Console.CursorTop;
			Console.SetCursorPosition(0, Console.CursorTop);
			// Overwrites the whole row with spaces, then puts the cursor back at column 0 of the
			// same row.
			Console.Write(new string(' ', Console.BufferWidth));
			Console.SetCursorPosition(0, currentLineCursor);
		}
		catch { }
	}
}

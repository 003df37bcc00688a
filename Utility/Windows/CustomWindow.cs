/*
 * Creates a hidden message-only window that takes strings sent to it with WM_COPYDATA and passes
 * each one to a callback. The constructor registers a window class whose procedure is the delegate
 * in _proc, then creates the window under HWND_MESSAGE. Proc handles WM_COPYDATA and leaves every
 * other message to DefWindowProcW. Off Windows the constructor returns before any native call, so
 * HWND stays zero and Dispose destroys nothing.
 */
using System.Runtime.InteropServices;

namespace Utility.Windows;

/// <summary>
/// A hidden message-only window with a unique class name. Strings that another process sends to
/// <see cref="HWND"/> with WM_COPYDATA are handed to the callback; they arrive while the creating
/// thread pumps messages. Off Windows no window is made and <see cref="HWND"/> is zero.
/// </summary>
public sealed class CustomWindow : IDisposable
{
	private const int WM_COPYDATA = 0x004A;
	private static readonly nint HWND_MESSAGE = -3;

	private delegate nint WndProc(nint hWnd, uint msg, nint wParam, nint lParam);

	[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
	private struct WNDCLASS
	{
		public uint style;
		public WndProc lpfnWndProc;
		public int cbClsExtra, cbWndExtra;
		public nint hInstance, hIcon, hCursor, hbrBackground;
		public string lpszMenuName, lpszClassName;
	}

	[StructLayout(LayoutKind.Sequential)]
	private struct COPYDATASTRUCT
	{
		public nint dwData;
		public int cbData;
		public nint lpData;
	}

	[DllImport("user32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
	private static extern ushort RegisterClassW(ref WNDCLASS wc);
	[DllImport("user32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
	private static extern nint CreateWindowExW(uint exStyle, string className, string windowName, uint style, int x, int y, int w, int h, nint parent, nint menu, nint instance, nint param);
	[DllImport("user32.dll")]
	private static extern nint DefWindowProcW(nint hWnd, uint msg, nint wParam, nint lParam);
	[DllImport("user32.dll")]
	private static extern bool DestroyWindow(nint hWnd);

	/// <summary>
	/// Kept in a field so the delegate outlives the constructor; native code keeps calling the
	/// function pointer marshalled from it, and it must not be collected while the window exists.
	/// </summary>
	private readonly WndProc _proc;
	private readonly Action<string> _onMessage;

	public nint HWND { get; private set; }

	public CustomWindow(string className, Action<string> onMessage)
	{
		_onMessage = onMessage;
		if (!OperatingSystem.IsWindows())
			return;
		_proc = Proc;
		var wc = new WNDCLASS { lpfnWndProc = _proc, lpszClassName = className };
		RegisterClassW(ref wc);
		HWND = CreateWindowExW(0, className, className, 0, 0, 0, 0, 0, HWND_MESSAGE, 0, 0, 0);
	}

	private nint Proc(nint hWnd, uint msg, nint wParam, nint lParam)
	{
		if (msg == WM_COPYDATA)
		{
			var cds = Marshal.PtrToStructure<COPYDATASTRUCT>(lParam);
			// The payload is read as cbData ANSI bytes, so a sender that counts its terminating
			// zero leaves a trailing '\0' for TrimEnd to drop: "abc" sent with cbData 4 gives
			// "abc".
			_onMessage?.Invoke(Marshal.PtrToStringAnsi(cds.lpData, cds.cbData).TrimEnd('\0'));
			// Returning 1 tells the sender the message was processed.
			return 1;
		}
		return DefWindowProcW(hWnd, msg, wParam, lParam);
	}

	public void Dispose()
	{
		if (HWND != 0)
			DestroyWindow(HWND);
		// Zeroing the handle makes a second Dispose skip DestroyWindow.
		HWND = 0;
	}
}

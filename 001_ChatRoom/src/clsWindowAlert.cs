/*
 * Flashes a window's caption and taskbar button through the Win32 FlashWindowEx call, or stops it,
 * by filling a fresh FLASHWINFO struct on each call.
 */
using System;
using System.Runtime.InteropServices;
namespace ChatRoom
{
	public class clsWindowAlert
	{
		public clsWindowAlert()
		{
		}


		/// <summary>
		/// Field order and types follow the native FLASHWINFO layout that FlashWindowEx reads.
		/// </summary>
		private struct FLASHWINFO
		{
			public int cbSize;
			public IntPtr Handle;
			public FLASHW dwFlags;
			public int uCount;
			public int dwTimeout;
		}

		[DllImport("user32.dll", EntryPoint = "FlashWindowEx", CharSet = CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
		private static extern int FlashWindowEx(ref FLASHWINFO pfwi);
		public enum FLASHW
		{
			STOP = 0,
			CAPTION = 1,
			TRAY = 0x2,
			ALL = CAPTION | TRAY,
			TIMER = 0x4,
			TIMERNOFG = 0xC
		}

		public void Flash(IntPtr handle)
		{
			var info = new FLASHWINFO();
			// The native call needs cbSize set to the marshaled struct size.
			info.cbSize = Marshal.SizeOf(info);
			info.Handle = handle;
			info.dwFlags = FLASHW.ALL;
			// Flashes 50 times; dwTimeout stays 0, so the default cursor blink rate is used.
			info.uCount = 50;
			FlashWindowEx(ref info);
        }

		public void Stop(IntPtr handle)
		{
			var info = new FLASHWINFO();
			info.cbSize = Marshal.SizeOf(info);
			info.Handle = handle;
			// STOP returns the window to its normal state.
			info.dwFlags = FLASHW.STOP;
			info.uCount = 0;
			FlashWindowEx(ref info);
		}

	}
}

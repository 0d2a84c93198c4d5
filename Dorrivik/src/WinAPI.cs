/*
 * Declares the kernel32 and user32 calls and marshalled structures EncSub uses to create pipes and
 * a child process, read its output, wait for it and end it. The classes marshal by reference with
 * sequential layout, so field order must match the native structures.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

namespace Dorrivik
{
	internal class WinAPI
	{
		/// <summary>
		/// The class is passed by reference; the three SafeFileHandle fields marshal as the native
		/// standard-handle slots.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public class STARTUPINFO
		{
			public int cb;
			public IntPtr lpReserved;
			public IntPtr lpDesktop;
			public IntPtr lpTitle;
			public int dwX;
			public int dwY;
			public int dwXSize;
			public int dwYSize;
			public int dwXCountChars;
			public int dwYCountChars;
			public int dwFillAttribute;
			public int dwFlags;
			public short wShowWindow;
			public short cbReserved2;
			public IntPtr lpReserved2;
			public SafeFileHandle hStdInput;
			public SafeFileHandle hStdOutput;
			public SafeFileHandle hStdError;
		}

		/// <summary>
		/// The bool field marshals as a 4-byte Win32 BOOL, matching the native layout.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public class SECURITY_ATTRIBUTES
		{
			public int nLength;
			public IntPtr lpSecurityDescriptor;
			public bool bInheritHandle;
		}

		/// <summary>
		/// A struct, hence passed with ref so CreateProcess can fill it.
		/// </summary>
		public struct PROCESS_INFORMATION
		{
			public IntPtr hProcess;
			public IntPtr hThread;
			public int dwProcessId;
			public int dwThreadId;
		}

		[DllImport("kernel32.dll", SetLastError = true)]
		public static extern bool CreatePipe(out SafeFileHandle hReadPipe, out SafeFileHandle hWritePipe, SECURITY_ATTRIBUTES lpPipeAttributes, int nSize);

		[DllImport("kernel32.dll", SetLastError = true)]
		public static extern bool DuplicateHandle(HandleRef hSourceProcessHandle, SafeHandle hSourceHandle, HandleRef hTargetProcess, out SafeFileHandle targetHandle, int dwDesiredAccess, bool bInheritHandle, int dwOptions);

		/// <summary>
		/// CharSet.Auto selects the Unicode entry point on current Windows.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		public static extern bool CreateProcess(string lpApplicationName, string lpCommandLine, SECURITY_ATTRIBUTES lpProcessAttributes, SECURITY_ATTRIBUTES lpThreadAttributes, bool bInheritHandles, int dwCreationFlags, IntPtr lpEnvironment, string lpCurrentDirectory, STARTUPINFO lpStartupInfo, ref PROCESS_INFORMATION lpProcessInformation);

		/// <summary>
		/// The buffer is declared ref byte[] but EncSub passes null with size 0 and only uses the
		/// byte counts.
		/// </summary>
		[DllImport("kernel32.dll", SetLastError = true)]
		public static extern bool PeekNamedPipe(SafeFileHandle hNamedPipe, ref byte[] lpBuffer, uint nBufferSize, out uint lpBytesRead, out uint lpTotalBytesAvail, out uint lpBytesLeftThisMessage);

		/// <summary>
		/// lpOverlapped is an integer so 0 can be passed for a plain synchronous read.
		/// </summary>
		[DllImport("kernel32.dll", SetLastError = true)]
		public static extern bool ReadFile(SafeFileHandle hFile, byte[] lpBuffer, uint nNumberOfBytesToRead, out uint lpNumberOfBytesRead, uint lpOverlapped);

		[DllImport("kernel32.dll", SetLastError = true)]
		public static extern int WaitForMultipleObjects(int nCount, IntPtr[] lpHandles, bool bWaitAll, int dwMilliseconds);

		[DllImport("kernel32.dll", SetLastError = true)]
		public static extern bool TerminateProcess(IntPtr hProcess, int uExitCode);

		/// <summary>
		/// For the raw process and thread handles in PROCESS_INFORMATION, which are not
		/// SafeHandles.
		/// </summary>
		[DllImport("kernel32.dll", SetLastError = true)]
		public static extern bool CloseHandle(IntPtr hObject);

		[DllImport("user32.dll")]
		public static extern bool PostMessageW(IntPtr hWnd, int Msg, IntPtr wParam, IntPtr lParam);
	}
}

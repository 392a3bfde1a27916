/*
 * Declares the Windows version query from kernel32 with its marshalled structure, and tells
 * whether a 32-bit process runs on a 64-bit system.
 */
using System;
using System.Runtime.InteropServices;

namespace IXRIRIO.SIT
{
	// access to the operating system
	public class CNative
	{
		[StructLayout( LayoutKind.Sequential, CharSet=CharSet.Auto )]
		public class OSVERSIONINFOEX
		{
			/// <summary>
			/// The size field must hold the structure's marshalled size before the call, so it is
			/// set when the object is created.
			/// </summary>
			public int dwOSVersionInfoSize = Marshal.SizeOf( typeof( OSVERSIONINFOEX ) );
			public int dwMajorVersion;
			public int dwMinorVersion;
			public int dwBuildNumber;
			public int dwPlatformId;
			/// <summary>
			/// An inline string of 128 characters, laid out as the native structure expects.
			/// </summary>
			[MarshalAs( UnmanagedType.ByValTStr, SizeConst=128 )]
			public string szCSDVersion;
			public short wServicePackMajor;
			public short wServicePackMinor;
			public short wSuiteMask;
			public byte wProductType;
			public byte wReserved;
		}

		[DllImport( "kernel32.dll", CharSet=CharSet.Auto )]
		public static extern bool GetVersionEx( [In, Out] OSVERSIONINFOEX a_osVersionInfo );

		// true if this 32 bit process runs on a 64 bit system
		public static bool isWow64()
		{
			return Environment.Is64BitOperatingSystem && !Environment.Is64BitProcess;
		}
	}
}

/*
 * Declares P/Invoke entry points in coredll.dll for the process heap handle, the global memory
 * status and the system's store and RAM page split. It also defines MemoryStatus, which
 * GlobalMemoryStatus fills by reference.
 */
using System;
using System.Runtime.InteropServices;  //DLLImport

namespace GPSMissionWM5PPC
{


	public static class NativeMemoryAccess
	{
		#region DLLs to get Memory functionality
		[DllImport("coredll.dll")]
		public static extern IntPtr GetProcessHeap();

		[DllImport("CoreDll.dll")]
		public static extern void GlobalMemoryStatus(ref MemoryStatus lpBuffer);

		[DllImport("CoreDll.dll")]
		public static extern int GetSystemMemoryDivision(ref uint lpdwStorePages, ref uint lpdwRamPages,
				ref uint lpdwPageSize);
		#endregion
	}

	/// <summary>
	/// Fields stay in declaration order, matching the native MEMORYSTATUS layout that
	/// GlobalMemoryStatus writes into.
	/// </summary>
	public struct MemoryStatus
	{
		public uint dwLength;

		public uint dwMemoryLoad;

		public uint dwTotalPhys;

		public uint dwAvailPhys;

		public uint dwTotalPageFile;

		public uint dwAvailPageFile;

		public uint dwTotalVirtual;

		public uint dwAvailVirtual;
	}
}

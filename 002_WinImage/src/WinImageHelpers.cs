using System.IO;
using System.Runtime.InteropServices;

namespace WinImage
{
	static class WinImageHelpers
	{
		#region Private Methods
		/// <summary>
		/// Uses the Kernel32 Library to determine the amount of free disk space available where we need to place output files.
		/// </summary>
		/// <param name="drive"></param>
		/// <param name="FreeUserBytes"></param>
		/// <param name="TotalBytes"></param>
		/// <param name="TotalFreeBytes"></param>
		/// <returns></returns>
		[DllImport("KERNEL32.DLL", EntryPoint = "GetDiskFreeSpaceExW", CharSet = CharSet.Unicode)]
		static extern bool GetDiskFreeSpace(
		   string drive,
		   // disk or volume name
		   out long FreeUserBytes,
		   // bytes available to caller
		   out long TotalBytes,
		   // bytes on disk
		   out long TotalFreeBytes
		);
		#endregion
		#region Internal Methods
		/// <summary>
		/// Queries for the free space on the volume indicated by sDestination using GetDiskFreeSpaceEx from Kernel32.Dll.
		/// </summary>
		/// <param name="sDestination"></param>
		/// <returns></returns>
		internal static long GetFreeSpace(string sDestination)
		{
			long FreeUserBytes;
			long TotalBytes;
			long TotalFreeBytes;

			// First get the location where we will extract to: the root of its full path, ending
			// in a separator as the call needs for a share.
			string sRoot = Path.GetPathRoot(Path.GetFullPath(sDestination)).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
			bool bRes = GetDiskFreeSpace(sRoot, out FreeUserBytes, out TotalBytes, out TotalFreeBytes);

			// A failed query counts as no free space, so extraction is refused rather than
			// attempted.
			return (bRes ? FreeUserBytes : 0);
		}
		#endregion
	}
}

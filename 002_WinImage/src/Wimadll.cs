/*
 * Declares the entry points and structures through which managed code reaches wimadll.dll.
 * CreateCDIsoIma and OpenLargeImageFile return the image handle that all calls but
 * MakePartitionList take, and DeleteIma releases it. GetDirInfo fills a caller-sized DIRINFO
 * array, GetBufferDirInfoItem fills one entry, and MakePartitionList fills a fixed array of
 * PARTDESC. ExtractFileCB reports its progress through the WimCB delegate.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

/// <summary>
/// Declarations of the native image library wimadll.dll for the members the C# code calls. Every
/// structure uses Pack=1 with one byte per character, so the layouts match those in Wimadll.vb.
/// </summary>
static class Wimadll
{
	/// <summary>
	/// The delegate is passed to native code as a function pointer. The instance must stay
	/// referenced for as long as the library may call it, or the garbage collector can reclaim it.
	/// </summary>
	public delegate int WimCB(uint dwEvent, uint dwEventParam, uint dwWin32Err, int lpParam, int lpUserParam);

	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	public struct DIRINFO
	{
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)] public char[] nom;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)] public char[] ext;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 13)] public char[] szCompactName;
		public byte bAttr;
		public byte dir_CreateMSec;
		public short dir_CreateDate;
		public short DosTime;
		public short DosDate;
		/// <summary>
		/// By default a bool field marshals as a 4-byte Win32 BOOL, not one byte, and the native
		/// layout must match that.
		/// </summary>
		public bool fIsSubDir;
		public int fSel;
		public int fLfnEntry;
		public uint dwSize;
		public uint uiPosInDir;
		public int dwLocalisation;
		public int dwTrueSize;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)] public char[] longname;
		public short dir_CreateTime;
		public short dir_LastAccessDate;
	}

	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public struct PARTITION
	{
		/// <summary>
		/// The field sizes, 1+1+2+1+1+2+4+4, total 16 bytes, the size of an MBR partition table
		/// entry, with bType at offset 4 as in that entry.
		/// </summary>
		public byte bActivate;
		public byte bHeadBegin;
		public short wCylSectBegin;
		public byte bType;
		public byte bHeadEnd;
		public short wCylSectEnd;
		public int dwDist;
		public int dwSize;
	}

	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public struct PARTDESC
	{
		public PARTITION part;
		public uint dwPos;
		public uint dwPosPartition;
		public int fIsFat32;
		public int fIsFat;
		public int fIsNtfs;
		public int fIsLinux;
		public byte bDisk;
		public byte bFill0;
		public byte bFill1;
		public byte bFill2;
	}

	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public struct PARTDESCArray
	{
		/// <summary>
		/// The array is marshalled inline as 32 consecutive structures, so the managed array must
		/// have 32 elements when passed, and the dwArraySize given to MakePartitionList must not
		/// exceed 32.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)] public PARTDESC[] partItem;
	}

	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	public struct PROGRESSFILE_SUPINFO
	{
		public int dwSizeStruct;
		public int dwCurrentPos;
		public int dwReserved1;
		public int dwTotalSize;
		public int dwReserved2;
		public string lpszName;
		public string lpszFullName;
	}

	[DllImport("wimadll.dll")]
	public static extern IntPtr CreateCDIsoIma(string lpFn);
	[DllImport("wimadll.dll")]
	public static extern IntPtr OpenLargeImageFile(IntPtr hWnd, string lpFn, uint dwPosInFile, uint dwPosInFileHigh, bool fReadOnlyAsked);
	[DllImport("wimadll.dll")]
	public static extern void DeleteIma(IntPtr Ima);
	[DllImport("wimadll.dll")]
	public static extern int MakePartitionList(string lpFn, string lpszPassword, ref int dwNbPartFound, ref int dwNbFat32Found, int dwArraySize, ref PARTDESCArray PartList);
	[DllImport("wimadll.dll")]
	public static extern bool ChszDir(IntPtr Ima, string lpDir);
	[DllImport("wimadll.dll")]
	public static extern bool ChDir(IntPtr Ima, byte bMode);
	[DllImport("wimadll.dll")]
	public static extern bool ChDirPos(IntPtr Ima, byte bMode, int dwPosDir);
	[DllImport("wimadll.dll")]
	public static extern bool GetCurDir(IntPtr Ima, StringBuilder lpBuf, int uiMaxSize);
	[DllImport("wimadll.dll")]
	public static extern int GetNbEntryCurDir(IntPtr Ima);
	[DllImport("wimadll.dll")]
	public static extern bool GetDirInfo(IntPtr Ima, [In, Out] DIRINFO[] di, byte bSort);
	[DllImport("wimadll.dll")]
	public static extern bool RefreshInternalBufferDirInfo(IntPtr Ima, byte bSort, ref int dwNumberItem);
	[DllImport("wimadll.dll")]
	public static extern bool GetBufferDirInfoItem(IntPtr Ima, ref DIRINFO diItem, int dwItemPos);
	/// <summary>
	/// GetLabel gets no buffer size, so the StringBuilder must be created with enough capacity for
	/// any label.
	/// </summary>
	[DllImport("wimadll.dll")]
	public static extern bool GetLabel(IntPtr Ima, StringBuilder lpDir);
	[DllImport("wimadll.dll")]
	public static extern bool SetLabel(IntPtr Ima, string lpDir);
	[DllImport("wimadll.dll")]
	public static extern bool ExtractFileCB(IntPtr Ima, WimCB pEventNotifCallBack, IntPtr lpUsrParam, uint uiPosDir, string lpPath, StringBuilder lpFullName);
}

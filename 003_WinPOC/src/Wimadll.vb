' Declares the managed view of the native wimadll.dll disk-image library: numeric codes passed as
' mode, sort, geometry and format arguments, two callback delegate types, Declare entry points,
' and byte-packed structures that mirror native memory layouts. Work on an image flows through an
' IntPtr handle that the Create and Open functions return, which many other functions take as
' their first Ima argument and which DeleteIma accepts. Many entry points come as a plain form and
' a CB form that inserts a WimCB delegate and a user pointer after the handle and window
' arguments. Structures travel ByRef, so native code reads and writes them through a pointer, and
' their field order and sizes must stay exactly as declared.
Option Strict Off
Option Explicit On
Module Wimadll
	'WIM SDK wimadll.dll special constants
	
	'Buffer Constants
	Public Const MAXSIZEBYTEARRAY As Integer = 32768
	
	' /* LFN / 8.3 Constants */
	Public Const MAXPARTITION As Integer = 32
	''' <summary>
	''' Used as the SizeConst of DIRINFO.longname; because ByValTStr reserves one slot for the
	''' terminating null, a long name written into it from managed code keeps at most 255
	''' characters.
	''' </summary>
	Public Const MAXLFN As Short = 256
	
	'for sorting items
	Public Const SORT_NONE As Short = 72
	Public Const SORT_NAME As Short = 73
	Public Const SORT_EXT As Short = 74
	Public Const SORT_SIZE As Short = 75
	Public Const SORT_DATE As Short = 76
	
	' change dir mode
	Public Const CDM_ROOT As Short = 50
	Public Const CDM_UPPER As Short = 51
	Public Const CDM_ENTRY As Short = 52
	
	' Geometry constants
	Public Const FLOPPY_160K As Short = 0
	Public Const FLOPPY_180K As Short = 1
	Public Const FLOPPY_320K As Short = 2
	Public Const FLOPPY_360K As Short = 3
	Public Const FLOPPY_720K As Short = 4
	Public Const FLOPPY_1200K As Short = 5
	Public Const FLOPPY_1440K As Short = 6
	Public Const FLOPPY_2880K As Short = 7
    Public Const FLOPPY_DMF2048K As Short = 8
    Public Const FLOPPY_DMF1024K As Short = 9
    Public Const FLOPPY_1680K As Short = 10
	
	' list of partitions
	Public Const FL_NOTHING As Short = 0
	Public Const FL_USED As Short = 1
	Public Const FL_ALL As Short = 2
	Public Const FL_BEGINFLOPPY As Short = 3
	
	' /* wParam constants in WM_DEBUGEVENT */
	Public Const DWEV_ERRORSUPINFO As Integer = &H7FFF0001
	Public Const DWEV_ERRORWIN32 As Integer = &H7FFF0002
	Public Const DWEV_ERRORCANTACCESS As Integer = &H7FFF0003
	Public Const DWEV_ERRORDRIVEEMPTY As Integer = &H7FFF0004
	Public Const DWEV_ERROR_NOT_MATCH As Integer = &H7FFF0005
	Public Const DWEV_UNSTDFMT As Integer = &H7FFF0006
	Public Const DWEV_UNSUPFMT As Integer = &H7FFF0007
	Public Const DWEV_DIFFTYPEDISK As Integer = &H7FFF0008
	Public Const DWEV_DISKHASDATA As Integer = &H7FFF0009
	Public Const DWEV_PROGRESSPERCENT As Integer = &H7FFF000A
	Public Const DWEV_ERRORASPI As Integer = &H7FFF000B
	Public Const DWEV_ERRORWRITEIMAGEFILE As Integer = &H7FFF000C
	Public Const DWEV_ERRORIOCTL As Integer = &H7FFF000D
	Public Const DWEV_ROOTREADDONE As Integer = &H7FFF000E
	
	' /* some internal defs */
    Public Const ON_FORMAT As Short = 0
    Public Const ON_READ As Short = 1
	Public Const ON_WRITE As Short = 2
    Public Const ON_COMPARE As Short = 3
	''' <summary>
	''' Private, and typed to match the lpDeb String and wBase Short parameters of InitWimaSdk.
	''' </summary>
	Private Const DEBENUSTD As String = "ENU"
	Private Const BASEENUSTD As Short = 10000
	
	'/* some informations */
    Public Const ERRINFO_MOVEFILE_DESTINATIONEQUALSOURCE As Integer = &H80000001
    Public Const ERRINFO_MOVEFILE_DESTINATIONSUBFOLERDEPL As Integer = &H80000002
	
	' physical disk image formats
	Public Const PHYSICALDISKIMAGEFORMAT_UNKNOWN As Integer = 0
	Public Const PHYSICALDISKIMAGEFORMAT_FIXED As Integer = 1
	Public Const PHYSICALDISKIMAGEFORMAT_VHDFIXED As Integer = 2
	Public Const PHYSICALDISKIMAGEFORMAT_VHDDYNAMIC As Integer = 3
	
	'API Exported Functions
	' New Format for Out string or BuiltIn Pattern
	Public Declare Function CreateMemFatHima Lib "wimadll.dll" () As IntPtr
	Public Declare Function CreateMemHfsHima Lib "wimadll.dll" () As IntPtr
	Public Declare Function CreateCDIsoIma Lib "wimadll.dll" (ByVal lpFn As String) As IntPtr
	
	' CallBack USERDEF
	' if function returns < 0 then operation will terminate for some options; see help
	
	'ULTIMATE DEF (supra function CallBack)
    Public Delegate Function WimCB(ByVal dwEvent As Integer, ByVal dwEventParam As Integer, ByVal dwWin32Err As Integer, ByVal lpParam As IntPtr, ByVal lpUserParam As IntPtr) As Integer
	
	' this structure is only for WimLargeAspiCdromInquiry
	' the only callback use is EVENT_READIMAGE
    'wParam : dwEvent
    ' EVENT_READIMAGE
    ' EVENT_READSECTORSAMOUNT
    ' lpParam points to a structure PROGRESSFILE_SUPINFO :
    '	dwSizeStruct : 28
    '	dwCurrentPos : current written size (DWORD : the ending of file MUST BE inferior to 2^32 )
    '	dwReserved1 : number of sector readed (relatively to EVENT_READIMAGE) or read again (relatively to EVENT_READSECTORSAMOUNT)
    '	dwTotalSize : total size of source  (DWORD : the ending of file MUST BE inferior to 2^32 )
    '	dwReserved2 : number total of sector to read (relatively to EVENT_READIMAGE) or number total of sector to read again (relatively to EVENT_READSECTORSAMOUNT)
    '	lpszName : not used
    '	lpszFullName : not used
    ' lpUsrParam : user param for the callback :
    ' to use for example in a C++ program to save the HWND for a
    ' GUI (e.g. WM_PROGRESSFILEX events)
    ' SEE LIKCB.INC FOR EXAMPLE
	
	'ULTIMATE DEF (supra function CallBack for I/O) from WimLargeAspiCdromInquiry only
    Public Delegate Function WimWrCB(ByRef Buf As byteArrayBuf, ByVal dwDataSize As Integer, ByVal dwUserValue As IntPtr) As Boolean
    ''' <summary>
    ''' With Pack 1 and a ByValArray, the 32768 bytes sit inline in the structure rather than behind
    ''' a pointer; when one is marshalled from managed code, bItem must be allocated with exactly
    ''' MAXSIZEBYTEARRAY elements, since an embedded array is marshalled at its declared length.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> Public Structure byteArrayBuf
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=MAXSIZEBYTEARRAY)> Public bItem() As Byte
    End Structure
	
	' functions
    Public Declare Function OpenFatLargeFile Lib "wimadll.dll" (ByVal hWnd As IntPtr, ByRef lpFn As String, ByVal dwPosInFile As Integer, ByVal dwPosInFileHigh As Integer, ByVal fReadOnlyAsked As Boolean) As IntPtr
	
    ''' <summary>
    ''' Same arguments as OpenFatLargeFile, with a WimCB delegate and a user pointer inserted after
    ''' hWnd.
    ''' </summary>
    Public Declare Function OpenFatLargeFileCB Lib "wimadll.dll" (ByVal hWnd As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByRef lpFn As String, ByVal dwPosInFile As Integer, ByVal dwPosInFileHigh As Integer, ByVal fReadOnlyAsked As Boolean) As IntPtr
	
    Public Declare Function OpenLargeImageFile Lib "wimadll.dll" (ByVal hWnd As IntPtr, ByVal lpFn As String, ByVal dwPosInFile As Integer, ByVal dwPosInFileHigh As Integer, ByVal fReadOnlyAsked As Boolean) As IntPtr
	
	''' <summary>
	''' Takes the IntPtr handle from a Create or Open function; being a Sub, it returns no status.
	''' </summary>
	Public Declare Sub DeleteIma Lib "wimadll.dll" (ByVal Ima As IntPtr)
	
    ''' <summary>
    ''' lpfCompr is ByRef, so the native side writes its flag back into the caller's Boolean;
    ''' dwPosFileBegin is a single 32-bit Integer, with no high half for the start position.
    ''' </summary>
    Public Declare Function ReadImaFile Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByVal lpFn As String, ByRef lpfCompr As Boolean, ByVal dwPosFileBegin As Integer) As Boolean
    Public Declare Function ReadImaFileEx Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByRef lpFn As String, ByRef lpfCompr As Boolean, ByVal dwPosFileBegin As Integer, ByRef lpszPassword As String) As Boolean
	
    Public Declare Function ReadImaFileExCB Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByRef lpFn As String, ByRef lpfCompr As Boolean, ByVal dwPosFileBegin As Integer, ByRef lpszPassword As String) As Boolean
	
    ''' <summary>
    ''' Unlike OpenFatLargeFile, dwPosBeginWrite carries only a 32-bit position.
    ''' </summary>
    Public Declare Function WriteImaFile Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByVal lpFn As String, ByVal fTruncate As Boolean, ByVal fCompr As Boolean, ByVal iLevelCompress As Integer, ByVal dwPosBeginWrite As Integer, ByVal lpNameInCompr As String) As Boolean
    Public Declare Function WriteImaFileEx Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByRef lpFn As String, ByVal fTruncate As Boolean, ByVal fCompr As Boolean, ByVal iLevelCompress As Integer, ByVal dwPosBeginWrite As Integer, ByRef lpNameInCompr As String, ByRef lpszPassword As String) As Boolean
	
    Public Declare Function WriteImaFileExCB Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByRef lpFn As String, ByVal fTruncate As Boolean, ByVal fCompr As Boolean, ByVal iLevelCompress As Integer, ByVal dwPosBeginWrite As Integer, ByRef lpNameInCompr As String, ByRef lpszPassword As String) As Boolean
    Public Declare Function ReadFloppy Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByVal bFloppy As Byte, ByVal caRead As Integer) As Boolean
    Public Declare Function ReadFloppyCB Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByVal bFloppy As Byte, ByVal caRead As Integer) As Boolean
    ''' <summary>
    ''' fCheckDiskBeforeWrite is a Byte, whereas the large-image writers take a Boolean; pass a
    ''' numeric byte, because under Option Strict Off a True converts to 255, not 1.
    ''' </summary>
    Public Declare Function WriteFloppy Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByVal bFloppy As Byte, ByVal caFormat As Integer, ByVal caWrite As Integer, ByVal caCompare As Integer, ByVal fCheckDiskBeforeWrite As Byte) As Boolean
    Public Declare Function WriteFloppyCB Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByVal bFloppy As Byte, ByVal caFormat As Integer, ByVal caWrite As Integer, ByVal caCompare As Integer, ByVal fCheckDiskBeforeWrite As Byte) As Boolean
	
	''' <summary>
	''' The Alias keeps the native export name MkDir while the managed name avoids a clash with
	''' Visual Basic's own MkDir, ChDir and RmDir file-system functions; ChDir_Renamed and
	''' RmDir_Renamed do the same.
	''' </summary>
	Public Declare Function MkDir_Renamed Lib "wimadll.dll" Alias "MkDir" (ByVal Ima As IntPtr, ByRef lpDir As String) As Boolean
    ''' <summary>
    ''' Takes a path string, where ChDir_Renamed and ChDirPos take a CDM mode instead.
    ''' </summary>
    Public Declare Function ChszDir Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef lpDir As String) As Boolean
    Public Declare Function ChDir_Renamed Lib "wimadll.dll" Alias "ChDir" (ByVal Ima As IntPtr, ByVal bMode As Byte) As Boolean
    Public Declare Function ChDirPos Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal bMode As Byte, ByVal dwPosDir As Integer) As Boolean
    ''' <summary>
    ''' lpdwSize and lpTooBig are ByRef, so the native side writes its results back through them.
    ''' </summary>
    Public Declare Function InjectFile Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal lpFn As String, ByRef lpdwSize As Integer, ByRef lpTooBig As Boolean, ByVal lpNameWhenInjected As String) As Boolean
	
    Public Declare Function InjectFileCB Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByRef lpFn As String, ByRef lpdwSize As Integer, ByRef lpTooBig As Boolean, ByRef lpNameWhenInjected As String) As Boolean
	
    Public Declare Function MakeEmptyImage Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal iNoTypeDisk As Integer) As Boolean
    Public Declare Function MakeEmptyImageEx Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef lpszBootSectorGeom As String, ByRef lpszBootSectorCode As String) As Boolean
    Public Declare Function BuildImaNewFormat Lib "wimadll.dll" (ByVal hOldIma As IntPtr, ByVal fNewTypeDisk As Boolean, ByVal iNoTypeDisk As Integer) As Integer
    Public Declare Function BuildImaNewFormatEx Lib "wimadll.dll" (ByVal hOldIma As IntPtr, ByVal hNewIma As IntPtr, ByRef lpszBootSectForGeometry As String, ByVal fDiscardOldIma As Boolean) As Boolean
	
    Public Declare Function BuildImaNewFormatExCB Lib "wimadll.dll" (ByVal hOldIma As IntPtr, ByVal hNewIma As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByRef lpszBootSectForGeometry As String, ByVal fDiscardOldIma As Boolean) As Boolean
	
	' for FCT
	'int __stdcall InitWimaSdk( int hinstdll,LPSTR lpDeb, WORD wBase);
    Public Declare Function InitWimaSdk Lib "wimadll.dll" (ByVal hinstdll As Integer, ByRef lpDeb As String, ByVal wBase As Short) As Boolean
	
    ''' <summary>
    ''' The caller supplies lpBuf as a string already sized to hold the result and gives that
    ''' capacity in uiMaxSize.
    ''' </summary>
    Public Declare Function GetCurDir Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal lpBuf As String, ByVal uiMaxSize As Integer) As Boolean
    Public Declare Function GetNbEntryCurDir Lib "wimadll.dll" (ByVal Ima As IntPtr) As Integer
    ''' <summary>
    ''' Fills one DIRINFO through its ByRef pointer; bSort takes a SORT_ value.
    ''' </summary>
    Public Declare Function GetDirInfo Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef di As DIRINFO, ByVal bSort As Byte) As Boolean
    Public Declare Function Sort Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef di As DIRINFO, ByVal bSort As Byte) As Boolean
	
    ''' <summary>
    ''' Reports the number of items through dwNumberItem, which bounds the dwItemPos values to
    ''' request from GetBufferDirInfoItem.
    ''' </summary>
    Public Declare Function RefreshInternalBufferDirInfo Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal bSort As Byte, ByRef dwNumberItem As Integer) As Boolean
    Public Declare Function GetBufferDirInfoItem Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef diItem As DIRINFO, ByVal dwItemPos As Integer) As Boolean
    Public Declare Function ReSortBufferDirInfo Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal bSort As Byte) As Boolean
    Public Declare Function GetLabel Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef lpDir As String) As Boolean
    Public Declare Function SetLabel Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal lpDir As String) As Boolean
    ''' <summary>
    ''' uiPosDir is an Integer entry position, the same type as DIRINFO.uiPosInDir.
    ''' </summary>
    Public Declare Function ExtractFile Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal uiPosDir As Integer, ByVal lpPath As String, ByVal lpFullName As String) As Boolean
	
    Public Declare Function ExtractFileCB Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByVal uiPosDir As Integer, ByVal lpPath As String, ByVal lpFullName As String) As Boolean
	
    ' Use to extract file in virtual mode with pFileIoCallBack function in lpParamUsrExtractOut parameter
    Public Declare Function ExtractFileVirtual Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal pFileIoCallBack As WimWrCB, ByVal dwMaxVirtualBufSize As Integer, ByVal lpParamUsrExtractOut As IntPtr, ByVal uiPosDir As Integer, ByVal lpPath As String, ByVal lpFullName As String) As Boolean
    ''' <summary>
    ''' Unlike ExtractFileVirtual, lpPath and lpFullName are ByRef here; both the WimCB and the
    ''' WimWrCB delegates must stay referenced while native code may call them.
    ''' </summary>
    Public Declare Function ExtractFileVirtualCB Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByVal pFileIoCallBack As WimWrCB, ByVal dwMaxVirtualBufSize As Integer, ByVal lpParamUsrExtractOut As IntPtr, ByVal uiPosDir As Integer, ByRef lpPath As String, ByRef lpFullName As String) As Boolean
    Public Declare Function CheckSpaceForFile Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal dwSize As Integer) As Boolean
    Public Declare Function IfInjectPossibleButNeedReplace Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef lpFn As String, ByRef lpdwSize As Integer, ByRef lpShortName As String, ByRef lpShortExt As String, ByRef lpNameWhenInjected As String) As Boolean
    Public Declare Function RmDir_Renamed Lib "wimadll.dll" Alias "RmDir" (ByVal Ima As IntPtr, ByVal uiPosDir As Integer) As Boolean
    ''' <summary>
    ''' Name and extension go in separately, matching the split nom and ext fields of DIRINFO.
    ''' </summary>
    Public Declare Function DeleteFileNameExt Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef lpNom As String, ByRef lpExt As String, ByVal fRealDel As Boolean) As Boolean
    ''' <summary>
    ''' lpfReplaceNeeded and lpdwErrInfo are ByRef outputs; lpdwErrInfo is an Integer, so the
    ''' negative ERRINFO_MOVEFILE codes compare with it directly.
    ''' </summary>
    Public Declare Function MoveFileToDir Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef lpName As String, ByRef lpExt As String, ByRef lpszDestDir As String, ByRef lpfReplaceNeeded As Boolean, ByVal fDoRealMove As Boolean, ByVal fDoReplaceIfNeeded As Boolean, ByRef lpdwErrInfo As Integer) As Boolean
    Public Declare Function RenameFile Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal uiPosDir As Integer, ByRef lpNewLongName As String) As Boolean
	
    ''' <summary>
    ''' Every argument after uiPosDir is ByRef. The DOS date and time values are packed 16-bit words
    ''' held in Short, so a word with bit 15 set reads as negative: &amp;HA000 is -24576. Mask with
    ''' And &amp;HFFFF into an Integer before extracting bit fields.
    ''' </summary>
    Public Declare Function ChangeDateAndAttribute Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal uiPosDir As Integer, ByRef NewAttr As Byte, ByRef NewDosDate As Short, ByRef NewDosTime As Short, ByRef Newdir_CreateMSec As Byte, ByRef lpwNewdir_CreateTime As Short, ByRef Newdir_CreateDate As Short, ByRef lpwNewdir_LastAccessDate As Short) As Boolean
    ''' <summary>
    ''' lpBuf is a ByRef String used as the data buffer, and dwPos is a 32-bit position.
    ''' </summary>
    Public Declare Function ReadData Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal dwPos As Integer, ByVal dwSize As Integer, ByRef lpBuf As String) As Boolean
    Public Declare Function WriteData Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal dwPos As Integer, ByVal dwSize As Integer, ByRef lpBuf As String) As Boolean
	
    ''' <summary>
    ''' The size comes back split into lpdwSize and lpdwSizeHigh, which combine as shown for
    ''' GetImageSize.
    ''' </summary>
    Public Declare Function GetFatImaSizeFileName Lib "wimadll.dll" (ByRef lpFn As String, ByRef lpdwSize As Integer, ByRef lpdwSizeHigh As Integer, ByRef lpfIsBigFat As Boolean, ByRef lpdwPosInFile As Integer) As Boolean
	
    Public Declare Function GetDriveInfo Lib "wimadll.dll" (ByVal bDrive As Byte) As Integer
	
    Public Declare Function WimLargeAspiCdromInquiryFillArray Lib "wimadll.dll" (ByRef AspiInqTab As ASPIINQUIRYTAB, ByVal dwMaxNumberInArray As Integer) As Integer
	
    ''' <summary>
    ''' dwHost and dwTarget correspond by name and type to the dwHost and dwTargetID fields of
    ''' ASPIINQUIRYTAB.
    ''' </summary>
    Public Declare Function WimLargeReadAspiCDImage Lib "wimadll.dll" (ByVal hWnd As IntPtr, ByVal dwHost As Integer, ByVal dwTarget As Integer, ByRef lpFn As String, ByRef lpdwTotal As Integer) As Boolean
    Public Declare Function WimLargeReadAspiCDImageIgnoreError Lib "wimadll.dll" (ByVal hWnd As IntPtr, ByVal dwHost As Integer, ByVal dwTarget As Integer, ByRef lpFn As String, ByRef lpdwTotal As Integer, ByVal fIgnoreError As Boolean) As Boolean
    Public Declare Function WimLargeReadAspiCDImageIgnoreErrorCB Lib "wimadll.dll" (ByVal hWnd As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByVal dwHost As Integer, ByVal dwTarget As Integer, ByRef lpFn As String, ByRef lpdwTotal As Integer, ByVal fIgnoreError As Boolean) As Boolean
    Public Declare Function WimLargeIsReadImaIsoPossible Lib "wimadll.dll" () As Integer
	
    ''' <summary>
    ''' lpdwTotal is a ByRef Integer, so totals from 2^31 up read negative and need the And
    ''' &amp;HFFFFFFFFL mask used for GetImageSize.
    ''' </summary>
    Public Declare Function WimLargeReadLargeIma Lib "wimadll.dll" (ByVal hWnd As IntPtr, ByVal cDrive As Byte, ByRef lpFn As String, ByRef lpdwTotal As Integer, ByVal caRead As Integer) As Boolean
	
    Public Declare Function WimLargeReadLargeImaCB Lib "wimadll.dll" (ByVal hWnd As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByVal cDrive As Byte, ByRef lpFn As String, ByRef lpdwTotal As Integer, ByVal caRead As Integer) As Boolean
	
    Public Declare Function WimLargeWriteLargeIma Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByVal cDrive As Byte, ByRef lpdwTotal As Integer, ByVal caWrite As Integer, ByVal fCheckDiskBeforeWriteThis As Boolean) As Boolean
	
    Public Declare Function WimLargeWriteLargeImaCB Lib "wimadll.dll" (ByVal Ima As IntPtr, ByVal hWnd As IntPtr, ByVal pEventNotifCallBack As WimCB, ByVal lpUsrParam As IntPtr, ByVal cDrive As Byte, ByRef lpdwTotal As Integer, ByVal caWrite As Integer, ByVal fCheckDiskBeforeWriteThis As Boolean) As Boolean
	
    Public Declare Function WimLargeIsIsoCDDrive Lib "wimadll.dll" (ByVal cDrive As Byte) As Boolean
    ''' <summary>
    ''' Boot sector bytes travel in a ByRef String with an explicit size; GetSectBoot also returns a
    ''' size through lpdwSizeBoot.
    ''' </summary>
    Public Declare Function WriteSectBoot Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef lpBuf As String, ByVal dwSizeBuf As Integer) As Boolean
    Public Declare Function GetSectBoot Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef lpBuf As String, ByVal dwSizeBuf As Integer, ByRef lpdwSizeBoot As Integer) As Boolean
	
    ''' <summary>
    ''' Each 64-bit quantity comes back as two Integers; rebuild it as (CLng(lpdwHigh) &lt;&lt; 32)
    ''' Or (lpdwLow And &amp;HFFFFFFFFL). Low -1 with high 0 gives 4294967295, and low 0 with high 2
    ''' gives 8589934592. Masking the low half keeps its sign bit from spilling into the upper 32
    ''' bits.
    ''' </summary>
    Public Declare Function GetImageSize Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef lpdwLow As Integer, ByRef lpdwHigh As Integer) As Boolean
    Public Declare Function GetFreeSpaceInImage Lib "wimadll.dll" (ByVal Ima As IntPtr, ByRef lpdwLow As Integer, ByRef lpdwHigh As Integer) As Boolean
	
	'  size of image must be > 2^32
    Public Declare Function MakePartitionList Lib "wimadll.dll" (ByVal lpFn As String, ByVal lpszPassword As String, ByRef dwNbPartFound As Integer, ByRef dwNbFat32Found As Integer, ByVal dwArraySize As Integer, ByRef PartList As PARTDESCArray) As Integer
	
    ''' <summary>
    ''' PhysFormat takes a PHYSICALDISKIMAGEFORMAT_ code, and dwDisk is an Integer disk number.
    ''' </summary>
    Public Declare Function CreatePhysicalDiskImage Lib "wimadll.dll" (ByVal hWnd As IntPtr, ByVal dwDisk As Integer, ByRef lpFn As String, ByVal PhysFormat As Integer) As Boolean
    Public Declare Function RestorePhysicalDiskImage Lib "wimadll.dll" (ByVal hWnd As IntPtr, ByVal dwDisk As Integer, ByRef lpFn As String) As Boolean
	
    Public Declare Function GetNumberPhysicalDisk Lib "wimadll.dll" (ByRef lpFn As String) As Integer
	
    ''' <summary>
    ''' The disk size returns as a low/high pair like GetImageSize; lpszUnitName is a ByRef string
    ''' buffer whose capacity is given in dwUnitNameSize.
    ''' </summary>
    Public Declare Function GetPhysicalDiskSizeAndInfo Lib "wimadll.dll" (ByVal dwDisk As Integer, ByRef lpdwSizeLow As Integer, ByRef lpdwSizeHigh As Integer, ByRef fRemovable As Boolean, ByRef lpszUnitName As String, ByVal dwUnitNameSize As Integer) As Integer

    ''' <summary>
    ''' Four Integers plus a 32-character inline ANSI string, which is the default CharSet, give a
    ''' 48-byte layout with Pack 1.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> Public Structure ASPIINQUIRYTAB
        Public dwSizeStruct As Integer
        Public dwHost As Integer
        Public dwTargetID As Integer
        Public dwTargetType As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=32)> Public szDeviceName As String
    End Structure

    ''' <summary>
    ''' With Pack 1 and the default ANSI CharSet, each entry marshals to 320 bytes: 24 bytes of
    ''' fixed strings, two single bytes, three Shorts, seven Integers, the 256-byte long name and
    ''' two trailing Shorts. Native code reads fields by offset, so inserting, reordering or
    ''' resizing a field shifts every later offset; dir_CreateTime and dir_LastAccessDate sit after
    ''' longname, not beside the other dates.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> Public Structure DIRINFO
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=8)> Public nom As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=3)> Public ext As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=13)> Public szCompactName As String
        Public bAttr As Byte
        Public dir_CreateMSec As Byte
        Public dir_CreateDate As Short
        Public DosTime As Short
        Public DosDate As Short
        ''' <summary>
        ''' fIsSubDir, fSel and fLfnEntry are C-style flags held in Integer; test them against zero
        ''' rather than True, which is -1 in Visual Basic.
        ''' </summary>
        Public fIsSubDir As Integer
        Public fSel As Integer
        Public fLfnEntry As Integer
        Public dwSize As Integer
        Public uiPosInDir As Integer
        Public dwLocalisation As Integer
        Public dwTrueSize As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=MAXLFN)> Public longname As String
        Public dir_CreateTime As Short
        Public dir_LastAccessDate As Short
    End Structure
	
    ''' <summary>
    ''' lpszErrorTest marshals as a pointer to an ANSI string, so the structure is 32 bytes of
    ''' Integers plus one pointer: 36 bytes in a 32-bit process and 40 in a 64-bit one.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> Public Structure ERROR_SUPINFO
        Public dwSizeStruct As Integer
        Public LocErr As Integer
        Public dwHead As Integer
        Public dwTrack As Integer
        Public dwPosLow As Integer
        Public dwPosHigh As Integer
        Public dwStyleAnswer As Integer
        Public dwErrNumber As Integer
        Public lpszErrorTest As String
    End Structure
	
    ''' <summary>
    ''' Embeds a 16-byte PARTITION inline, then six Integers and four Bytes, 44 bytes in all with
    ''' Pack 1; the three bFill bytes after bDisk round the size to a multiple of four, and CharSet
    ''' has no effect because there are no string fields.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Structure PARTDESC
        Public part As PARTITION
        Public dwPos As Integer
        Public dwPosPartition As Integer
        Public fIsFat32 As Integer
        Public fIsFat As Integer
        Public fIsNtfs As Integer
        Public fIsLinux As Integer
        Public bDisk As Byte
        Public bFill0 As Byte
        Public bFill1 As Byte
        Public bFill2 As Byte
    End Structure
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> Public Structure PARTDESCArray
        ''' <summary>
        ''' diItem must be allocated with exactly MAXPARTITION elements before the structure is
        ''' passed, because a ByValArray is marshalled at its declared length.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=MAXPARTITION)> Public diItem As PARTDESC()
    End Structure
	
    ''' <summary>
    ''' Matches the 16-byte MBR partition-table entry: status byte, starting head, packed
    ''' cylinder/sector word, type byte, ending head, packed word, then starting LBA and sector
    ''' count. In each packed word, the low byte holds the sector in bits 0 to 5 and the cylinder's
    ''' top two bits in bits 6 and 7, and the high byte holds the cylinder's low eight bits;
    ''' &amp;H0201 means sector 1, cylinder 2.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Structure PARTITION
        Public bActivate As Byte
        Public bHeadBegin As Byte
        Public wCylSectBegin As Short
        Public bType As Byte
        Public bHeadEnd As Byte
        Public wCylSectEnd As Short
        Public dwDist As Integer
        Public dwSize As Integer
    End Structure
	
    ''' <summary>
    ''' Each String field marshals as a pointer to an ANSI string, so the layout is 20 bytes plus
    ''' two pointers, which is 28 in a 32-bit process, the value given for dwSizeStruct in the
    ''' callback notes. dwCurrentPos and dwTotalSize are DWORDs natively, so values from 2^31 up
    ''' read negative here; And &amp;HFFFFFFFFL restores them, turning -1294967296 back into
    ''' 3000000000.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> Public Structure PROGRESSFILE_SUPINFO
        Public dwSizeStruct As Integer
        Public dwCurrentPos As Integer
        Public dwReserved1 As Integer
        Public dwTotalSize As Integer
        Public dwReserved2 As Integer
        Public lpszName As String
        Public lpszFullName As String
    End Structure
	
End Module

''' <summary>
''' Each button opens its own image handle through ReadImage and releases it with DeleteIma before
''' it returns.
''' </summary>
Public Class frmWinPOC

    Private strextrGlobal As String 'global Variable for to  hold extracted xml data from   ExtractFilevirtual
    '---------------------------------------------------------------
    '   Event User clicked Browse to open file 
    '---------------------------------------------------------------
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        ' All actions stay off until a supported file has been chosen.
        btnReadImage.Enabled = False
        btnExtractFiles.Enabled = False
        btnExtractXmlFiles.Enabled = False
        btnViewXmlFiles.Enabled = False
        btnWriteImage.Enabled = False

        '  Activate Open file dialog and wait to return the file 
        dlgFileOpen.ShowDialog()

        '   Check if user cancelled browse operation 
        If (txtFilename.Text = "") Then
            Return
        End If

        ' Check file is valid for supported Cd/Usb image or for xml extraction
        Dim strName As String, strext As String
        strName = txtFilename.Text
        ' Mid keeps the last four characters, e.g. "disk.vhd" (8) gives Mid(s, 5) = ".vhd". Mid
        ' needs a start of at least 1, so a typed name under four characters throws here.
        strext = Mid(strName, Len(strName) - 3)
        strext = strext.ToLower()

        Dim strvmdk As String
        ' Same as above with five characters for ".vmdk"; names under five characters throw.
        strvmdk = Mid(strName, Len(strName) - 4)
        strvmdk = strvmdk.ToLower()

        ' Image types enable every action. A .xml file only enables Write Image, since it can be
        ' packed but not read.
        If (strext = ".vhd") Or (strvmdk = ".vmdk") Or (strext = ".pfr") Or (strext = ".iso") Or (strext = ".vfd") Or (strext = ".ima") _
            Or (strext = ".imz") Then
            btnReadImage.Enabled = True
            btnExtractFiles.Enabled = True
            btnExtractXmlFiles.Enabled = True
            btnViewXmlFiles.Enabled = True
            btnWriteImage.Enabled = True
        Else
            If (strext = ".xml") Then
                btnWriteImage.Enabled = True
            End If

        End If

    End Sub
    '---------------------------------------------------------------
    ' Event User clicked on Form to initialise 
    '---------------------------------------------------------------
    Private Sub frmWinPOC_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The filter accepts any file, so the extension check after browsing is what decides which
        ' buttons are usable.
        dlgFileOpen.Filter = "All files|*.*"
        btnWriteImage.Enabled = False
        btnReadImage.Enabled = False
        btnExtractFiles.Enabled = False
        btnExtractXmlFiles.Enabled = False
        btnViewXmlFiles.Enabled = False
    End Sub
    '----------------------------------------

    Private Sub dlgFileOpen_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles dlgFileOpen.FileOk
        ' This runs only on a confirmed choice, so a cancelled dialog leaves the text box as it
        ' was.
        txtFilename.Text = dlgFileOpen.FileName
    End Sub
    '----------------------------------------
    'check if the file exist 
    Public Function FileExist(ByRef File As String) As Boolean
        Dim FBool As Boolean
        Dim FileNum As Short
        FileNum = FreeFile()
        FBool = True
        On Error GoTo ErrorFound
        FileOpen(FileNum, File, OpenMode.Input)
        If FBool Then
            FileExist = True
            FileClose(FileNum)
        End If
        Exit Function
ErrorFound:
        ' Only errors 53 and 76 clear FBool, and Resume Next then falls through to the default
        ' False return.
        Select Case Err.Number
            Case 53, 76 ' File or its folder doesn't exist.
                FBool = False
            Case Else
        End Select
        Resume Next
    End Function

    Private Sub btnWriteImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteImage.Click
        Dim fTooBig As Boolean, dwSize As Integer
        Dim strDir As String
        Dim hima As IntPtr, retWritten As Boolean ' handle to the Image 

        btnReadImage.Enabled = False
        btnWriteImage.Enabled = False
        btnExtractFiles.Enabled = False
        btnExtractXmlFiles.Enabled = False
        btnViewXmlFiles.Enabled = False

        strDir = ""
        hima = CreateMemFatHima()
        MakeEmptyImage(hima, FLOPPY_DMF2048K)
        SetLabel(hima, "BasicSdk")
        If (txtFilename.Text = "") Then
            txtInformation.Text = " Please select file"
            txtInformation.Focus()
            DeleteIma(hima)
            btnBrowse.Enabled = True
            Exit Sub
        End If
        Dim strFullName As String
        strFullName = txtFilename.Text
        InjectFile(hima, strFullName, dwSize, fTooBig, "Injected.xml")
        retWritten = WriteImaFile(hima, IntPtr.Zero, "D:\HowlerScoring.vfd", False, False, 5, 0, "Howler.ima")

        GetCurDir(hima, strDir, 1000)

        If (retWritten = True) Then

            txtInformation.Text = " File has been created in  D:\HowlerScoring.vfd.... "
        Else

            txtInformation.Text = "Error!!! File Not created....."
        End If
        ' The image handle is released before the form resets, and the file name is cleared so the
        ' next write needs a fresh selection.
        DeleteIma(hima)
        txtFilename.Text = ""
        btnBrowse.Enabled = True
    End Sub
    '-----------------------------------
    ' Count sub directoy stats 
    '-----------------------------------
    Private Sub CountSubDir(ByVal Ima As IntPtr, ByVal uiPosInDir As Integer, ByRef dwNbFile As Integer, ByRef dwTotalSize As Long)
        Dim dirInf As DIRINFO
        Dim iNbEntry As Integer
        ' If positioning fails the counters are left unchanged and the directory restore below is
        ' not run.
        If Not (ChDirPos(Ima, CDM_ENTRY, uiPosInDir)) Then Exit Sub
        dirInf = New DIRINFO()
        RefreshInternalBufferDirInfo(Ima, SORT_NAME, iNbEntry)
        For i As Integer = 0 To iNbEntry - 1
            GetBufferDirInfoItem(Ima, dirInf, i)
            ' Following "." or ".." would recurse into the same or parent directory without end.
            If (dirInf.longname = ".") Or (dirInf.longname = "..") Then
                Continue For
            End If
            If (dirInf.fIsSubDir <> 0) Then
                CountSubDir(Ima, dirInf.uiPosInDir, dwNbFile, dwTotalSize)
                ' The recursive call above refills the shared entry buffer with the subdirectory's
                ' listing, so it is re-read here before the next index is used; without this the
                ' loop would read the child's entries.
                RefreshInternalBufferDirInfo(Ima, SORT_NAME, iNbEntry)
            Else
                dwNbFile = dwNbFile + 1

                ' The total is Long, and each size is read as unsigned, so trees and files past
                ' 2 GB add up.
                dwTotalSize = dwTotalSize + (dirInf.dwSize And &HFFFFFFFFL)
            End If
        Next

        ' The caller refreshes the buffer right after this returns, so whatever directory this
        ' leaves current is the one the caller lists next.
        ChDir_Renamed(Ima, CDM_UPPER)
    End Sub

    Private Sub btnReadImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReadImage.Click
        Dim dirInf As DIRINFO
        Dim iNbEntry As Integer, strFilename As String
        Dim hima As IntPtr, iRcnt As Integer, iNbFile As Integer


        strFilename = txtFilename.Text
        hima = ReadImage(strFilename)
        ' An image that did not open leaves its message, and only Browse, to choose again.
        If hima = IntPtr.Zero Then Exit Sub
        iNbFile = GetNbEntryCurDir(hima)

        txtInformation.Text = "Image file Contains :   " & iNbFile.ToString() & " files "
        dirInf = New DIRINFO()

        If (RefreshInternalBufferDirInfo(hima, SORT_NAME, iNbEntry)) Then
            txtInformation.Text = txtInformation.Text & vbCrLf
            For iRcnt = 0 To iNbEntry - 1
                Dim strName As String
                GetBufferDirInfoItem(hima, dirInf, iRcnt)
                strName = dirInf.longname
                ' The list is shown one-based, while the buffer index is zero-based.
                txtInformation.Text = txtInformation.Text & CStr(iRcnt + 1) & ":" & strName
                If (dirInf.fIsSubDir <> 0) Then
                    Dim nbfile As Integer
                    Dim totalsize As Long
                    ' CountSubDir only adds to these, so they must start at zero for each
                    ' subdirectory.
                    nbfile = 0
                    totalsize = 0
                    CountSubDir(hima, dirInf.uiPosInDir, nbfile, totalsize)
                    ' Same reason as in CountSubDir: the count just walked a subdirectory and
                    ' replaced the buffer, so the listing is refreshed before iRcnt moves on.
                    RefreshInternalBufferDirInfo(hima, SORT_NAME, iNbEntry)
                    txtInformation.Text = txtInformation.Text & " contain " & CStr(nbfile) & " files, " & CStr(totalsize) & " bytes"
                End If
                txtInformation.Text = txtInformation.Text & vbCrLf
            Next iRcnt
        End If

        btnBrowse.Enabled = True
        DeleteIma(hima)
    End Sub

    Public Function WimaCallBackProc(ByVal dwEvent As Integer, ByVal dwEventParam As Integer, _
    ByVal dwWin32Err As Integer, ByVal lpParam As IntPtr, _
    ByVal lpUserParam As IntPtr) As Integer
        WimaCallBackProc = 0

        ' Every other event returns 0 without reading lpParam.
        If (dwEvent <> DWEV_PROGRESSPERCENT) Then
            Exit Function
        End If

        If (lpParam = IntPtr.Zero) Then
            Exit Function
        End If

        Dim pinfo As PROGRESSFILE_SUPINFO
        pinfo = System.Runtime.InteropServices.Marshal.PtrToStructure(lpParam, GetType(PROGRESSFILE_SUPINFO))
        ' Only multiples of 5 reach the text box: 37 gives Int(7.4)*5 = 35 and is skipped, 40 is
        ' shown.
        If (Int(dwEventParam / 5) * 5 = dwEventParam) Then
            InfoTextBox.Text = "Extracting file " & pinfo.lpszFullName & " " & dwEventParam & "%"
        End If
    End Function

    Private Sub btnExtractFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExtractFiles.Click
        Dim strFilename As String
        Dim retbool As Boolean, hima As IntPtr, i As Integer, iNbFile As Integer
        Dim iNbFileCreated As Integer

        ' Close all button during processing 
        btnReadImage.Enabled = False
        btnWriteImage.Enabled = False
        btnExtractFiles.Enabled = False
        btnExtractXmlFiles.Enabled = False
        btnViewXmlFiles.Enabled = False

        strFilename = txtFilename.Text
        hima = ReadImage(strFilename)
        If hima = IntPtr.Zero Then Exit Sub

        'Check directory exists if not then create one 
        If Me.FileExist("D:\Howler") = False Then
            IO.Directory.CreateDirectory("D:\Howler")
        End If
        ' Now extract all the files can inculde xml or other binary data 

        '------------------------------------
        iNbFile = GetNbEntryCurDir(hima)
        ' Entries are extracted by index in the current directory only; subdirectory contents are
        ' not walked.
        For i = 0 To iNbFile - 1
            retbool = ExtractFileCB(hima, AddressOf WimaCallBackProc, _
            IntPtr.Zero, i, "D:\Howler", Space(260))
            If retbool = True Then
                iNbFileCreated = iNbFileCreated + 1
            End If
        Next
        If iNbFile = 0 Then
            txtInformation.Text = "Image file Contains :   " & iNbFile.ToString() & " files "
        Else
            txtInformation.Text = iNbFileCreated.ToString() + " files " & "- extracted to D:\Howler"
        End If

        ' Enable Files for use 
        DeleteIma(hima)
        btnBrowse.Enabled = True
        btnReadImage.Enabled = True
        btnWriteImage.Enabled = True
        btnExtractFiles.Enabled = True
        btnExtractXmlFiles.Enabled = True
        btnViewXmlFiles.Enabled = True

    End Sub
    '-------------Read image filename funciton---------------
    'we need read imagae function called from other parts of program    'specifying Just the image fie name  oppose to reading file name from text box 

    Public Function ReadImage(ByVal strFilename As String) As IntPtr
       Dim retbool As Boolean, hima As IntPtr

        ' The argument is overwritten here, so every caller reads the file named in the text box.
        strFilename = txtFilename.Text
        txtFilename.Enabled = False
        btnBrowse.Enabled = False
        btnReadImage.Enabled = False
        btnWriteImage.Enabled = False
       
        ' On this branch no Return runs, so the function yields IntPtr.Zero, which callers check;
        ' Browse is enabled again to choose another file, as when the image does not open.
        If Me.FileExist(strFilename) = False Then
            txtInformation.Text = "File does not Exists "
            btnBrowse.Enabled = True
        Else
            Dim strext As String, strvmdk As String, dRet As Integer, iNbPart As Integer


            strext = Mid(strFilename, Len(strFilename) - 3)
            strext = strext.ToLower()
            strvmdk = Mid(strFilename, Len(strFilename) - 4)
            strvmdk = strvmdk.ToLower()

            If (strext = ".vhd") Or (strext = ".pfr") Or (strvmdk = ".vmdk") Then
                Dim lWPosInFile As Integer, lHPosInFile As Integer
                Dim sdp As PARTDESCArray, iNbFat32 As Integer


                ' This gives 33 slots (0 to 32), while MAXPARTITION (32) is passed as the maximum.
                ReDim sdp.diItem(MAXPARTITION)
                dRet = MakePartitionList(strFilename, "", iNbPart, iNbFat32, MAXPARTITION, sdp)

                MsgBox("dwRetMakeList=" & dRet & "part found=" & iNbPart)
                Dim pidx As Integer
                Dim dwPos As Integer

                pidx = 0
                hima = IntPtr.Zero
                ' Partitions are tried in list order, and the first one that opens is kept. The
                ' bound is the MakePartitionList return value, not iNbPart.
                While (hima = IntPtr.Zero) And pidx < dRet

                    dwPos = sdp.diItem(pidx).dwPosPartition
                    ' The sector number times 512 gives the byte offset, e.g. dwPos 63 gives
                    ' 32,256. The shift keeps its low 32 bits without overflow, and the high part
                    ' counts the whole 4 GB above them.
                    lWPosInFile = dwPos << 9
                    ' even though the parameter is a LONG type, the value will be considered Unsigned;so you can use Values up to 4GB(65535 * 65535)
                    lHPosInFile = dwPos \ (65536 * 128)

                    hima = OpenLargeImageFile(IntPtr.Zero, strFilename, lWPosInFile, lHPosInFile, True)
                    retbool = (hima <> IntPtr.Zero)

                    If hima <> IntPtr.Zero Then
                        MsgBox("partition :number :" & pidx & " : opened successfully")
                    Else
                        MsgBox("OpenLargeImageFile fail")
                    End If

                    pidx = pidx + 1

                End While
            ElseIf (strext = ".iso") Then
                hima = CreateCDIsoIma(strFilename)
                retbool = (hima <> IntPtr.Zero)
            Else
                hima = CreateMemFatHima()
                retbool = ReadImaFile(hima, IntPtr.Zero, strFilename, True, 0)
            End If

            If retbool = True Then
                Return hima
            Else
                txtInformation.Text = "Image file could not be opened "
                If hima <> IntPtr.Zero Then DeleteIma(hima)
                btnBrowse.Enabled = True
                Return IntPtr.Zero
            End If
        End If

    End Function
    '------Extract xml data  only 
    Private Sub btnExtractXmlFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExtractXmlFiles.Click
        Dim strFilename, strExt As String
        Dim retbool As Boolean, hima As IntPtr, iRcnt As Integer

        ' Close all button during processing 
        btnReadImage.Enabled = False
        btnWriteImage.Enabled = False
        btnExtractFiles.Enabled = False
        btnExtractXmlFiles.Enabled = False
        btnViewXmlFiles.Enabled = False

        strFilename = txtFilename.Text
        hima = ReadImage(strFilename)
        If hima = IntPtr.Zero Then Exit Sub

        'Check directory exists if not then create one 
        If Me.FileExist("D:\Howler") = False Then
            IO.Directory.CreateDirectory("D:\Howler")
        End If
        ' Now extract all the files can inculde xml or other binary data 
        Dim dirInf As DIRINFO, iNbEntry As Integer, iNbFile As Integer
        Dim iNbFileCreated As Integer

        iNbFile = GetNbEntryCurDir(hima)
        dirInf = New DIRINFO()
        iNbFileCreated = 0
        If (RefreshInternalBufferDirInfo(hima, SORT_NAME, iNbEntry)) Then
            For iRcnt = 0 To iNbEntry - 1
                GetBufferDirInfoItem(hima, dirInf, iRcnt)

                ' Names of three characters or fewer get no extension, which keeps the Mid start
                ' at 1 or above; "a.xml" gives Mid(s, 2) = ".xml".
                If (Len(dirInf.longname)) > 3 Then
                    strExt = Mid(dirInf.longname, Len(dirInf.longname) - 3)
                Else
                    strExt = ""
                End If
                strExt = strExt.ToLower()
                If (strExt = ".xml") Then
                    retbool = ExtractFile(hima, dirInf.uiPosInDir, "D:\Howler", Space(260))
                    If retbool = True Then
                        iNbFileCreated = iNbFileCreated + 1
                    End If

                End If
            Next iRcnt
        End If


        '------------------------------------
        If iNbFile = 0 Then
            txtInformation.Text = "Image file Contains :   " & iNbFile.ToString() & " files "
        Else
            txtInformation.Text = iNbFileCreated.ToString() + " files " & "- extracted to D:\Howler"
        End If

        ' Enable Files for use 
        DeleteIma(hima)
        btnBrowse.Enabled = True
        btnReadImage.Enabled = True
        btnWriteImage.Enabled = True
        btnExtractFiles.Enabled = True
        btnExtractXmlFiles.Enabled = True
        btnViewXmlFiles.Enabled = True
    End Sub
    ' Write call back for ExtractFileVirtual
    Private Function WimWrCBDemo(ByRef Buf As byteArrayBuf, ByVal dwDataSize As Integer, _
            ByVal dwUserValue As IntPtr) As Boolean
        WimWrCBDemo = True
        If (dwDataSize > 0) Then
            Dim strfromBuf As String
            strfromBuf = System.Text.Encoding.Default.GetString(Buf.bItem)
            If (dwDataSize < MAXSIZEBYTEARRAY) Then
                ' Only the characters that the first dwDataSize bytes decode to are kept, so a
                ' character of several bytes counts once. MAXSIZEBYTEARRAY is also the chunk size
                ' passed to ExtractFileVirtual.
                strfromBuf = strfromBuf.Remove(System.Text.Encoding.Default.GetCharCount(Buf.bItem, 0, dwDataSize))
            End If
            strextrGlobal = strextrGlobal & strfromBuf

        End If
    End Function

    Private Sub btnViewXmlFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewXmlFiles.Click
        Dim strExt As String
        Dim retbool As Boolean, hima As IntPtr
        Dim iNbFile As Integer


        ' Close all buttons during processing 
        btnReadImage.Enabled = False
        btnWriteImage.Enabled = False
        btnExtractFiles.Enabled = False
        btnExtractXmlFiles.Enabled = False
        btnViewXmlFiles.Enabled = False
        Dim strFilename As String
        strFilename = txtFilename.Text
        hima = ReadImage(strFilename)
        If hima = IntPtr.Zero Then Exit Sub
        txtInformation.Text = ""
        iNbFile = GetNbEntryCurDir(hima)
        ' Now extract all the files can inculde xml or other binary data 
        Dim dirInf As DIRINFO, iNbEntry As Integer
        Dim iNbFileCreated As Integer, iFileEnum As Integer
        Dim strwriteXml As String


        dirInf = New DIRINFO()
        iNbFileCreated = 0
        strwriteXml = "" ' intialising content to " " 
        If (RefreshInternalBufferDirInfo(hima, SORT_NAME, iNbEntry)) Then
            For iFileEnum = 0 To iNbEntry - 1
                GetBufferDirInfoItem(hima, dirInf, iFileEnum)

                If (Len(dirInf.longname)) > 3 Then
                    strExt = Mid(dirInf.longname, Len(dirInf.longname) - 3)
                Else
                    strExt = ""
                End If
                strExt = strExt.ToLower()

                If (strExt = ".xml") Or (strExt = ".txt") Or (strExt = ".inf") Then
                    Dim posindir As Integer
                    Dim WimWrCB_ As WimWrCB

                    posindir = dirInf.uiPosInDir
                    WimWrCB_ = New WimWrCB(AddressOf WimWrCBDemo)

                    ' The callback only appends, so the text is cleared before each file, or the
                    ' previous file's content would be repeated.
                    strextrGlobal = "" 'reinitialise content to  ""
                    ' The chunk size here must stay equal to the buffer length assumed in
                    ' WimWrCBDemo.
                    retbool = ExtractFileVirtual(hima, WimWrCB_, MAXSIZEBYTEARRAY, CType(666, IntPtr), posindir, "D:\Howler", Space(260))

                    If retbool = True Then
                        iNbFileCreated = iNbFileCreated + 1
                        strwriteXml = strwriteXml & "content of '" & dirInf.longname & "'" & vbCrLf & strextrGlobal & vbCrLf & "Length of '" & dirInf.longname & "' is " & CStr(System.Text.Encoding.Default.GetByteCount(strextrGlobal)) & " bytes " & vbCrLf

                    End If
                End If
            Next iFileEnum
        End If

        '------------for UI message string building  to enable user to see the result 
        If iNbFileCreated = 0 Then
            txtInformation.Text = txtInformation.Text + "Image file Contains :   " & iNbFile.ToString() & " files "
        Else
            strwriteXml = strwriteXml & iNbFileCreated.ToString() + " files " & "- extracted to D:\Howler"
            txtInformation.Text = strwriteXml
        End If

        ' Enable Files for use 
        DeleteIma(hima)
        btnBrowse.Enabled = True
        btnReadImage.Enabled = True
        btnWriteImage.Enabled = True
        btnExtractFiles.Enabled = True
        btnExtractXmlFiles.Enabled = True
        btnViewXmlFiles.Enabled = True
    End Sub
End Class

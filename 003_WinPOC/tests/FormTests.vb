''' <summary>
''' Drives the real frmWinPOC, shown under Xvfb, as its users do: the file name typed in txtFilename,
''' Browse clicked and its dialog closed, then the buttons clicked. Each test runs in a new working
''' folder, where D:\Howler and D:\HowlerScoring.vfd are plain relative names.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own random folder under the temp path, created while the fields are
    ''' initialised and so before the constructor changes the working folder.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' Captured before the constructor sets the working folder to dir, so Dispose can restore it.
    ''' </summary>
    Private ReadOnly oldDir As String = Environment.CurrentDirectory
    Private ReadOnly form As New WinPOC.frmWinPOC()
    Private dialogsClosed As Integer
    ''' <summary>
    ''' On Linux "D:\Howler" is not rooted, so Combine yields one entry named D:\Howler inside dir,
    ''' the folder the form extracts into.
    ''' </summary>
    Private ReadOnly howler As String = Path.Combine(dir, "D:\Howler")

    Public Sub New()
        ' The form resolves its relative names, such as the typed file name and its output paths,
        ' against this folder.
        Environment.CurrentDirectory = dir
        form.Show()
        Application.DoEvents()
        Directory.CreateDirectory(Path.Combine(dir, "src", "Data", "Deep"))
        File.WriteAllText(Path.Combine(dir, "src", "hello.xml"), "<a>hello</a>")
        File.WriteAllText(Path.Combine(dir, "src", "notes.txt"), "some notes")
        ' A VB array bound is the upper index, so these files hold 100, 250 and 50 bytes, 400
        ' bytes in all under Data.
        File.WriteAllBytes(Path.Combine(dir, "src", "Data", "one.bin"), New Byte(99) {})
        File.WriteAllBytes(Path.Combine(dir, "src", "Data", "two.bin"), New Byte(249) {})
        File.WriteAllBytes(Path.Combine(dir, "src", "Data", "Deep", "three.bin"), New Byte(49) {})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        Environment.CurrentDirectory = oldDir
        ' The working folder is restored before the tree is deleted, so the process is not left
        ' inside a removed folder.
        Directory.Delete(dir, True)
    End Sub

    Private Function Run(file As String, args As String) As String
        Dim psi As New ProcessStartInfo(file, args) With {.WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            ' The output is read to the end before waiting, so a child that fills the pipe cannot
            ' block WaitForExit.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' A nonzero exit fails the test, with the command and its output in the message.
            Assert.True(p.ExitCode = 0, file & " " & args & ": " & output)
            Return output
        End Using
    End Function

    ''' <summary>A floppy image (mkfs.fat + mcopy): hello.xml, notes.txt and Data\(one.bin, two.bin, Deep\three.bin).</summary>
    Private Function MakeFloppy(name As String) As String
        ' A 1440 KiB FAT image; -s copies Data with its Deep subfolder, and ::/ is the image root.
        Run("mkfs.fat", "-C " & name & " 1440")
        Run("mcopy", "-i " & name & " -s src/hello.xml src/notes.txt src/Data ::/")
        Return name
    End Function

    Private Function Ctl(name As String) As Control
        ' The lookup is by name among the form's direct children only.
        Return form.Controls(name)
    End Function

    Private Function Info() As String
        ' Carriage returns are dropped so expectations can be written with vbLf alone.
        Return Ctl("txtInformation").Text.Replace(vbCr, "")
    End Function

    ''' <summary>Clicks a button, closing each dialog it opens: the file dialog and the message boxes.</summary>
    Private Sub Click(button As String)
        Dim closer As New Timer() With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    ' The modal dialog opened by PerformClick pumps messages, so
                                    ' this tick runs while it is open and closes every form except
                                    ' the main one, counting each.
                                    For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(o) o IsNot form).ToList()
                                        dialogsClosed += 1
                                        f.Close()
                                    Next
                                End Sub
        closer.Start()
        ' PerformClick does nothing on a disabled button, so the check makes a silent no-op fail
        ' instead.
        Assert.True(Ctl(button).Enabled, button & " is disabled")
        CType(Ctl(button), Button).PerformClick()
        closer.Stop()
        ' Pending messages, such as the handlers that follow a closed dialog, are processed before
        ' the test reads the controls.
        Application.DoEvents()
    End Sub

    Private Sub Choose(file As String)
        ' The typed name stays in the text box after the Browse dialog is closed without a choice,
        ' and it decides which buttons are enabled.
        Ctl("txtFilename").Text = file
        Click("btnBrowse")
    End Sub

    Private Function Enabled() As String
        ' The names are joined in a fixed order, so a test compares one string against the exact
        ' set of enabled buttons.
        Return String.Join(",", {"btnBrowse", "btnWriteImage", "btnReadImage", "btnExtractFiles", "btnExtractXmlFiles", "btnViewXmlFiles"}.Where(Function(b) Ctl(b).Enabled))
    End Function

    <Fact>
    Public Sub StartsWithPrerequisitesAndOnlyBrowse()
        Assert.StartsWith("Prerequisites:", Ctl("txtPrerequisites").Text)
        Assert.Equal("btnBrowse", Enabled())
    End Sub

    <Fact>
    Public Sub BrowseEnablesButtonsByExtension()
        For Each name In {"disk.VHD", "disk.vmdk", "disk.pfr", "cd.iso", "a.vfd", "a.ima", "a.imz"}
            Choose(name)
            Assert.Equal("btnBrowse,btnWriteImage,btnReadImage,btnExtractFiles,btnExtractXmlFiles,btnViewXmlFiles", Enabled())
        Next
        Choose("data.xml")
        Assert.Equal("btnBrowse,btnWriteImage", Enabled())
        Choose("data.txt")
        Assert.Equal("btnBrowse", Enabled())
        ' Each of the nine Choose calls opened one file dialog: seven image extensions plus .xml
        ' and .txt.
        Assert.Equal(9, dialogsClosed)
    End Sub

    <Fact>
    Public Sub WriteImageMakesFloppyWithTheChosenFile()
        ' A name with a space checks that the name is kept whole in the image.
        Dim xml = Path.Combine(dir, "Scoring data.xml")
        File.WriteAllText(xml, "<score>42</score>")
        Choose(xml)
        Click("btnWriteImage")
        Assert.Equal(" File has been created in  D:\HowlerScoring.vfd.... ", Info())
        ' The image is copied to a plain name, so fsck.fat and mtools get an argument with no
        ' colon or backslash; -n checks the image without changing it.
        File.Copy(Path.Combine(dir, "D:\HowlerScoring.vfd"), Path.Combine(dir, "written.vfd"))
        Run("fsck.fat", "-n written.vfd")
        Dim listing = Run("mdir", "-i written.vfd ::")
        Assert.Contains("Volume in drive : is BASICSDK", listing)
        Assert.Contains("Scoring data.xml", listing)
        Assert.Equal("<score>42</score>", Run("mtype", "-i written.vfd ""::Scoring data.xml"""))
        ' After writing, the buttons fall back to Browse alone.
        Assert.Equal("btnBrowse", Enabled())
    End Sub

    <Fact>
    Public Sub ReadImageListsRootWithSubFolderTotals()
        ' The root has three entries; the Data line counts its files recursively: one.bin, two.bin
        ' and Deep\three.bin, 100 + 250 + 50 = 400 bytes.
        Dim expected = "Image file Contains :   3 files " & vbLf & "1:Data contain 3 files, 400 bytes" & vbLf & "2:HELLO.XML" & vbLf & "3:NOTES.TXT" & vbLf
        Choose(MakeFloppy("a.vfd"))
        Click("btnReadImage")
        Assert.Equal(expected, Info())

        ' The zip holds a.vfd, and reading it must give the same listing.
        Run("zip", "-q a.imz a.vfd")
        Choose("a.imz")
        Click("btnReadImage")
        Assert.Equal(expected, Info())

        Run("genisoimage", "-quiet -o cd.iso src")
        Choose("cd.iso")
        Click("btnReadImage")
        ' genisoimage stores the folder name in upper case.
        Assert.Equal(expected.Replace("1:Data", "1:DATA"), Info())

        ' A raw disk with an MBR: the first partition is empty, the second, 3 GiB in, holds the volume.
        Using f = File.Create(Path.Combine(dir, "disk.vhd"))
            ' 3 GiB plus 4 MiB: room for the second partition, which starts at sector 6291456
            ' (6291456 × 512 bytes = 3 GiB) and runs 8192 sectors, or 4 MiB.
            f.SetLength((3L << 30) + (4 << 20))
        End Using
        Dim psi As New ProcessStartInfo("sfdisk", "-q disk.vhd") With {.WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardInput = True}
        Using p = Process.Start(psi)
            p.StandardInput.Write("label: dos" & vbLf & "start=2048, size=2048, type=83" & vbLf & "start=6291456, size=8192, type=6" & vbLf)
            p.StandardInput.Close()
            p.WaitForExit()
        End Using
        ' A 4096 KiB FAT image, the exact size of the second partition.
        Run("mkfs.fat", "-C part.img 4096")
        Run("mcopy", "-i part.img -s src/hello.xml src/notes.txt src/Data ::/")
        ' A seek of 3072 blocks of 1 MiB lands on that partition's first byte; notrunc keeps the
        ' disk's full length.
        Run("dd", "if=part.img of=disk.vhd bs=1M seek=3072 conv=notrunc status=none")
        Choose("disk.vhd")
        ' The count is reset after Choose, so only the dialogs opened by the read are counted.
        dialogsClosed = 0
        Click("btnReadImage")
        Assert.Equal(expected, Info())
        ' The partition count, the failed first partition and the opened second one.
        Assert.Equal(3, dialogsClosed)
    End Sub

    <Fact>
    Public Sub ExtractFilesWritesEveryRootFile()
        Choose(MakeFloppy("a.vfd"))
        Click("btnExtractFiles")
        ' Only the two root files are written; the Data folder is left out.
        Assert.Equal("2 files - extracted to D:\Howler", Info())
        Assert.Equal({"HELLO.XML", "NOTES.TXT"}, Directory.GetFiles(howler).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal("some notes", File.ReadAllText(Path.Combine(howler, "NOTES.TXT")))
        ' The progress box ends on the last file at 100%.
        Assert.Equal("Extracting file NOTES.TXT 100%", Ctl("InfoTextBox").Text)
    End Sub

    <Fact>
    Public Sub ExtractXmlFilesWritesOnlyXml()
        Choose(MakeFloppy("a.vfd"))
        ' A long name, which each extraction writes back into the name buffer it is given.
        Dim longName = New String("x"c, 200) & ".xml"
        File.WriteAllText(Path.Combine(dir, longName), "<b/>")
        Run("mcopy", "-i a.vfd " & longName & " ::/")
        Click("btnExtractXmlFiles")
        Assert.Equal("2 files - extracted to D:\Howler", Info())
        ' NOTES.TXT is skipped, and the 204-character name comes back whole.
        Assert.Equal({"HELLO.XML", longName}, Directory.GetFiles(howler).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal("<a>hello</a>", File.ReadAllText(Path.Combine(howler, "HELLO.XML")))
    End Sub

    <Fact>
    Public Sub ViewXmlFilesShowsContentAndLength()
        ' UTF-8 text, with a character of two bytes.
        File.WriteAllText(Path.Combine(dir, "src", "hello.xml"), "<a>héllo</a>")
        Choose(MakeFloppy("a.vfd"))
        Click("btnViewXmlFiles")
        ' "<a>héllo</a>" is 12 characters, but é takes two bytes in UTF-8, hence 13 bytes.
        Assert.Equal("content of 'HELLO.XML'" & vbLf & "<a>héllo</a>" & vbLf & "Length of 'HELLO.XML' is 13 bytes " & vbLf _
                     & "content of 'NOTES.TXT'" & vbLf & "some notes" & vbLf & "Length of 'NOTES.TXT' is 10 bytes " & vbLf _
                     & "2 files - extracted to D:\Howler", Info())
        ' Viewing reports the extraction message but leaves no file in the output folder.
        Assert.False(File.Exists(Path.Combine(howler, "HELLO.XML")))
    End Sub

    <Fact>
    Public Sub NoMissingOrUnreadableImageListsNothing()
        ' The dialog closed with no file chosen leaves only Browse.
        Choose("")
        Assert.Equal("btnBrowse", Enabled())

        Choose("missing.vfd")
        Click("btnReadImage")
        ' A name that does not exist is reported, and nothing is read.
        Assert.Equal("File does not Exists ", Info())

        ' The .ima extension enables the buttons, but the content is only text.
        File.WriteAllText(Path.Combine(dir, "not an image.ima"), "just text")
        Choose("not an image.ima")
        Click("btnExtractFiles")
        Assert.Equal("Image file could not be opened ", Info())
        Assert.Equal("btnBrowse", Enabled())
        ' After the failed open, only Browse stays enabled and no output folder is created.
        Assert.False(Directory.Exists(howler))
    End Sub
End Class

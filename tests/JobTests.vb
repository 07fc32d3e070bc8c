Imports System.IO
Imports DiscUtils.Fat
Imports FloppyDiskImage
Imports Xunit

Public Class JobTests
    Sub New()
        ' Each test runs in its own new temporary folder, so the relative names used below land
        ' there. disk.img is a blank disk of 1474560 bytes (indices 0 to 1474559), and FLOPPY_A
        ' points the stub's drive A: at it.
        Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.GetTempFileName() + ".d").FullName)
        File.WriteAllBytes("disk.img", New Byte(1474559) {})
        Environment.SetEnvironmentVariable("FLOPPY_A", "disk.img")
    End Sub

    Private Function Shown() As frmMain
        Shown = FloppyDiskImage.My.MyProject.Forms.frmMain
        Shown.Show()
    End Function

    ' A floppy image file holding two files.
    Private Sub Floppy(Name As String)
        ' Formats a high-density floppy labelled DISK and adds two empty files. Closing the Using
        ' block flushes them into the file.
        Using Disk = File.Create(Name), Fat = FatFileSystem.FormatFloppy(Disk, DiscUtils.FloppyDiskType.HighDensity, "DISK")
            Fat.OpenFile("ONE.TXT", FileMode.Create).Dispose()
            Fat.OpenFile("TWO.TXT", FileMode.Create).Dispose()
        End Using
    End Sub

    Private Function Load(FileName As String) As IntPtr
        Load = Wimadll.CreateMemFatHima()
        ' Reads the file into a new in-memory image and fails the test at once if the read returns
        ' False.
        Assert.True(Wimadll.ReadImaFile(Load, IntPtr.Zero, FileName, False, 0))
    End Function

    <Fact>
    Sub ReadButtonWritesTheDiskToTheImageFile()
        Floppy("disk.img")
        Dim Form = Shown()
        Form.TextBox2.Text = "read.ima"
        Form.Button1.PerformClick()
        Assert.Equal("position 100 %", Form.TextBox1.Text)
        ' Turns read.ima, which may be raw or zipped, into a raw image so that FatFileSystem can
        ' open it directly.
        Wimadll.WriteImaFile(Load("read.ima"), IntPtr.Zero, "raw.img", True, False, 0, 0, "")
        Dim Fat As New FatFileSystem(File.OpenRead("raw.img"))
        Assert.Equal(2, Fat.Root.GetFileSystemInfos().Count())
        ' TextBox3 was left empty, and the test expects NO LABEL rather than the DISK label the
        ' source disk was formatted with.
        Assert.Equal("NO LABEL", Fat.VolumeLabel.TrimEnd())
    End Sub

    <Fact>
    Sub ReadWithNoDiskWritesNoFile()
        ' FLOPPY_A names a missing file, so the drive read fails. The routine must then return
        ' False and create no image file.
        Environment.SetEnvironmentVariable("FLOPPY_A", "none.img")
        Assert.False(ReadFloppyToFile("read.ima", "", True))
        Assert.False(File.Exists("read.ima"))
    End Sub

    <Fact>
    Sub WriteImageToFloppyPutsTheImageOnTheDisk()
        Floppy("a.img")
        Assert.True(WriteImageToFloppy("a.img", False))
        ' The floppy must match the image byte for byte.
        Assert.Equal(File.ReadAllBytes("a.img"), File.ReadAllBytes("disk.img"))
    End Sub

    <Fact>
    Sub FileExistTellsWhetherTheFileIsThere()
        Assert.True(FileExist("disk.img"))
        Assert.False(FileExist("none.img"))
        ' A path inside a missing folder must also give False.
        Assert.False(FileExist("no/none.img"))
    End Sub

    <Fact>
    Sub TestButtonBuildsTheTestImage()
        ' Needs write access to the root of C: and a Q: drive. The built image is expected to hold
        ' exactly two root entries.
        File.WriteAllText("c:\boot.ini", "boot")
        File.WriteAllText("c:\command.com", "command")
        Shown().Button3.PerformClick()
        Assert.Equal(2, Wimadll.GetNbEntryCurDir(Load("q:\image\testsdk\tst3.imz")))
    End Sub
End Class

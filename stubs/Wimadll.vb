' Stand-in for the native disk-image DLL and the floppy drive: a handle is a disk image held in
' memory; drive A: is the raw 1.44 MB image file that the environment variable FLOPPY_A names.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports DiscUtils.Fat

Enum fddisize
    FDD_1440
End Enum

Module Wimadll
    Delegate Function WimCB(dwEvent As Integer, dwEventParam As Integer, dwWin32Err As Integer, lpParam As IntPtr, lpUserParam As IntPtr) As Integer

    Private Class Ima
        Inherits MemoryStream
        Public Label As String
    End Class

    Private Function Img(Hima As IntPtr) As Ima
        Return GCHandle.FromIntPtr(Hima).Target
    End Function

    Function CreateMemFatHima() As IntPtr
        Return GCHandle.ToIntPtr(GCHandle.Alloc(New Ima))
    End Function

    Sub DeleteIma(Hima As IntPtr)
        GCHandle.FromIntPtr(Hima).Free()
    End Sub

    Function MakeEmptyImage(Hima As IntPtr, Size As fddisize) As Boolean
        FatFileSystem.FormatFloppy(Img(Hima), DiscUtils.FloppyDiskType.HighDensity, "")
        Return True
    End Function

    ' Kept until the image has content, then written to the boot sector.
    Sub SetLabel(Hima As IntPtr, Label As String)
        With Img(Hima)
            .Label = Label
            If .Length = 0 Then Exit Sub
            .Position = 43
            .Write(Text.Encoding.ASCII.GetBytes(Label.PadRight(11)), 0, 11)
        End With
    End Sub

    Function InjectFile(Hima As IntPtr, Source As String, Attrib As Integer, Flag As Boolean, Name As String) As Boolean
        If Not File.Exists(Source) Then Return False
        Using Fat As New FatFileSystem(Img(Hima)), Target = Fat.OpenFile(Name, FileMode.Create), Input = File.OpenRead(Source)
            Input.CopyTo(Target)
        End Using
        Return True
    End Function

    Function GetNbEntryCurDir(Hima As IntPtr) As Integer
        If Img(Hima).Length = 0 Then Return 0
        Return New FatFileSystem(Img(Hima)).Root.GetFileSystemInfos().Count()
    End Function

    ' Raw, or a zip holding the image.
    Function ReadImaFile(Hima As IntPtr, hWnd As IntPtr, FileName As String, Flag As Boolean, Options As Integer) As Boolean
        If Not File.Exists(FileName) Then Return False
        Dim Data = File.ReadAllBytes(FileName)
        If Data(0) = AscW("P") AndAlso Data(1) = AscW("K") Then
            Call New ZipArchive(New MemoryStream(Data)).Entries(0).Open().CopyTo(Img(Hima))
        Else
            Img(Hima).Write(Data, 0, Data.Length)
        End If
        Return True
    End Function

    Function WriteImaFile(Hima As IntPtr, hWnd As IntPtr, FileName As String, Overwrite As Boolean, Compress As Boolean, Level As Integer, Options As Integer, NameInZip As String) As Boolean
        If Not Compress Then
            File.WriteAllBytes(FileName, Img(Hima).ToArray())
        Else
            Using Zip As New ZipArchive(File.Create(FileName), ZipArchiveMode.Create), Entry = Zip.CreateEntry(Path.GetFileName(NameInZip)).Open()
                Img(Hima).WriteTo(Entry)
            End Using
        End If
        Return True
    End Function

    Function ReadFloppyCB(Hima As IntPtr, hWnd As IntPtr, Progress As WimCB, lpUserParam As IntPtr, Drive As Integer, Options As Integer) As Boolean
        If Not File.Exists(Environ("FLOPPY_A")) Then Return False
        Dim Disk = File.ReadAllBytes(Environ("FLOPPY_A"))
        ' One cylinder at a time: 2 heads of 18 sectors of 512 bytes.
        With Img(Hima)
            For Position = 0 To Disk.Length - 1 Step 18432
                .Write(Disk, Position, Math.Min(18432, Disk.Length - Position))
                Progress(0, .Length * 100 \ Disk.Length, 0, IntPtr.Zero, lpUserParam)
            Next
            If .Label IsNot Nothing Then SetLabel(Hima, .Label)
        End With
        Return True
    End Function

    Function WriteFloppy(Hima As IntPtr, hWnd As IntPtr, Drive As Integer, A As Integer, B As Integer, C As Integer, D As Integer) As Boolean
        If Img(Hima).Length = 0 OrElse Not File.Exists(Environ("FLOPPY_A")) Then Return False
        File.WriteAllBytes(Environ("FLOPPY_A"), Img(Hima).ToArray())
        Return True
    End Function
End Module

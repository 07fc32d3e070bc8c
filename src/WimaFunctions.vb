' Moves floppy disk images between files and a floppy drive through the Wimadll native image
' library. Each routine creates a native image handle with CreateMemFatHima, fills it from a file
' or from the floppy, writes it to the other side, and then releases it with DeleteIma. While the
' floppy is being read, progress goes to WimaCallBackProc, which shows a percentage in frmMain's
' text box. FileExist guards the file-to-floppy path before any handle is created.
Option Strict Off
Option Explicit On
Module WimaFunctions
    Private Declare Function GetDesktopWindow Lib "user32" () As IntPtr

    ''' <summary>
    ''' Loads ImageFiles into a native image and writes it to the floppy.
    ''' </summary>
    Function WriteImageToFloppy(ByRef ImageFiles As String, ByRef SeeWindowsProgess As Boolean) As Object
        Dim ret As Boolean
        Dim nb As Integer
        Dim ImaPtr As IntPtr
        Dim WriteOk As Boolean
        Dim hwinParent As IntPtr
        Dim CopyFrom As Boolean
        Dim Resultat As Object = False

        ' A True flag passes a zero parent handle to WriteFloppy, and False passes the desktop
        ' window as the parent.
        If SeeWindowsProgess = True Then
            hwinParent = New IntPtr(0)
        Else
            hwinParent = GetDesktopWindow()
        End If


        If FileExist(ImageFiles) = False Then

            MsgBox("The file " + ImageFiles + " do not exist!")
            ' Returns False before any native image exists, so nothing needs deleting.
            Return Resultat
        End If
        ImaPtr = Wimadll.CreateMemFatHima
        ret = False
        WriteOk = Wimadll.ReadImaFile(ImaPtr, New System.IntPtr(0), ImageFiles, ret, 0)
        nb = Wimadll.GetNbEntryCurDir(ImaPtr)
        ' Resultat stays False when ReadImaFile fails; otherwise it takes WriteFloppy's result.
        If WriteOk Then Resultat = Wimadll.WriteFloppy(ImaPtr, hwinParent, 0, 2, 2, 2, 0)



        ' Reached whether or not the read succeeded, so the native image is released on both
        ' paths.
        Wimadll.DeleteIma(ImaPtr)
        WriteImageToFloppy = Resultat
    End Function


    ''' <summary>
    ''' Progress callback handed to ReadFloppyCB through the WimCB delegate; it always returns 0.
    ''' </summary>
    Function WimaCallBackProc(ByVal dwEvent As Integer, ByVal dwEventParam As Integer, ByVal dwWin32Err As Integer, ByVal lpParam As IntPtr, ByVal lpUserParam As IntPtr) As Integer

        WimaCallBackProc = 0
        ' Str puts a leading space before a positive number, so 40 shows as "position 40 %".
        frmMain.TextBox1.Text = "position" + Str(dwEventParam) + " %"

    End Function

    Private Function plAddressOf(ByVal lPtr As Long) As Long

        plAddressOf = lPtr

    End Function

    ''' <summary>
    ''' Returns True only when both ReadFloppyCB and WriteImaFile succeed; on any other path the
    ''' unassigned function value stays False.
    ''' </summary>
    Function ReadFloppyToFile(ByRef ImageFiles As String, ByRef ImageLabel As String, ByRef SeeWindowsProgess As Boolean) As Boolean
        Dim nb As Integer
        Dim reussi As Boolean
        Dim ImaPtr As IntPtr
        Dim WinParent As IntPtr
        Dim test As Integer
        Dim hwinParent As IntPtr
        Dim SeeProgress As Object
        reussi = False
        If SeeWindowsProgess = True Then
            SeeProgress = 0
        Else
            SeeProgress = 1
        End If
        ImaPtr = Wimadll.CreateMemFatHima


        'with a label
        If ImageLabel = "" Then
            ' ImageLabel is ByRef, so a caller's empty string is replaced by "NO LABEL".
            ImageLabel = "NO LABEL"
        End If
        Wimadll.SetLabel(ImaPtr, ImageLabel)

        Dim WimaProgressFunc As New Wimadll.WimCB(AddressOf WimaCallBackProc)


        hwinParent = New IntPtr(0)
        WinParent = New IntPtr(0)
        If Wimadll.ReadFloppyCB(ImaPtr, hwinParent, WimaProgressFunc, WinParent, 0, 1) = True Then
            nb = Wimadll.GetNbEntryCurDir(ImaPtr)
            If Wimadll.WriteImaFile(ImaPtr, New System.IntPtr(0), ImageFiles, True, True, 5, 0, ImageFiles) = True Then
                ReadFloppyToFile = True
            End If


        End If

        Wimadll.DeleteIma(ImaPtr)
    End Function

    ''' <summary>
    ''' Checks that the file exists by opening it for input on a free file number.
    ''' </summary>
    Public Function FileExist(ByRef File As String) As Boolean
        Dim FileNumber As Short

        FileNumber = FreeFile()

        FileExist = True


        ' File or path not found sets False. Any other open error still reports True.
        On Error GoTo ErrHandler

        FileOpen(FileNumber, File, OpenMode.Input)
        FileClose(FileNumber)

        On Error GoTo 0

        Exit Function

ErrHandler:
        ' Errors 53 and 76 give False; after either case, Resume Next continues with the statement
        ' after the one that failed.
        Select Case Err.Number
            Case 53, 76
                '  done because the Filesearched for
                '  didn't exist
                FileExist = False
            Case Else
                '  No special processing is done for any
                '  other errors.
        End Select
        Resume Next

    End Function

    ''' <summary>
    ''' Builds an empty 1440 image labelled BasicSdk, adds two files from drive C, and writes the
    ''' image to a file.
    ''' </summary>
    Sub test()
        Dim bool As Boolean
        Dim val As Integer
        Dim nb As Integer
        Dim file As String
        Dim ImaPtr As IntPtr
        Dim ret As Boolean
        Dim bool2 As Boolean
        file = "q:\image\testsdk\tst.ima"
        ImaPtr = Wimadll.CreateMemFatHima
        ret = Wimadll.MakeEmptyImage(ImaPtr, fddisize.FDD_1440)

        Wimadll.SetLabel(ImaPtr, "BasicSdk")

        'copy file boot.ini
        nb = Wimadll.GetNbEntryCurDir(ImaPtr)

        ret = Wimadll.InjectFile(ImaPtr, "c:\boot.ini", val, bool, "boot.ini")
        ret = Wimadll.InjectFile(ImaPtr, "c:\command.com", val, bool, "COMMAND.COM")

        file = "q:\image\testsdk\tst3.imz"
        bool2 = Wimadll.WriteImaFile(ImaPtr, New System.IntPtr(0), file, True, True, 5, 0, "tst2.ima")

        Wimadll.DeleteIma(ImaPtr)


    End Sub

End Module

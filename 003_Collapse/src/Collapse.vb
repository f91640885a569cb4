Imports System.IO
Imports Scripting

Module Collapse
    ''' <summary>
    ''' Set to True only by the error handler in Main; nothing in the code shown resets it.
    ''' </summary>
    Public ErrorEncountered As Boolean
    ''' <summary>
    ''' Set by ValidateLicenseFile: it is cleared on the path that passes every check, then set only
    ''' when the serial field reads "TARP Pro Version".
    ''' </summary>
    Public TarpPro As Boolean = False

    ''' <summary>
    ''' AppPath holds the command line with quotes removed. ValidateLicenseFile matches it against
    ''' drive letters and this computer's UNC prefix, so Main must assign it before validating.
    ''' HomePath is the first folder searched for TARP.lic.
    ''' </summary>
    Private AppPath, HomePath As String

''' <summary>
''' Finds the home folder and requires a valid license. It then backs up the named input file and
''' rewrites that file from the backup. Lines between Begin/End expansion markers are routed back
''' into the included files they came from, and the original include directive is put back in the
''' parent file.
''' </summary>
Sub Main()

    Dim FSO As New Scripting.FileSystemObject
    Dim FileName As String

    On Error GoTo Err_Main

    AppPath = FSO.GetParentFolderName(Environment.CommandLine.Replace("""", ""))
    AppPath = Environment.CommandLine.Replace("""", "")

    ' A TARP_HOME value is used only if that folder exists. A trailing backslash is removed so
    ' that "\TARP.lic" can be appended later.
    If Environment.GetEnvironmentVariable("TARP_HOME") <> Nothing Then
        HomePath = Environment.GetEnvironmentVariable("TARP_HOME")
        If FSO.FolderExists(HomePath) Then
            If HomePath Like "*\" Then HomePath = HomePath.Substring(0, HomePath.Length - 1)
        Else
            HomePath = FSO.GetParentFolderName(Environment.CommandLine.Replace("""", ""))
        End If
    Else
        ' Without TARP_HOME, the folder is cut from the command line at the program name, with or
        ' without ".EXE". Example: for "C:\Tools\Collapse.exe in.dat", the index of "COLLAPSE.EXE"
        ' is 9. Taking 9 + 12 = 21 characters gives "C:\Tools\Collapse.exe", whose parent is
        ' C:\Tools.
        If AppPath.ToUpper.IndexOf("COLLAPSE.EXE") = -1 Then  'Case of just a /? line or some other machine error....
            ' A command line made of only the bare program name holds no folder, so the current
            ' directory is used instead.
            If AppPath.ToUpper = "COLLAPSE" Then  'Case of just a /? line or some other machine error....
                HomePath = CurDir()
                If HomePath.Substring(HomePath.Length - 1) = "\" Then
                    HomePath = HomePath.Substring(0, HomePath.Length - 1)
                End If
            Else
                HomePath = FSO.GetParentFolderName(AppPath.Substring(0, AppPath.ToUpper.IndexOf("COLLAPSE") + 8).Trim)
            End If
        Else            'Case of just a /? line or some other machine error....
            If AppPath.ToUpper = "COLLAPSE.EXE" Then  'Case of just a /? line or some other machine error....
                HomePath = CurDir()
                If HomePath.Substring(HomePath.Length - 1) = "\" Then
                    HomePath = HomePath.Substring(0, HomePath.Length - 1)
                End If
            Else
                HomePath = FSO.GetParentFolderName(AppPath.Substring(0, AppPath.ToUpper.IndexOf("COLLAPSE.EXE") + 12).Trim)
            End If
        End If
    End If

    Dim Line As String
    Dim IncludeFile, BackupFile, Card, InputFile As String
    Dim y As Long
    Dim Reader() As StreamReader
    Dim Writer() As StreamWriter
    Dim ReadIndex, WriteIndex As Byte
    Dim Licensed As Boolean

    ' The license is looked for in the home folder first and then in the current directory. If
    ' neither has TARP.lic, the program ends with a message.
    If FSO.FileExists(HomePath & "\TARP.lic") Then
        Licensed = ValidateLicenseFile(HomePath & "\TARP.lic", False)
    Else
        If FSO.FileExists(Environment.CurrentDirectory & "\TARP.lic") Then
            Licensed = ValidateLicenseFile(Environment.CurrentDirectory & "\TARP.lic", False)
        Else
            Licensed = False
        End If
    End If

    If Not Licensed Then
        Console.WriteLine("This function is only avaiable for licensed installations of TARP")
        Console.WriteLine("Please contact Contoso Engineering at support@contoso.example for a license file")
        End
    End If

    ' Command() returns only the arguments. They are upper-cased so the help switches below
    ' compare without regard to case, and the path is used in that upper-cased form.
    FileName = Command().Trim.ToUpper
    FileName = FileName.Replace("""", "")

    If FileName.Trim = "" Then
        Console.WriteLine("COLLAPSE.EXE")
        Console.WriteLine("-------------------------------------------------")
        Console.WriteLine("No Input File or Format Specified")
        Console.WriteLine("Usage: Collapse.exe filename")
        Console.WriteLine("Where: filename = Valid Input file including path")
        Console.WriteLine("-------------------------------------------------")
        Exit Sub
    End If

    ' Any one of these six switches prints usage and exits before any file is touched.
    If FileName.Trim() = "/?" Or FileName.Trim = "-?" Or FileName.Trim = "/H" Or FileName.Trim = "-H" Or FileName.Trim = "/HELP" Or FileName.Trim = "-HELP" Then
        Console.WriteLine("COLLAPSE.EXE")
        Console.WriteLine("-------------------------------------------------")
        Console.WriteLine("Usage: Collapse.exe filename")
        Console.WriteLine("Where: filename = Valid Input file including path")
        Console.WriteLine("-------------------------------------------------")
        Exit Sub
    End If

    On Error GoTo Err_Main
    Card = ""

    InputFile = FileName.Replace("""", "").Trim
    If Not FSO.FileExists(InputFile) Then
        Console.WriteLine("COLLAPSE.EXE")
        Console.WriteLine("-------------------------------------------------")
        Console.WriteLine("Input File not found: " & InputFile)
        Console.WriteLine("Usage: Collapse.exe filename")
        Console.WriteLine("Where: filename = Valid Input file including path")
        Console.WriteLine("-------------------------------------------------")
        Exit Sub
    End If

    ' The backup sits beside the input and is named by the base name plus ".orig.bak", so
    ' C:\RUN\MODEL.INP becomes C:\RUN\MODEL.orig.bak. An existing backup is overwritten.
    If FSO.GetParentFolderName(InputFile) = "" Then
        BackupFile = FSO.GetBaseName(InputFile) & ".orig.bak"
    Else
        BackupFile = FSO.GetParentFolderName(InputFile) & "\" & FSO.GetBaseName(FileName) & ".orig.bak"
    End If
    FSO.CopyFile(FileName, BackupFile, True)
    ChDir(FSO.GetParentFolderName(BackupFile))

    ' The arrays act as stacks of 11 slots. WriteIndex is the current include nesting depth and
    ' WriteIndex 0 is the main file. ReadIndex is never changed below, so every read comes from
    ' the backup in slot 0.
    ReDim Reader(10)
    ReDim Writer(10)
    ReadIndex = 0
    WriteIndex = 0

    ' Reading the backup while writing over the original rebuilds the input from scratch. The
    ' error handler relies on the backup to put it back.
    Reader(ReadIndex) = New StreamReader(BackupFile)
    Writer(WriteIndex) = New StreamWriter(InputFile)

    Do
        Line = Reader(ReadIndex).ReadLine
        ' The first marker line seen decides the dialect. Once Card is set, it is not checked
        ' again. In these patterns, [*] matches a literal asterisk.
        If Card = "" And Not IsNothing(Line) Then
            If (Line.Trim Like "C [*][*][*]TARP[*][*][*] $ADD*") Or (Line.Trim Like "C [*][*][*]TARP[*][*][*] $INCLUDE*") Then
                Card = "SINDA/G"
            ElseIf (Line.Trim Like "C [*][*][*]TARP[*][*][*] INCLUDE*") Or (Line.Trim Like "C [*][*][*]TARP[*][*][*] INSERT*") Then
                Card = "SINDA85"
            End If
        End If
        If IsNothing(Line) Then
            ' Reaching end of file at depth 0 means the whole backup has been processed.
            If ReadIndex = 0 Then Exit Do
        Else
            ' An End marker closes the include file being written and returns output to its
            ' parent. The marker itself is not copied anywhere.
            If Line = "C ***TARP*** | End Included File Expansion... | Do Not Remove This Line" Then
                Writer(WriteIndex).Close()
                WriteIndex -= 1
            ElseIf Line = "C ***TARP*** | Begin Included File Expansion... | Do Not Remove This Line" Then
                ' After a Begin marker, two lines are skipped and the third holds the original
                ' directive behind the 12-character "C ***TARP***" prefix. Example: "C ***TARP***
                ' $INCLUDE sub.inp" becomes "$INCLUDE sub.inp".
                Line = Reader(ReadIndex).ReadLine
                Line = Reader(ReadIndex).ReadLine
                Line = Reader(ReadIndex).ReadLine
                Line = Line.Substring(12).Trim
                ' Each branch removes its keyword by that keyword's length. For example,
                ' Substring(8) of "$INCLUDE sub.inp", trimmed, leaves "sub.inp".
                If Line.ToUpper.Trim Like "$ADD*" Then
                    IncludeFile = Line.Substring(4).Trim
                ElseIf Line.ToUpper.Trim Like "$INCLUDE*" Then
                    IncludeFile = Line.Substring(8).Trim
                ElseIf Line.ToUpper.Trim Like "INCLUDE*" Then
                    IncludeFile = Line.Substring(7).Trim
                ElseIf Line.ToUpper.Trim Like "INSERT*" Then
                    IncludeFile = Line.Substring(6).Trim
                End If
                Console.WriteLine("Collapsing Included file " & IncludeFile & "...")
                ' The directive goes into the parent file, so the collapsed parent again refers to
                ' the include file instead of holding its expanded text.
                Writer(WriteIndex).WriteLine(Line)
                WriteIndex += 1
                ' Paths that start with a drive letter or a slash are used as they are. Any other
                ' path is taken relative to the input's folder, so "sub.inp" becomes
                ' C:\RUN\sub.inp.
                If IncludeFile Like "[A-Za-z]:[\/]*" Or IncludeFile Like "[\/]*" Then
                Else
                    IncludeFile = FSO.GetParentFolderName(InputFile) & "\" & IncludeFile
                End If
                ' The include file is recreated from the expanded lines that follow, replacing its
                ' previous contents.
                Writer(WriteIndex) = New StreamWriter(IncludeFile)
            Else
                ' A line shorter than 12 characters cannot carry the marker prefix, and
                ' Substring(0, 12) would throw on it, so such lines are copied directly.
                If Line.Length < 12 Then
                    Writer(WriteIndex).WriteLine(Line)
                Else
                    ' Any other line that starts with the TARP marker prefix is an annotation from
                    ' the expansion and is dropped.
                    If Line.Substring(0, 12) = "C ***TARP***" Then

                    Else
                        Writer(WriteIndex).WriteLine(Line)
                    End If
                End If
            End If
        End If
    Loop

    ' After a well-formed file, every Begin has been matched by an End, so both indexes are back
    ' to 0.
    If ReadIndex <> 0 Then
        MsgBox("Stream Input Index is not Zero at end of all files")
        Stop
    End If
    If WriteIndex <> 0 Then
        MsgBox("Stream Output Index is not Zero at end of all files")
        Stop
    End If
    ' Only slot 0 is still open here: the backup reader and the rewritten input.
    Reader(0).Close()
    Writer(0).Close()
    Exit Sub

' All open streams are closed so the files are released. The backup is then copied over the input
' to restore it.
Err_Main:
    ErrorEncountered = True
    Console.WriteLine("Error encountered...Restoring original files")
    ' Before the arrays are sized the input has not been opened for writing: nothing to restore.
    If Not IsNothing(Reader) Then
        For y = 0 To Reader.GetUpperBound(0)
            If Not IsNothing(Reader(y)) Then Reader(y).Close()
        Next
        For y = 0 To Writer.GetUpperBound(0)
            If Not IsNothing(Writer(y)) Then Writer(y).Close()
        Next
        FSO.CopyFile(BackupFile, InputFile, True)
    End If
    Exit Sub
    Resume
End Sub

''' <summary>
''' License fields are read line by line with ReadBinaryLine and passed through DecryptStr. The
''' result is True only after the field checks, type check and date parsing pass. Machine-name,
''' expiry and install-location rules then decide the final value, with message boxes explaining
''' each failure.
''' </summary>
Public Function ValidateLicenseFile(ByVal LicenseFile As String, Optional ByVal PrintInfo As Boolean = False) As Boolean
    Dim Line, CompanyName, EndDate As String
    Dim LicFileID As Long
    Dim MatchCounter As Long
    Dim FSO As New Scripting.FileSystemObject
    Dim LicType_Local As String
    Dim LicUpperBound As Byte
    Dim TempStringArray() As String
    Dim Drives As Drives
    Dim Drive As Drive
    Dim DateEnd_Local As Date
    Dim Version_TARP As String
    Dim Serial_Num As String

    Const DefaultString As String = "LICENSE_KEY_V1"

    On Error GoTo Err_Handler_Validate_License_File
    If Not FSO.FileExists(LicenseFile) Then
        MsgBox("License file not found...Opening in Demo Mode.", MsgBoxStyle.OkOnly)
        ValidateLicenseFile = False
        Exit Function
    End If

    LicFileID = FreeFile()
    FileOpen(LicFileID, LicenseFile, OpenMode.Binary)
    Line = ReadBinaryLine(LicFileID)
    ' A first line that decrypts to "TARP v2.x" marks the five-field layout. Any other first line
    ' is treated as the company field of the four-field layout.
    Version_TARP = DecryptStr(Line, DefaultString)

    If Version_TARP = "TARP v2.x" Then
        LicUpperBound = 5
        ' In the five-field layout the header is consumed here, so field 1 comes from the next
        ' line. In the four-field layout the line already read is field 1.
        Line = ReadBinaryLine(LicFileID)
    Else
        Version_TARP = "TARP v1.x"
        LicUpperBound = 4
        Serial_Num = ""
    End If

    For MatchCounter = 1 To LicUpperBound

        If MatchCounter <> 1 Then Line = ReadBinaryLine(LicFileID)

        ' If the file ends before the last field, validation fails at once.
        If MatchCounter < LicUpperBound And EOF(LicFileID) Then
            MsgBox("Premature end of License file reached...Please contact Technical Supoprt at support@contoso.example", MsgBoxStyle.OkOnly)
            ValidateLicenseFile = False
            Exit Function
        End If

        Select Case MatchCounter
            Case 1 'Company Name
                If Version_TARP = "TARP v1.x" Then CompanyName = DecryptStr(Line, DefaultString)
                ' GENERAL and GOVERNMENT are kept as plain values. Any other company field is
                ' decrypted again with the second key.
                If Version_TARP = "TARP v2.x" And DecryptStr(Line, DefaultString) = "GENERAL" Then
                    CompanyName = "GENERAL"
                ElseIf Version_TARP = "TARP v2.x" And DecryptStr(Line, DefaultString) = "GOVERNMENT" Then
                    CompanyName = "GOVERNMENT"
                ElseIf Version_TARP = "TARP v2.x" Then
                    CompanyName = DecryptStr(Line, "LICENSE_KEY_V2")
                End If

            Case 2 'EndDate
                If Version_TARP = "TARP v1.x" Then EndDate = DecryptStr(Line, DefaultString)
                If Version_TARP = "TARP v2.x" Then EndDate = DecryptStr(Line, "LICENSE_KEY_V2")

            Case 3 'License Version
                ' The key for the license type is built from the upper-cased company name, plus
                ' the end date in the five-field layout. Fields 1 and 2 must therefore be decoded
                ' first, which the loop order guarantees.
                If Version_TARP = "TARP v1.x" Then LicType_Local = DecryptStr(Line, UCase(CompanyName))
                If Version_TARP = "TARP v2.x" Then LicType_Local = DecryptStr(Line, UCase(CompanyName) & EndDate)

            Case 4 'Serial Num
                If Version_TARP = "TARP v1.x" Then Line = DecryptStr(Line, DefaultString)
                If Version_TARP = "TARP v2.x" Then Serial_Num = DecryptStr(Line, "LICENSE_KEY_V2")
            Case 5 'TARP Flavor
                If Version_TARP = "TARP v2.x" Then Line = DecryptStr(Line, "LICENSE_KEY_V2")
            Case Else
        End Select
    Next
    FileClose(LicFileID)

    ' These checks catch fields that were never assigned, for example a company line in the
    ' five-field layout that matched no branch.
    If IsNothing(CompanyName) Then
        MsgBox("Computer name could not be read from license file")
        ValidateLicenseFile = False
        Exit Function
    End If

    If IsNothing(EndDate) Then
        MsgBox("End Date could not be read from license file")
        ValidateLicenseFile = False
        Exit Function
    End If

    If IsNothing(LicType_Local) Then
        MsgBox("License Version could not be read from license file")
        ValidateLicenseFile = False
        Exit Function
    End If

    ' Only the two known license types are accepted.
    If LicType_Local <> "Stand-Alone Version" And LicType_Local <> "Network Version" Then
        MsgBox("License Version could not be read from license file")
        ValidateLicenseFile = False
        Exit Function
    End If

    ' From here on, each failed check clears the result but the later checks still run.
    ValidateLicenseFile = True 'Start as True, Make False on error messages

    ' A "-DATE" suffix is removed: "12/31/05-DATE" gives InStr 9, and Mid keeps the first 8
    ' characters, "12/31/05".
    If EndDate.ToString Like "*[-]DATE" Then
        EndDate = Mid(EndDate, 1, InStr(1, EndDate, "-DATE", CompareMethod.Text) - 1)
    End If

    ' The end date must be month/day/year, which Split turns into exactly three parts.
    TempStringArray = Split(EndDate, "/", , CompareMethod.Binary)

    If TempStringArray.GetUpperBound(0) <> 2 Then
        MsgBox("End Date could not be read from license file")
        ValidateLicenseFile = False
        Exit Function
    End If

    ' DateEnd_Local starts at year 1, January 1. Adding 1999 + yy years gives year 2000 + yy. The
    ' month and day add value − 1 each, so month 3 adds two months and day 15 adds 14 days.
    DateEnd_Local = DateEnd_Local.AddYears(1999 + CInt(TempStringArray(2)))
    DateEnd_Local = DateEnd_Local.AddMonths(CInt(TempStringArray(0)) - 1)
    DateEnd_Local = DateEnd_Local.AddDays(CInt(TempStringArray(1)) - 1)

    ' A stand-alone license names a computer, which must match COMPUTERNAME regardless of case.
    If LicType_Local = "Stand-Alone Version" And UCase(CompanyName) <> UCase(Environ("COMPUTERNAME")) Then
        MsgBox("Computer name does not match current machine." & vbCrLf _
    & "Please contact Technical Support at support@contoso.example" & vbCrLf _
    & "Opening TARP in Demo Mode")
        ValidateLicenseFile = False
    End If

    ' The license stays valid inside the last 28 days, but the user is warned.
    If Date.Now > DateEnd_Local Then
        MsgBox("License has expired.  Please contact Contoso Engineering at support@contoso.example" & vbCrLf _
        & "Opening TARP in Demo Mode")
        ValidateLicenseFile = False
    Else
        If DateDiff("d", Date.Now, DateEnd_Local) <= 28 Then
            MsgBox("Within last 4 weeks of valid license." & vbCrLf _
        & "Please contact Technical Support at support@contoso.example")
        End If
    End If

    ' For stand-alone licenses the result is reset to False. It becomes True only if AppPath is on
    ' a fixed drive, on a mapped drive shared from this computer, or on a UNC path to this
    ' computer.
    If LicType_Local = "Stand-Alone Version" Then
        ValidateLicenseFile = False
        Drives = FSO.Drives
        For Each Drive In Drives
            If Drive.DriveType = DriveTypeConst.Remote Then  'Remote Drive
                If AppPath Like Drive.DriveLetter & ":*" Then
                    If UCase(Drive.ShareName) Like "\\" & UCase(Environ("COMPUTERNAME")) & "*" Then ValidateLicenseFile = True
                    'Continue loop...Don't exit until all drives checked
                End If
            ElseIf Drive.DriveType = DriveTypeConst.Fixed Then  'Fixed Drive
                If AppPath Like Drive.DriveLetter & ":*" Then
                    ValidateLicenseFile = True
                End If
            ElseIf Drive.DriveType = DriveTypeConst.Removable Or Drive.DriveType = DriveTypeConst.CDRom Then  'CDROM/floppy
                'This is not a valid drive type
            Else    'Don't support other drives...DriveType variable should not be anything else...Network Folder...etc...
            End If
        Next

        If UCase(AppPath) Like "\\" & UCase(Environ("COMPUTERNAME")) & "*" Then ValidateLicenseFile = True
        If Not ValidateLicenseFile Then
            MsgBox("The application path is not resident on this computer." & vbCrLf & "TARP must be installed on a local machine.")
            Exit Function
        End If
    End If

    ' Only the five-field layout assigns Serial_Num, so TarpPro can become True only for that
    ' layout.
    TarpPro = False
    If Serial_Num = "TARP Pro Version" Then TarpPro = True

    If PrintInfo Then MsgBox("App Path: " & AppPath & vbCrLf _
    & "Computer: " & CompanyName & vbCrLf & "License : " & LicType_Local & vbCrLf _
    & "Version : " & IIf(TarpPro, "TARP Pro", "TARP") & vbCrLf _
    & "End Date: " & EndDate)

    Exit Function

' Any runtime error while reading or parsing closes the license file and fails validation.
Err_Handler_Validate_License_File:
    MsgBox("Error in validate_license_file." & vbCrLf _
    & "Please contact Contoso Engineering at support@contoso.example")
    FileClose(LicFileID)
    ValidateLicenseFile = False
    Exit Function

Stop
    Resume
    Exit Function

End Function

''' <summary>
''' Reads one byte at a time from a file opened in Binary mode and builds a string with Chr. It
''' returns the text before CRLF with the CRLF removed, or at end of file whatever was gathered,
''' without a terminator.
''' </summary>
Public Function ReadBinaryLine(ByVal FileSpec As Integer) As String

    Dim TempStr As String = "", LineChar As Byte

    Do
        FileGet(FileSpec, LineChar)
        TempStr = TempStr + Chr(LineChar)
        ' The pattern "*" + vbCrLf is true once the collected text ends with CR followed by LF.
        If TempStr Like "*" + vbCrLf Then
            ReadBinaryLine = Mid(TempStr, 1, Len(TempStr) - 2)
            Exit Function
        End If

        If EOF(FileSpec) Then
            ReadBinaryLine = TempStr
            Exit Function
        End If
    Loop
End Function

End Module

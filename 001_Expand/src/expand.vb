' Expands include directives in an input deck in place. After a license check, it copies the named
' file to a ".orig.bak" backup, then reads the backup and rewrites the original path, replacing
' each include line with the referenced file's contents between comment marker lines. Nested
' includes use a stack of readers indexed by StreamInIndex, all writing through the single writer
' in slot 0. ValidateLicenseFile reads the license file through ReadBinaryLine, decodes its fields
' with DecryptStr and checks them, and it reads the shared AppPath, so Main must set AppPath
' first. On any error during expansion, the backup is copied back over the input.
Imports System.IO
Imports Scripting

Module Expand

    ''' <summary>
    ''' After Main runs, holds the whole unquoted command line: the program path followed by its
    ''' arguments. ValidateLicenseFile matches its start against drive letters and this machine's
    ''' UNC prefix.
    ''' </summary>
    Dim AppPath As String
    ''' <summary>
    ''' Written twice: inside ValidateLicenseFile from the license-type line, then by Main from that
    ''' function's return value. Main ends the process while it is False.
    ''' </summary>
    Public TarpPro As Boolean = False
    ''' <summary>
    ''' Folder searched first for the license file; a trailing backslash is removed so that
    ''' appending "\TARP.lic" gives a single separator.
    ''' </summary>
    Dim HomePath As String
    ''' <summary>
    ''' Set in Main's error handler; no code in this module reads it.
    ''' </summary>
    Public ErrorEncountered As Boolean

    Public Sub Main()
        Dim fs As New Scripting.FileSystemObject

        ' From here on, any run-time error jumps to PROC_ERR.
        On Error GoTo PROC_ERR

        AppPath = fs.GetParentFolderName(Environment.CommandLine.Replace(Chr(34), ""))
        ' The branches below search this text for the executable name so the arguments can be cut
        ' off before the folder is taken.
        AppPath = Environment.CommandLine.Replace(Chr(34), "")

        'First check system variable TARP_HOME
        If (Environment.GetEnvironmentVariable("TARP_HOME")) <> Nothing Then
            ' The environment variable wins when set. If it names an existing folder, it is used
            ' without its trailing backslash; otherwise the parent folder of the command line is
            ' used instead.
            HomePath = Environment.GetEnvironmentVariable("TARP_HOME")
            If fs.FolderExists(HomePath) Then
                If HomePath Like "*\" Then HomePath = HomePath.Substring(0, HomePath.Length - 1)
            Else
                HomePath = fs.GetParentFolderName(Environment.CommandLine.Replace(Chr(34), ""))
            End If
            'Else Check commandline
        Else
            ' The search is on an upper-cased copy, so it ignores case. Because the copy has the
            ' same length as the original, positions found in it are valid in the original too.
            If AppPath.ToUpper.IndexOf("EXPAND.EXE") = -1 Then
                ' A command line that is exactly the bare name, with no path and no arguments,
                ' means the program was started from the current directory.
                If AppPath.ToUpper = "EXPAND" Then
                    HomePath = CurDir()
                    If HomePath.Substring(HomePath.Length - 1) = "\" Then
                        HomePath = HomePath.Substring(0, HomePath.Length - 2)
                    End If
                Else
                    ' Cuts just after the six-character name and takes the parent folder:
                    ' "C:\Tools\expand deck.inp" has the name at index 9, giving "C:\Tools\expand"
                    ' and then "C:\Tools".
                    HomePath = fs.GetParentFolderName(AppPath.Substring(0, AppPath.ToUpper.IndexOf("EXPAND") + 6).Trim)
                End If
            Else
                If AppPath.ToUpper = "EXPAND.EXE" Then
                    HomePath = CurDir()
                    If HomePath.Substring(HomePath.Length - 1) = "\" Then
                        HomePath = HomePath.Substring(0, HomePath.Length - 2)
                    End If
                Else
                    ' Same cut with the ten-character name: "C:\Tools\EXPAND.EXE deck.inp" has the
                    ' name at 9, so the first 19 characters "C:\Tools\EXPAND.EXE" give "C:\Tools".
                    HomePath = fs.GetParentFolderName(AppPath.Substring(0, AppPath.ToUpper.IndexOf("EXPAND.EXE") + 10).Trim)
                End If

            End If
        End If

        Dim i As Int64
        Dim LineRead As String
        Dim BackupFile As String
        Dim nextFilename As String
        Dim ExpandingFile As String
        Dim Card As String

        ' The license file is looked for in the home folder, then in the current directory; if
        ' neither has one, the run is unlicensed.
        If (fs.FileExists(HomePath & "\TARP.lic")) Then
            ' This assignment replaces whatever ValidateLicenseFile set in TarpPro with the
            ' function's return value, so Main continues whenever validation returns True.
            TarpPro = ValidateLicenseFile(HomePath + "\TARP.lic")
        Else
            If fs.FileExists(System.Environment.CurrentDirectory + "\TARP.lic") Then
                TarpPro = ValidateLicenseFile(System.Environment.CurrentDirectory + "\TARP.lic")
            Else
                TarpPro = False
            End If
        End If

        ' End stops the whole process at once, before any file is touched.
        If TarpPro = False Then
            Console.WriteLine("This function is only avaiable for licensed installations of TARP")
            Console.WriteLine("Please contact Heat Flow Software at support@heatflow.example for a license file")
            End
        End If

        'read parameter from commandline
        Dim FileName As String = Command.Trim.ToUpper
        ' The argument is upper-cased, so the help switches below are compared in upper case and
        ' "/h" matches "/H".
        FileName = FileName.Replace(Chr(34), "")

        If FileName.Trim = "" Then
            Console.WriteLine("EXPAND.EXE")
            Console.WriteLine("-------------------------------------------------")
            Console.WriteLine("No Input File or Format Specified")
            Console.WriteLine("Usage: Expand.exe filename")
            Console.WriteLine("Where: filename = Valid Input file including path")
            Console.WriteLine("-------------------------------------------------")
            Exit Sub
        End If

        ' Six spellings of the help switch print usage and exit without touching any file.
        If FileName.Trim = "/?" Or FileName.Trim = "-?" Or FileName.Trim = "/H" Or _
         FileName.Trim = "-H" Or FileName.Trim = "/HELP" Or FileName.Trim = "-HELP" Then
            Console.WriteLine("EXPAND.EXE")
            Console.WriteLine("-------------------------------------------------")
            Console.WriteLine("Usage: Expand.exe filename")
            Console.WriteLine("Where: filename = Valid Input file including path")
            Console.WriteLine("-------------------------------------------------")
            Exit Sub
        End If

        ' Re-arms the same handler set at the top of Main.
        On Error GoTo PROC_ERR

        ' Card stays empty until the first include directive is seen. After that it is never
        ' changed, so the first directive fixes which argument syntax is parsed for the rest of
        ' the run.
        Card = ""

        'Copy SourceFile
        Dim InputFile As String = FileName.Replace(Chr(34), "").Trim
        If Not fs.FileExists(InputFile) Then
            Console.WriteLine("EXPAND.EXE")
            Console.WriteLine("-------------------------------------------------")
            Console.WriteLine("Input File not found: " + InputFile)
            Console.WriteLine("Usage: Expand.exe filename")
            Console.WriteLine("Where: filename = Valid Input file including path")
            Console.WriteLine("-------------------------------------------------")
            Exit Sub
        End If
        ' The backup sits beside the input as base name plus ".orig.bak": "C:\RUN\DECK.INP" gives
        ' "C:\RUN\DECK.orig.bak". A bare file name gives a backup in the current directory.
        If fs.GetParentFolderName(InputFile) = "" Then
            BackupFile = fs.GetBaseName(InputFile) + ".orig.bak"
        Else
            BackupFile = fs.GetParentFolderName(InputFile) + "\" + fs.GetBaseName(FileName) + ".orig.bak"
        End If
        ' Overwrites any earlier backup. From here on the original text is kept only in the
        ' backup, because the input path is rewritten next.
        fs.CopyFile(FileName, BackupFile, True)
        ' Eleven slots, 0 to 10: slot 0 is the main file, leaving room for ten nested includes. A
        ' deeper include indexes past the array, raises an error and reaches the restore handler.
        Dim InputStreams(10) As StreamReader
        Dim OutputStreams(10) As StreamWriter
        Dim StreamInIndex As Byte
        Dim StreamOutIndex As Byte
        StreamInIndex = 0
        StreamOutIndex = 0

        'create input file and copy lines to output file
        InputStreams(StreamInIndex) = New StreamReader(BackupFile)
        ' Opening a StreamWriter on the path replaces the input file's contents, so all output
        ' goes to the original name while input comes from the backup.
        OutputStreams(StreamOutIndex) = New StreamWriter(InputFile)

        'Read intput stream until Nothing encountered
        'writing contents of input stream to output stream
        While True
            ' Reads from whichever reader is on top of the stack.
            LineRead = InputStreams(StreamInIndex).ReadLine()

            ' Nothing means the top reader is exhausted. For slot 0 the run is done. For a nested
            ' file, an end marker is written and the reader is closed and popped, and the rest of
            ' this pass skips the Nothing line.
            If IsNothing(LineRead) Then
                If StreamInIndex = 0 Then
                    'Meaning original input file is finished
                    Exit While
                End If

                OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")
                OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** +--------------------------------+ Do Not Remove This Line")
                OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** | End Included File Expansion... | Do Not Remove This Line")
                OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** +--------------------------------+ Do Not Remove This Line")
                OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")


                InputStreams(StreamInIndex).Close()
                StreamInIndex = StreamInIndex - 1

            Else
                'Remove next line continuation character
                LineRead = LineRead.Replace(vbTab, "       ")
                ' Tabs become seven spaces first. A line whose trimmed text ends in a backslash is
                ' joined with the next line from the same reader, minus the backslash, so "A = 1
                ' +\" and " 2" give "A = 1 + 2". This repeats while the joined text still ends in
                ' a backslash.
                While LineRead.Trim Like "*\"
                    LineRead = LineRead.TrimEnd
                    'read one line from streamio(streamin)
                    If Not IsNothing(LineRead) Then
                        LineRead = LineRead.Substring(0, Len(LineRead) - 1) + InputStreams(StreamInIndex).ReadLine()
                    Else
                        MsgBox("Error in Expand.Main.  Unable to process line " + vbCrLf + LineRead)
                        Stop
                    End If
                End While
            End If

            'if card number not set yet
            'check to see if $ADD or $INCLUDE is encountered
            If Card = "" And Not IsNothing(LineRead) Then
                ' Dollar directives select one syntax and keyword directives the other. This
                ' decides how the arguments after the file name are split further down.
                If LineRead.Trim Like "$ADD*" Or LineRead.Trim Like "$INCLUDE*" Then
                    Card = "SINDA/G"
                    'check for include or insert at start of line
                ElseIf (LineRead.Trim Like "INCLUDE*") Or _
                    (LineRead.Trim Like "INSERT*") Then
                    Card = "SINDA85"
                Else
                    'do nothing
                End If
            End If

            ' Lines that are not include directives fall through to the copy at the end of the
            ' loop body.
            If IsNothing(LineRead) Then
                'do nothing
            Else
                'check for INCLUDE or INSERT at start of line
                'OR
                'check $ADD or $INCLUDE is encountered
                If LineRead.ToUpper.Trim Like "INCLUDE*" Or _
                  LineRead.ToUpper.Trim Like "INSERT*" Or _
                  LineRead.ToUpper.Trim Like "$ADD*" Or _
                  LineRead.ToUpper.Trim Like "$INCLUDE*" Then

                    'if next code begins in column 1 with $ then
                    'this code is an include file
                    If LineRead.IndexOf("$", 1) <> -1 Then
                        ' When a second "$" follows column 0, the line is kept from its first
                        ' character up to that "$". "$INCLUDE file.inp $ note" becomes "$INCLUDE
                        ' file.inp ".
                        LineRead = LineRead.Substring(0, LineRead.IndexOf("$", 1))
                    End If

                    'ADD and INCLUDE statements
                    LineRead = LineRead.Trim
                    'extract filename
                    ExpandingFile = LineRead.Substring(LineRead.IndexOf(" ") + 1).Trim
                    If ExpandingFile Like "[.]\" Or _
                       ExpandingFile Like "[.]/" Then
                        ExpandingFile = fs.GetParentFolderName(BackupFile) + ExpandingFile.Substring(1)
                    Else
                        'do nothing

                    End If


                    ExpandingFile.Replace("/", "\")

                    Dim StartNumber As Int64
                    Dim ErrorCode As Int64
                    StartNumber = 0
                    ErrorCode = 0

                    'For SINDA85
                    If Card = "SINDA85" And Not (ExpandingFile.LastIndexOf(",") = -1) Then
                        ' Keyword syntax: the text after the last comma is a numeric tail.
                        ' "INCLUDE deck2.inp, 5" gives file "deck2.inp", start 1 and code 5, and
                        ' "INCLUDE deck2.inp, 10:20" gives start 10 and code 20.
                        Dim T As String = ExpandingFile.Substring(ExpandingFile.LastIndexOf(",") + 1).Trim
                        'Check for old style include file with start number and error code
                        'or new syle with start number and end number
                        ExpandingFile = ExpandingFile.Substring(0, ExpandingFile.LastIndexOf(","))
                        ' A tail without a colon that is not numeric is taken as part of the file
                        ' name, so "INCLUDE a,b" keeps the file name "a,b".
                        If T.IndexOf(":") = -1 Then
                            StartNumber = 1
                            If IsNumeric(T) Then
                                ErrorCode = T
                            Else
                                'Must be a string ending
                                ExpandingFile = ExpandingFile + "," + T
                            End If
                        Else
                            Dim NumberText As String
                            'should be new syle with start number and end number
                            NumberText = T.Substring(0, T.LastIndexOf(":")).Trim
                            If IsNumeric(NumberText) Then
                                StartNumber = NumberText
                            Else
                                MsgBox("Unable to parse Include string " + vbCrLf + LineRead)
                            End If

                            NumberText = T.Substring(T.LastIndexOf(":") + 1).Trim
                            If IsNumeric(NumberText) Then
                                ErrorCode = NumberText
                            Else
                                MsgBox("Unable to parse Include string " + vbCrLf + LineRead)
                            End If
                        End If
                        ' Rebuilds the directive as everything before the file name plus the file
                        ' name, so "INCLUDE deck2.inp, 5" is echoed in the begin marker as
                        ' "INCLUDE deck2.inp".
                        LineRead = LineRead.Substring(0, LineRead.IndexOf(ExpandingFile)) + ExpandingFile

                    ElseIf Card = "SINDA/G" And Not (ExpandingFile.LastIndexOf(" ") = -1) Then
                        ' Dollar syntax: the text after the last space is the tail, and the file
                        ' name ends at the first space. "$INCLUDE deck2.inp 5" gives file
                        ' "deck2.inp" and code 5. A non-numeric tail fails the conversion below
                        ' and sends control to PROC_ERR, which restores the input.
                        Dim T As String = ExpandingFile.Substring(ExpandingFile.LastIndexOf(" ") + 1)
                        'Check for old style include file with start number and error code
                        'or new syle with start number and end number
                        ExpandingFile = ExpandingFile.Substring(0, ExpandingFile.IndexOf(" ")).Trim
                        If T.IndexOf(" ") = -1 Then
                            StartNumber = 1
                            ErrorCode = T

                        Else
                            'should be new syle with start number and end number
                            StartNumber = T.Substring(1, T.IndexOf(" ") - 1)
                            ErrorCode = T.Substring(T.IndexOf(" ") + 1)

                        End If
                        LineRead = LineRead.Substring(0, LineRead.IndexOf(ExpandingFile)) + ExpandingFile

                    End If

                    ' Three lookups, in order: the name as given (absolute, or relative to the
                    ' current directory), the backup folder joined directly to the name, and the
                    ' backup folder plus "\" plus the name. The first hit pushes a new reader.
                    If fs.FileExists(ExpandingFile) Then
                        ' Push onto the reader stack; the next read comes from the included file,
                        ' and its end-of-file pops back to this one.
                        StreamInIndex = StreamInIndex + 1
                        InputStreams(StreamInIndex) = New StreamReader(ExpandingFile)

                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** +----------------------------------+ Do Not Remove This Line")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** | Begin Included File Expansion... | Do Not Remove This Line")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** +----------------------------------+ Do Not Remove This Line")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")
                        ' The directive itself is written as a marked comment line, so the
                        ' expanded output still shows which include produced the block that
                        ' follows.
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** " + LineRead)
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")
                        Console.WriteLine("Expanding " + ExpandingFile + "...")

                    ElseIf fs.FileExists(fs.GetParentFolderName(BackupFile) + ExpandingFile) Then
                        StreamInIndex = StreamInIndex + 1
                        InputStreams(StreamInIndex) = New StreamReader(fs.GetParentFolderName(BackupFile) + ExpandingFile)

                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** +----------------------------------+ Do Not Remove This Line")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** | Begin Included File Expansion... | Do Not Remove This Line")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** +----------------------------------+ Do Not Remove This Line")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** " + LineRead)
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")
                        Console.WriteLine("Expanding " + ExpandingFile + "...")

                    ElseIf fs.FileExists(fs.GetParentFolderName(BackupFile) + "\" + ExpandingFile) Then
                        StreamInIndex = StreamInIndex + 1
                        InputStreams(StreamInIndex) = New StreamReader(fs.GetParentFolderName(BackupFile) + "\" + ExpandingFile)

                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** +----------------------------------+ Do Not Remove This Line")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** | Begin Included File Expansion... | Do Not Remove This Line")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** +----------------------------------+ Do Not Remove This Line")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP*** " + LineRead)
                        OutputStreams(StreamOutIndex).WriteLine("C ***TARP***")
                        Console.WriteLine("Expanding " + ExpandingFile + "...")

                    Else
                        ' Err.Raise with 53, the run-time "File not found" number, sends control
                        ' to PROC_ERR, which restores the original input from the backup.
                        Console.WriteLine("Include File " + ExpandingFile + " not found")
                        Err.Raise(53)
                    End If
                Else
                    ' Ordinary lines are copied as read, after tab replacement and continuation
                    ' joining, so a joined line is written as one line.
                    If Not IsNothing(LineRead) Then
                        'copy LineRead to StreamOut
                        OutputStreams(StreamOutIndex).WriteLine(LineRead)
                    End If

                End If
            End If

        End While

        ' The loop exits only when slot 0 runs out, so the stack should be back at slot 0 here.
        If StreamInIndex <> 0 Then
            MsgBox("Stream Input Index is not Zero at end of all files")
            Stop
        End If

        If StreamOutIndex <> 0 Then
            MsgBox("Stream Output Index is not Zero at end of all files")
            Stop
        End If

        ' Closing the writer flushes the expanded text to the input path.
        InputStreams(0).Close()
        OutputStreams(0).Close()

        'if no error go to program end
        Exit Sub

        'if error occurs restore original input file
PROC_ERR:
        ' Every reader and writer is closed before the copy. The slot 0 writer still holds the
        ' input file open, and the backup is then copied back over the partly written input.
        ' Before the stream arrays exist the input has not been opened for writing, so there is
        ' nothing to restore.
        ErrorEncountered = True
        ' Breaks into an attached debugger before the restore; without a debugger, execution goes
        ' straight on.
        If Diagnostics.Debugger.IsAttached Then Stop
        Console.WriteLine("Error encountered...Restoring original files")
        If Not IsNothing(InputStreams) Then
            For i = 0 To InputStreams.GetUpperBound(0)
                If Not IsNothing(InputStreams(i)) Then InputStreams(i).Close()
            Next

            For i = 0 To OutputStreams.GetUpperBound(0)
                If Not IsNothing(OutputStreams(i)) Then OutputStreams(i).Close()
            Next

            fs.CopyFile(BackupFile, InputFile, True)
        End If

        'Original InputFile restored
        Exit Sub
        Resume

    End Sub

    ''' <summary>
    ''' The result becomes True once the computer name, end date and version fields are decoded and
    ''' the version string is one of the two accepted values. The computer-name and expiry checks
    ''' then set it False, and for stand-alone licenses the drive check sets it again. Any run-time
    ''' error returns False through PROC_ERR. PrintInfo shows a summary box.
    ''' </summary>
    Function ValidateLicenseFile(ByVal LicenseFile As String, _
                                Optional ByVal PrintInfo As Boolean = False) As Boolean
        Dim Responses As String()
        Dim EndDate As String
        Dim VersionString As String
        Dim ComputerName As String
        Dim LicenseType As String

        Dim TempDate As Date

        Dim fs As New Scripting.FileSystemObject
        On Error GoTo PROC_ERR

        Dim FileNumber As Long
        Dim numberLines As Long
        Dim LineRead As String
        Dim DriveList As Scripting.Drives
        Dim drv As Drive
        Dim URLRead As Byte
        Dim Version As String


        'Open License file
        If Not fs.FileExists(LicenseFile) Then
            MsgBox("License file not found...Opening in Demo Mode.")
            ValidateLicenseFile = False
            Exit Function
        End If
        ' FreeFile supplies an unused file number. Binary mode lets ReadBinaryLine read one byte
        ' at a time.
        FileNumber = FreeFile()

        FileOpen(FileNumber, LicenseFile, OpenMode.Binary)
        LineRead = ReadBinaryLine(FileNumber)
        Version = DecryptStr(LineRead, "<LICENSE_KEY_1>")
        If Version = "TARP v2.x" Then
            URLRead = 5  'version 2.x has five lines

            LineRead = ReadBinaryLine(FileNumber)
        Else
            URLRead = 4 'version 1.x if it ends here
            Version = "TARP v1.x" 'Version 1.x license file
            LicenseType = ""

        End If

        'Read remaining lines but test for null at end of file
        For numberLines = 1 To URLRead
            If numberLines <> 1 Then
                LineRead = ReadBinaryLine(FileNumber)
            End If

            ' Hitting end-of-file before the last expected line rejects the file; the last line
            ' may end exactly at end-of-file.
            If numberLines < URLRead And EOF(FileNumber) Then
                MsgBox("Premature end of License file reached...Please contact Technical Supoprt at support@heatflow.example")
                ValidateLicenseFile = False
                Exit Function
            End If

            Select Case numberLines
                Case 1
                    If Version = "TARP v1.x" Then
                        ComputerName = DecryptStr(LineRead, "<LICENSE_KEY_1>")
                    End If
                    If Version = "TARP v2.x" And DecryptStr(LineRead, "<LICENSE_KEY_1>") = _
                            "GENERAL" Then
                        ComputerName = "GENERAL"
                    ElseIf Version = "TARP v2.x" And DecryptStr(LineRead, "<LICENSE_KEY_1>") = _
                            "GOVERNMENT" Then
                        ComputerName = "GOVERNMENT"
                    Else
                        If Version = "TARP v2.x" Then
                            ComputerName = DecryptStr(LineRead, "<LICENSE_KEY_2>")
                        End If

                    End If

                Case 2
                    If Version = "TARP v1.x" Then
                        EndDate = DecryptStr(LineRead, "<LICENSE_KEY_1>")
                    End If
                    If Version = "TARP v2.x" Then
                        EndDate = DecryptStr(LineRead, "<LICENSE_KEY_2>")
                    End If

                Case 3
                    If Version = "TARP v1.x" Then
                        VersionString = DecryptStr(LineRead, UCase(ComputerName))
                    End If
                    If Version = "TARP v2.x" Then
                        VersionString = DecryptStr(LineRead, UCase(ComputerName) + EndDate)
                    End If

                Case 4
                    If Version = "TARP v1.x" Then
                        LineRead = DecryptStr(LineRead, "<LICENSE_KEY_1>")
                    End If
                    If Version = "TARP v2.x" Then
                        LicenseType = DecryptStr(LineRead, "<LICENSE_KEY_2>")
                    End If

                Case Else
                    If Version = "TARP v2.x" Then
                        LineRead = DecryptStr(LineRead, "<LICENSE_KEY_2>")
                    End If

            End Select
        Next

        FileClose(FileNumber)

        'check for valid computer name
        If IsNothing(ComputerName) Then
            MsgBox("Computer name could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        'check for valid End Date
        If IsNothing(EndDate) Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        'check for valid License Version
        If IsNothing(VersionString) Then
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        Else
            ' Only these two version strings are accepted. Later checks depend on which one it is.
            If VersionString <> "Stand-Alone Version" And _
                VersionString <> "Network Version" Then
                MsgBox("License Version could not be read from license file")
                ValidateLicenseFile = False
                Exit Function
            End If
        End If

        ' Provisional result; the checks below may set it False.
        ValidateLicenseFile = True

        'Check end date
        If EndDate.ToString Like "*[-]DATE" Then
            EndDate = Mid(EndDate, 1, InStr(1, EndDate, "-DATE", vbTextCompare) - 1)

        End If
        If EndDate.ToString Like "*[-]DATE" Then
            EndDate = Mid(EndDate, 1, InStr(1, EndDate, "-DATE", vbTextCompare) - 1)

        End If
        ' The end date is month/day/year, and it must split into exactly three parts.
        Responses = Split(EndDate, "/")
        If Responses.GetUpperBound(0) <> 2 Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If
        ' TempDate starts at the earliest Date value, year 1, January 1. Adding 1999 plus the year
        ' field gives year 2000 plus that field, and month and day are added as offsets from
        ' January 1. The result is midnight at the start of the end day, so the license counts as
        ' expired from that moment.
        TempDate = TempDate.AddYears(1999 + CInt(Responses(2)))
        TempDate = TempDate.AddMonths(CInt(Responses(0)) - 1)
        TempDate = TempDate.AddDays(CInt(Responses(1)) - 1)

        'Check if computer name matches computer
        If VersionString = "Stand-Alone Version" And UCase(ComputerName) <> UCase(Environ("COMPUTERNAME")) Then
            MsgBox("Computer name does not match current machine." + Chr(13) + Chr(10) + _
                   "Please contact Technical Support at support@heatflow.example" + Chr(13) + Chr(10) + _
                   "Opening TARP in Demo Mode")
            ValidateLicenseFile = False
        End If


        'Check if license has expired.  Give warning if within
        'last 28 days
        If Date.Now > TempDate Then
            MsgBox("License has expired.  Please contact Heat Flow Software at support@heatflow.example" + Chr(13) + Chr(10) + _
                   "Opening TARP in Demo Mode")
            ValidateLicenseFile = False
        Else
            ' DateDiff with "d" counts whole days from now to the end date. Twenty-eight or fewer
            ' only shows a warning; the result is unchanged.
            If DateDiff("d", Date.Now, TempDate) <= 28 Then
                MsgBox("Within last 4 weeks of valid license." + Chr(13) + Chr(10) + _
                       "Please contact Technical Support at support@heatflow.example")
            End If

        End If

        ' Stand-alone licenses reset the result to False, then set it True if AppPath starts on a
        ' fixed drive's letter, or on a mapped network drive whose share name starts with this
        ' machine's UNC prefix, or with that UNC prefix directly. "C:\Tools\Expand.exe" on a fixed
        ' C drive passes.
        If VersionString = "Stand-Alone Version" Then
            'for Stand-Alone Version make sure that the application
            'path is held on a drive of the current computer

            ValidateLicenseFile = False

            DriveList = fs.Drives
            For Each drv In DriveList
                If drv.DriveType = DriveTypeConst.Remote Then
                    'compare AppPath with drv.ShareName
                    If AppPath Like (drv.DriveLetter) + ":*" Then
                        If (UCase(drv.ShareName)) Like _
                            "\\" + UCase(Environ("COMPUTERNAME")) + "*" Then

                            ValidateLicenseFile = True
                        End If
                    End If

                Else
                    If drv.DriveType = DriveTypeConst.Fixed Then
                        If AppPath Like (drv.DriveLetter) + ":*" Then
                            ValidateLicenseFile = True
                        End If

                    Else
                        ' Removable and CD drives leave the result as it is.
                        If drv.DriveType = DriveTypeConst.Removable Or drv.DriveType = DriveTypeConst.CDRom Then

                        End If
                    End If
                End If
            Next
            If UCase(AppPath) Like "\\" + UCase(Environ("COMPUTERNAME")) + "*" Then
                ValidateLicenseFile = True
            End If

            If ValidateLicenseFile = False Then
                MsgBox("The application path is not resident on this computer." + Chr(13) + Chr(10) + _
                       "TARP must be installed on a local machine.")
                Exit Function
            End If

        End If

        ' Set only when the decoded license type equals the exact string below. The older layout
        ' never sets LicenseType, so it never sets TarpPro True here.
        TarpPro = False
        If LicenseType = "TARP Pro Version" Then
            TarpPro = True
        End If

        If PrintInfo = True Then
            MsgBox(String.Concat("App Path: ", AppPath, Chr(13), Chr(10), _
                                 "Computer: ", ComputerName, Chr(13), Chr(10), _
                                 "License : ", VersionString, Chr(13), Chr(10), _
                                 "Version : ", IIf(TarpPro, "TARP Pro", "TARP"), Chr(13), Chr(10), _
                                 "End Date: ", EndDate))
        End If

        Exit Function

' Any run-time error inside the function lands here. The license file is closed and the function
' returns False.
PROC_ERR:
        MsgBox("Error in validate_license_file." + Chr(13) + Chr(10) + _
                "Please contact Heat Flow Software at support@heatflow.example")

        FileClose(FileNumber)
        ValidateLicenseFile = False
        Exit Function
        Stop
        Resume

    End Function


    ''' <summary>
    ''' Builds a line one byte at a time. Each byte read with FileGet is converted with Chr and
    ''' appended. Reading stops when the text ends in CR LF, which is then removed, or when
    ''' end-of-file is reached; a last line without CR LF is returned whole. A line holding only CR
    ''' LF returns an empty string.
    ''' </summary>
    Public Function ReadBinaryLine(ByVal FileSpec As Integer) As String
        Dim bvalue As Byte
        Dim s As String = ""

        Do
            FileGet(FileSpec, bvalue)
            s = s & Chr(bvalue)
            ' The pattern matches only when the last two characters are CR and LF, so a lone CR or
            ' LF stays in the text.
            If s Like "*" & vbCrLf Then
                s = Mid(s, 1, Len(s) - 2)
                Exit Do
            End If

            If EOF(FileSpec) = True Then
                Exit Do
            End If

        Loop
        ReadBinaryLine = s

    End Function

End Module

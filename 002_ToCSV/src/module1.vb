''' <summary>
''' Converts a solver output file into a CSV file from the command line, but only after a licence
''' file has been found and accepted for this computer. Main first works out the install folder and
''' calls ValidateLicenseFile, which reads the licence with ReadBinaryLine and sets TarpPro. Main
''' then splits the arguments into a parameter and a path, scans the file's opening lines to set the
''' source format on a tarpDataSet, and lets that object read the data. Finally it writes one header
''' row and one row per node. ValidateLicenseFile reads AppPath, so Main must fill AppPath before
''' calling it.
''' </summary>
Module Module1

    Public ErrorEncountered As Boolean

    ''' <summary>
    ''' Set only by ValidateLicenseFile. It is True when the decrypted type line equals the pro
    ''' marker, and is reset to False just before that test.
    ''' </summary>
    Public TarpPro As Boolean = False

    ''' <summary>
    ''' AppPath is filled by Main and read by the drive check in ValidateLicenseFile. HomePath is
    ''' the first folder searched for the licence file and is kept without a trailing backslash.
    ''' </summary>
    Private AppPath, HomePath As String

    Public Sub Main()
        Dim N As Long
        Dim SR As System.IO.StreamReader
        Dim SW As System.IO.StreamWriter
        Dim S As String
        Dim TDS As tarpDataSet
        Dim fso As New Scripting.FileSystemObject

        AppPath = fso.GetParentFolderName(System.Environment.CommandLine.Replace(Chr(34), ""))

        ' AppPath ends up as the whole command line with quotes removed, arguments included. That
        ' is why the program name is searched for inside it below rather than taken from the end.
        AppPath = System.Environment.CommandLine.Replace(Chr(34), "")

        ' In VB a string compared with Nothing equals the empty string, so an empty variable
        ' counts as unset. If the variable is set but names a missing folder, the code falls back
        ' to the parent folder of the command line.
        If System.Environment.GetEnvironmentVariable("TARP_HOME") <> Nothing Then
            HomePath = System.Environment.GetEnvironmentVariable("TARP_HOME")
            If fso.FolderExists(HomePath) Then
                ' Drops one trailing backslash, so that appending "\name" later gives a single
                ' separator.
                If HomePath Like "*" & "\" Then
                    HomePath = HomePath.Substring(0, HomePath.Length - 1)
                End If
            Else
                HomePath = fso.GetParentFolderName(System.Environment.CommandLine.Replace(Chr(34), ""))
            End If
        Else
            ' Without the home variable, the folder comes from the command line. If the command
            ' line is only the bare program name, with or without .EXE, the current folder is
            ' used. Otherwise the text up to and including the name is cut out and its parent
            ' taken, e.g. D:\A\TOCSV.EXE -T B.OUT gives D:\A.
            If AppPath.ToUpper.IndexOf("TOCSV.EXE") = -1 Then
                If AppPath.ToUpper = "TOCSV" Then
                    HomePath = CurDir()
                    If HomePath.Substring(HomePath.Length - 1) = "\" Then
                        HomePath = HomePath.Substring(0, HomePath.Length - 2)
                    End If
                Else
                    HomePath = fso.GetParentFolderName(AppPath.Substring(0, AppPath.ToUpper.IndexOf(("TOCSV")) + 5).Trim)
                End If
            Else
                If AppPath.ToUpper = "TOCSV.EXE" Then
                    HomePath = CurDir()
                    If HomePath.Substring(HomePath.Length - 1) = "\" Then
                        HomePath = HomePath.Substring(0, HomePath.Length - 2)
                    End If
                Else
                    HomePath = fso.GetParentFolderName(AppPath.Substring(0, AppPath.ToUpper.IndexOf(("TOCSV.EXE")) + 9).Trim)
                End If
            End If
        End If

        Dim licensed As Boolean
        ' The licence is looked for in the home folder first and then in the current directory. If
        ' neither holds the file, or validation fails, the process ends at once through End.
        If fso.FileExists(HomePath & "\TARP.lic") Then
            licensed = ValidateLicenseFile(HomePath & "\TARP.lic")
        ElseIf fso.FileExists(System.Environment.CurrentDirectory & "\TARP.lic") Then
            licensed = ValidateLicenseFile(System.Environment.CurrentDirectory & "\TARP.lic")
        Else
            licensed = False
        End If
        If licensed = False Then
            System.Console.WriteLine("This function is only avaiable for licensed installations of TARP")
            System.Console.WriteLine("Please contact Contoso Engineering at licensing@contoso.example for a license file")
            End
        End If

        Dim CL As String
        ' Command() holds only the arguments. They are upper-cased and stripped of quotes, so the
        ' source path cut from CL below is upper-case too.
        CL = Command().Trim.ToUpper
        CL = CL.Replace(Chr(34), "")
        If Not CL.Trim = "" Then
            ' Any of the six help switches prints the usage text and stops, but only when it is
            ' the entire argument string.
            If CL.Trim = "/?" Or CL.Trim = "-?" Or CL.Trim = "/H" Or CL.Trim = "-H" Or _
                CL.Trim = "/HELP" Or CL.Trim = "-HELP" Then
                System.Console.WriteLine("TOCSV.EXE")
                System.Console.WriteLine("-------------------------------------------------------")
                System.Console.WriteLine("Usage: ToCSV.exe -parameter filename")
                System.Console.WriteLine("Where: parameter = T,Q,QS,QA,QE,QI,QR,Q"",G,GL,GR, or C")
                System.Console.WriteLine("       filename = Valid output file including path")
                System.Console.WriteLine("-------------------------------------------------------")
                Exit Sub
            End If
            TDS = New tarpDataSet
            With TDS
                Dim SourceParameter As String
                ' Expects "-PARAM path". Only the first space splits them, so the path may itself
                ' contain spaces. Without a space the whole string is the parameter, and the file
                ' is then not found.
                SourceParameter = CL.Split(" "c)(0)
                ' The leading dash is optional, so "-QS" and "QS" are both accepted. CL is known
                ' to be non-empty here, so Substring(0, 1) cannot fail.
                If SourceParameter.Substring(0, 1) = "-" Then SourceParameter = SourceParameter.Substring(1)
                Select Case SourceParameter
                    Case "T", "Q", "QS", "QE", "QA", "QI", "QR", "Q""", "G", "GL", "GR", "C"
                        Console.WriteLine("SourceParameter:" & SourceParameter)
                    Case Else
                        Console.WriteLine("SourceParameter:" & SourceParameter & " not recognized")
                        Exit Sub
                End Select
                ' Everything after the first space, trimmed, becomes the source path. With no
                ' space, IndexOf returns -1 and -1 + 1 = 0, so the whole argument string is used
                ' as the path.
                .SourceFile = CL.Substring(CL.IndexOf(" ") + 1).Trim
                If fso.FileExists(.SourceFile) Then
                    System.Console.WriteLine("SourceFile:" & .SourceFile)
                    .SheetName = "Temp"
                    SR = New System.IO.StreamReader(.SourceFile)
                    Dim LineNumber As Integer = 1
                    ' Reads at most 500 lines looking for a text signature that identifies the
                    ' program that wrote the file. The first signature met sets SourceFormat and a
                    ' default SourceParameter and ends the scan. A file with no signature leaves
                    ' both as the new tarpDataSet had them.
                    Do
                        S = SR.ReadLine()
                        If IsNothing(S) Then Exit Do
                        '--Look for a identifiers----
                        If S Like "*EUROPEAN  SPACE  AGENCY*" And Not .SourceFormat Like "ESA*" Then
                            .SourceFormat = "ESABLK"
                            .SourceParameter = "T"
                            Exit Do
                        End If
                        If Trim(S) Like "*'85 (SINDA '85)*" And Not .SourceFormat Like "SINDA85*" Then
                            .SourceFormat = "SINDA85"
                            .SourceParameter = "T"
                            Exit Do
                        End If
                        If Trim(S) Like "*Cullimore and Ring Technologies, Inc.*" And Not .SourceFormat Like "SINDA85*" Then
                            .SourceFormat = "SINDA85"
                            .SourceParameter = "T"
                            Exit Do
                        End If
                        If (S Like "*J.D.GASKI SINDA/G*" Or S Like "*GASKI SINDA/G*") And Not .SourceFormat Like "SINDA/G*" Then
                            .SourceFormat = "SINDA/G"
                            .SourceParameter = "T"
                            Exit Do
                        End If
                        ' The line is compared after Trim, so the marker may be indented.
                        If Trim(S) Like "-99999*" And Not (.SourceFormat Like "TMG-T*" Or .SourceFormat Like "TMG-Q QNODEF*") Then
                            '-99999 -99999 AMBIENT         
                            .SourceFormat = "TMG"
                            .SourceParameter = "T"
                            Exit Do
                        End If
                        If Trim(S) Like "Options for run:*" And Not (.SourceFormat Like "TMG-G*" Or .SourceFormat Like "TMG-Q REPF*") Then
                            .SourceFormat = "TMG"
                            .SourceParameter = "G"
                            Exit Do
                        End If
                        If Trim(S) Like "TAK*" And Not .SourceFormat Like "TAK-*" Then
                            .SourceFormat = "TAK"
                            .SourceParameter = "T"
                            Exit Do
                        End If
                        ' Unlike the other tests, which are wildcard matches, this signature must
                        ' equal the trimmed line exactly.
                        If Trim(S) = "C ***************** HEATRATE ARRAY DATA *****************" And Not .SourceFormat Like "TSS-*" Then
                            .SourceFormat = "TSS"
                            .SourceParameter = "Q"
                            Exit Do
                        End If
                        ' LineNumber starts at 1 and rises after each line that has no signature,
                        ' so the loop exits once the 500th line has been tested.
                        LineNumber += 1
                        If LineNumber > 500 Then Exit Do
                    Loop
                    SR.Close()
                    ' The parameter given on the command line replaces the one chosen by
                    ' detection. GetCSVData therefore reads with the user's parameter and the
                    ' detected SourceFormat.
                    .SourceParameter = SourceParameter
                    Console.WriteLine("Reading File " & .SourceFile & "...")
                    ' After this call, the writer below reads NoTimesteps, TimeSteps, NoNodes,
                    ' NodeList and CSVData from TDS.
                    .GetCSVData()


                    ' The CSV file goes next to the source, with the same base name and a .csv
                    ' extension, e.g. D:\RUN\A.OUT gives D:\RUN\A.csv. A bare file name puts the
                    ' CSV in the current directory.
                    If fso.GetParentFolderName(.SourceFile) = "" Then
                        Console.WriteLine(fso.GetBaseName(.SourceFile) & ".csv...")
                        SW = New System.IO.StreamWriter(fso.GetBaseName(.SourceFile) & ".csv")
                    Else
                        Console.WriteLine(fso.GetParentFolderName(.SourceFile) & "\" & fso.GetBaseName(.SourceFile) & ".csv...")
                        SW = New System.IO.StreamWriter(fso.GetParentFolderName(.SourceFile) & "\" & fso.GetBaseName(.SourceFile) & ".csv")
                    End If
                    If Not IsNothing(SW) Then
                        ' The first header column is labelled Cond# only for parameter G; GL and
                        ' GR keep Node#. One column per timestep follows, so three steps give the
                        ' label plus three values.
                        S = "Node#"
                        If TDS.SourceParameter = "G" Then S = "Cond#"
                        For N = 0 To TDS.NoTimesteps - 1
                            S &= "," & TDS.TimeSteps(N).ToString
                        Next
                        SW.WriteLine(S)
                        ' Each row is the node label, one comma, then CSVData(N). Each CSVData
                        ' entry must therefore already supply its own comma-separated values for
                        ' the remaining columns.
                        For N = 0 To TDS.NoNodes - 1
                            SW.WriteLine(TDS.NodeList(N) & "," & TDS.CSVData(N))
                        Next
                        SW.Close()
                    Else
                        Console.WriteLine("Error opening text stream")
                    End If
                    Console.WriteLine("Done")
                Else
                    Console.WriteLine("TOCSV.EXE")
                    Console.WriteLine("-------------------------------------------------------")
                    Console.WriteLine("Input File not found")
                    Console.WriteLine(CL)
                    Console.WriteLine("Usage: ToCSV.exe -parameter filename")
                    Console.WriteLine("Where: parameter = T,Q,QS,QA,QE,QI,QR,Q"",G,GL,GR, or C")
                    Console.WriteLine("       filename = Valid output file including path")
                    Console.WriteLine("-------------------------------------------------------")
                End If
            End With
        Else
            Console.WriteLine("TOCSV.EXE")
            Console.WriteLine("-------------------------------------------------------")
            Console.WriteLine("No Input File or Format Specified")
            Console.WriteLine("Usage: ToCSV.exe -parameter filename")
            Console.WriteLine("Where: parameter = T,Q,QS,QA,QE,QI,QR,Q"",G,GL,GR, or C")
            Console.WriteLine("       filename = Valid output file including path")
            Console.WriteLine("-------------------------------------------------------")
        End If
    End Sub

    ''' <summary>
    ''' Decides whether the licence file allows use on this computer and sets TarpPro. The decrypted
    ''' first line picks the layout. A v2 marker means five data lines follow it; anything else
    ''' means that line is itself the first of four v1 lines. The function decrypts the computer
    ''' name, end date, licence version and type, then checks presence, version text, computer name
    ''' and expiry. For stand-alone licences it also checks where AppPath lies. Problems are
    ''' reported through message boxes.
    ''' </summary>
    Public Function ValidateLicenseFile(ByVal LicenseFile As String, Optional ByVal PrintInfo As Boolean = False) As Boolean
        Dim fso As New Scripting.FileSystemObject
        ' Any run-time error jumps to ErrorExit, which closes the file and returns whatever value
        ' the function had been given by then.
        On Error GoTo ErrorExit
        If Not fso.FileExists(LicenseFile) Then
            MsgBox("License file not found...Opening in Demo Mode.")
            ValidateLicenseFile = False
            Exit Function
        End If
        Dim filenum As Long = FreeFile()
        FileOpen(filenum, LicenseFile, OpenMode.Binary, OpenAccess.Read)
        Dim S As String
        S = ReadBinaryLine(filenum)
        Dim TARPVer As String
        Dim NumberOfLines As Byte
        TARPVer = Common.DecryptStr(S, "LICENSE_KEY_V1")
        Dim CN, ED, LV, TP As String
        If TARPVer = "TARP v2.x" Then
            'TARPVer=TARP 2.x
            NumberOfLines = 5
            ' In the v2 layout the marker line is used up here, so the first loop pass works on
            ' the next line. In the v1 layout S still holds the first line, which then serves as
            ' the computer-name line.
            S = ReadBinaryLine(filenum) 'Should be license type
        Else
            'TARPVer=TARP 1.x
            TARPVer = "TARP v1.x"
            NumberOfLines = 4
            TP = ""
        End If
        For I As Integer = 1 To NumberOfLines
            If I <> 1 Then S = ReadBinaryLine(filenum)
            ' Reaching end of file counts as an error only before the last line, so a file that
            ' ends right after its final line is accepted.
            If I < NumberOfLines And EOF(filenum) Then
                MsgBox("Premature end of License file reached...Please contact Technical Supoprt at licensing@contoso.example")
                ValidateLicenseFile = False
                Exit Function
            End If
            Select Case I
                Case 1
                    If TARPVer = "TARP v1.x" Then CN = Common.DecryptStr(S, "LICENSE_KEY_V1")
                    ' In the v2 layout the name line is first tried with the first key for the two
                    ' shared names. Any other value is decrypted with the second key instead.
                    If TARPVer = "TARP v2.x" And Common.DecryptStr(S, "LICENSE_KEY_V1") = "General" Then
                        CN = "General"
                    ElseIf TARPVer = "TARP v2.x" And Common.DecryptStr(S, "LICENSE_KEY_V1") = "Government" Then
                        CN = "Government"
                    Else
                        If TARPVer = "TARP v2.x" Then CN = Common.DecryptStr(S, "LICENSE_KEY_V2")
                    End If
                Case 2
                    If TARPVer = "TARP v1.x" Then ED = Common.DecryptStr(S, "LICENSE_KEY_V1")
                    If TARPVer = "TARP v2.x" Then ED = Common.DecryptStr(S, "LICENSE_KEY_V2")
                Case 3
                    ' The key for this line is the upper-cased computer name followed by the end
                    ' date, so it decrypts correctly only if the name and date lines did.
                    If TARPVer = "TARP v1.x" Then LV = Common.DecryptStr(S, UCase(CN) & ED)
                    If TARPVer = "TARP v2.x" Then LV = Common.DecryptStr(S, UCase(CN) & ED)
                Case 4
                    If TARPVer = "TARP v1.x" Then S = Common.DecryptStr(S, "LICENSE_KEY_V1")
                    ' Only the v2 layout fills TP; v1 leaves it empty, so TarpPro stays False for
                    ' v1 licences.
                    If TARPVer = "TARP v2.x" Then TP = Common.DecryptStr(S, "LICENSE_KEY_V2")
                Case 5
                    If TARPVer = "TARP v2.x" Then S = Common.DecryptStr(S, "LICENSE_KEY_V2")
            End Select
        Next
        FileClose(filenum)

        ' These checks run in order and the first failure returns False. Name, date and version
        ' must all have been read, and the version must be one of two known texts.
        If IsNothing(CN) Then
            MsgBox("Computer name could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        If IsNothing(ED) Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        If IsNothing(LV) Then
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If

        If Not (LV = "Stand-Alone Version" Or LV = "Network Version") Then
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If
        ' This True is provisional; the date, computer-name and drive checks below can still
        ' change it.
        ValidateLicenseFile = True

        ' An end date ending in "-DATE" is cut to the text before that suffix, leaving the
        ' month/day/year part.
        If CStr(ED) Like "*[-]DATE" Then ED = Mid(ED, 1, InStr(1, ED, "-DATE", CompareMethod.Text) - 1)

        ' The date must split on "/" into exactly three parts, read as month/day/year. A
        ' non-numeric part makes CInt fail and jumps to ErrorExit.
        Dim D() As String = Split(ED, "/")
        If D.GetUpperBound(0) <> 2 Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False
            Exit Function
        End If
        Dim LicenseEndDate As Date
        ' The date is built up from day 1, month 1, year 1. A year part y becomes year 1 + 1999 +
        ' y, so 5 gives 2005. Month m and day d then add m - 1 months and d - 1 days.
        LicenseEndDate = LicenseEndDate.AddYears(1999 + CInt(D(2)))
        LicenseEndDate = LicenseEndDate.AddMonths(CInt(D(0)) - 1)
        LicenseEndDate = LicenseEndDate.AddDays(CInt(D(1)) - 1)

        ' A stand-alone licence is tied to one machine: the decrypted name must equal the
        ' COMPUTERNAME environment variable, ignoring case.
        If LV = "Stand-Alone Version" And Not (UCase(CN) = UCase(Environ("COMPUTERNAME"))) Then
            MsgBox("Computer name does not match current machine." & ControlChars.CrLf & _
                "Please contact Technical Support at licensing@contoso.example" & ControlChars.CrLf & _
                "Opening TARP in Demo Mode")
            ValidateLicenseFile = False
        End If

        ' An expired licence fails. A licence with 28 days or fewer left only shows a warning and
        ' stays valid.
        If Date.Now > LicenseEndDate Then
            MsgBox("License has expired.  Please contact Contoso Engineering at licensing@contoso.example" & ControlChars.CrLf & _
                "Opening TARP in Demo Mode")
            ValidateLicenseFile = False
        ElseIf DateDiff(DateInterval.Day, Date.Now, LicenseEndDate) <= 28 Then
            MsgBox("Within last 4 weeks of valid license." & ControlChars.CrLf & _
                "Please contact Technical Support at licensing@contoso.example")
        End If
        Dim Drv As Scripting.Drive
        ' For stand-alone licences the result is set again from scratch, so this test alone
        ' decides what is returned. It is True only if AppPath starts with the letter of a fixed
        ' drive, or of a network drive whose share is on this computer. A UNC path naming this
        ' computer also passes.
        If LV = "Stand-Alone Version" Then
            ValidateLicenseFile = False
            Dim drvs As Scripting.Drives
            drvs = fso.Drives
            For Each Drv In drvs
                If Drv.DriveType = Scripting.DriveTypeConst.Remote Then
                    If AppPath Like Drv.DriveLetter & ":*" Then
                        If UCase(Drv.ShareName) Like "\\" & UCase(Environ("COMPUTERNAME")) & "*" Then
                            ValidateLicenseFile = True
                        End If
                    End If
                ElseIf Drv.DriveType = Scripting.DriveTypeConst.Fixed Then
                    If AppPath Like Drv.DriveLetter & ":*" Then ValidateLicenseFile = True
                End If
            Next
            If UCase(AppPath) Like "\\" & UCase(Environ("COMPUTERNAME")) & "*" Then ValidateLicenseFile = True
            If Not ValidateLicenseFile Then
                MsgBox("The application path is not resident on this computer." & ControlChars.CrLf & _
                  "TARP must be installed on a local machine.")
                Exit Function
            End If
        End If

        ' Reached only when no earlier check has exited. Pro mode depends solely on the decrypted
        ' type line.
        TarpPro = False
        If TP = "TARP Pro Version" Then TarpPro = True

        ' Main never passes PrintInfo, so the command-line run shows no summary.
        If PrintInfo Then
            MsgBox(("App Path: " & AppPath & ControlChars.CrLf & _
                "Computer: " & CN & ControlChars.CrLf & _
                "License : " & LV & ControlChars.CrLf & _
                "Version : " & IIf(TarpPro, "TARP Pro", "TARP") & ControlChars.CrLf & _
                "End Date: " & ED))
        End If

        Exit Function
ErrorExit:
        MsgBox("Error in validate_license_file." & ControlChars.CrLf & _
            "Please contact Contoso Engineering at licensing@contoso.example")
        FileClose(filenum)
        Exit Function
        Stop
        Resume
    End Function

    ''' <summary>
    ''' Reads one line from a file opened in binary mode, one byte at a time, mapping each byte
    ''' through Chr. It stops after a CR LF pair, which it removes, or at end of file, where the
    ''' partial line is returned as is. A lone CR or LF stays in the text.
    ''' </summary>
    Public Function ReadBinaryLine(ByVal FileSpec As Integer) As String
        Dim Letter As Byte
        Dim LineSoFar As String = ""
        Do
            FileGet(FileSpec, Letter)
            LineSoFar = LineSoFar & Chr(Letter)
            If LineSoFar Like "*" & ControlChars.CrLf Then
                LineSoFar = Mid(LineSoFar, 1, Len(LineSoFar) - 2)
                Exit Do
            End If
            If EOF(FileSpec) Then Exit Do
        Loop
        Return LineSoFar
    End Function

End Module

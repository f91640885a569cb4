' Parses one solver output or data file into parallel arrays NodeList, NodeTypeList and CSVData,
' with one comma-joined value row per node, plus a TimeSteps list. A single read loop trims each
' line and dispatches on SourceFormat. Most branches share CurrForm, OSearchDesc, NStateFlag,
' Offset and NoTimesteps to decide when a timestep starts and whether a row is created or
' appended. After the loop, TSS and Desktop data are reshaped and ESABLK conductor names get their
' Z keys replaced. The arrays are then trimmed to NoNodes and NoTimesteps, and the timesteps are
' scanned backwards to set SSIndex and the LastCycle indices.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class tarpDataSet

    ''' <summary>
    ''' Takes no arguments. Its inputs come from the class fields SourceFile, SourceFormat,
    ''' SourceParameter, SheetName and DebugDataset. Results go back to NoNodes, NoTimesteps,
    ''' NodeList, NodeTypeList, CSVData, TimeSteps, the output-timestep arrays and the SS and
    ''' last-cycle indices. Every call allocates the arrays afresh, so nothing from a previous call
    ''' survives. SourceParameter itself may be rewritten for Desktop data when the requested kind
    ''' is not present in the file.
    ''' </summary>
    Sub GetCSVData()
        ' This subroutine parses a specific type of thermal solver output into a Node List, Timestep list
        ' and Data comma-delimited byte array CSVData(NodeNO).  The original intent was to parse Esatan
        ' ASCII output, but was also modified to ingest SindaG results using the _TO_Excel macro.
        ' At this time, this subroutine handles 6 diferent output formats:  SINDA85/c, SINDA/Fluint,
        ' SINDA/G, NEVADA, TMG, Bentley GFF and Bentley/TAK for text formatted output
        ' Other file formats are read in and used as delimited-dataset records for specific applications:
        ' Aerotherm Desktop form and TRASYS LOADQ files

        Dim AreaCode As Byte                                    ' for Desktop, designates Earth, Solar, etc...
        Dim AttribArray() As String                             ' GFF attribute definitions for the current record
        Dim RecordNo As Integer                                 ' GFF record number
        Dim i As Long                                           ' Generic counting index
        Dim j As Long                                           ' Generic counting index
        Dim InArea As Boolean                                   ' For Desktop parsing, reading array data
        Dim InLoadQ As Boolean
        Dim InLoadQStr As Boolean
        Dim InAttrib As Boolean
        Dim HeaderArray() As String                             ' Column names of an ESATAN table
        Dim ColIdx As Integer
        Dim HeaderStr As String
        Dim OldHeaderStr As String
        ' Iteration limit read from the NLOOP text. A LoopCt equal to it is taken as a solution
        ' that used up its iterations, and a line is added to ErrStr.
        Dim ACLOLoop As String
        ' Raised by solution, time or table markers. It is lowered by the next data line once that
        ' line has decided whether a new timestep starts, so a run of data lines under one marker
        ' adds at most one TimeSteps entry. The .hrl pass reuses it to mean inside the IF(NSOL
        ' .GT. 1) block.
        Dim NStateFlag As Boolean
        Dim FromNode As String
        Dim ToNode As String
        Dim GFFType As String
        Dim GFFNode As String
        Dim FromModel As String
        Dim ToModel As String
        Dim NoColumns As Integer
        ' Per-row index used by the ESATBL parser and the Q[RAISE] paths. These write to slot
        ' Offset + FirstTimeStepIndex and advance this value instead of Offset. Submodel and TIMEN
        ' lines fold it into Offset and reset it.
        Dim FirstTimeStepIndex As Integer
        Dim NoStrings As Integer                                ' Number of entries in an enumeration or Enum
        Dim NoZents As Integer
        ' Previous LoopCt. It is compared with LoopCt so that a repeated steady-state block opens
        ' a new timestep only when the iteration count changed.
        Dim ONLoop As String
        ' Previous CurrForm. A data line that finds CurrForm different from it always opens a new
        ' timestep and then copies CurrForm into it.
        Dim OSearchDesc As String
        Dim OldTimeStep As String
        Dim OSubName As String
        Dim StrArray() As String
        Dim NodeType As String
        Dim ZentsArray() As String
        Dim BuiltInString As String                             ' Used to cache built-in (i.e. non-delimited).  If a string output line is matched with another built-in string, then the contents of cBuiltInString are pasted into teh CSVData array.
        Dim IntBuffer As Integer
        Dim LabelStart As Integer
        Dim LabelEnd As Integer
        Dim NodeLabel As String
        Dim VarCt As Integer
        Dim NoFLoadQMatch As Integer
        Dim sOrigSUBNO As String
        Dim VecArray() As String
        Dim SVecArray() As String
        Dim EVecArray() As String
        Dim DblTime As Date
        Dim AreaMultiplier As String
        Dim AreaUnits As String
        ' Desktop counter of value entries since the last area or time header. Its position picks
        ' the SOLAR., ALBEDO. or EARTH. prefix for each entry.
        Dim SetNodeMapping As Byte
        Dim M As Integer
        ' Desktop flag, set when a combined area block held a single entry. After the loop it
        ' renames every node TOTAL. and may change SourceParameter to Q.
        Dim ABCount As Boolean
        Dim LoopCt As String
        ' Solution kind of the block being read: SS, TR, Initial, or empty before any marker.
        ' Steady and initial blocks are labeled by this text in TimeSteps; transient ones are
        ' labeled by NewTimeStep.
        Dim CurrForm As String
        Dim NewTimeStep As String
        ' Selects how much is kept. AllData stores every value. NodesOnly stops after the first
        ' timestep's names. TimestepsOnly keeps timestep labels but stores no split values.
        Dim FilterSSTimesteps As ValidData
        Dim SourceParameterArray() As String
        Dim RowCt As Integer
        Dim CellFileList() As String
        ' Holds the file length in bytes, not a line count. It is the denominator of the
        ' percent-read figure.
        Dim TotalLines As Single
        Dim PercentLimit As Byte
        Dim PercentRead As Single                               ' Percentage of file size read in in Bytes
        Dim Thermal85File As StreamReader
        Dim QEntity As String
        Dim FSO As New Scripting.FileSystemObject        ' Define a file descriptor for the dataset
        Dim cAttribStr As String
        Dim GFFRecords() As String
        Dim cVector() As String
        Dim HeaderFlag As Boolean
        Dim InputStr As String                                  ' Individual input string from TextStrem
        Dim SteadyState As Boolean                              ' used internally when a steady-state solution search is desired
        Dim DA11MCFound As Boolean
        Dim InTimeArray As Boolean
        Dim LastLoadQStr As String = ""
        Dim LastLoadQ As String = ""
        Dim LastLoadQAttrib As String = ""
        Dim LogWin As Object
        ' Row cursor into NodeList, NodeTypeList and CSVData. Most parsers reset it to 0 at each
        ' new timestep, so values append to the rows created in the first timestep, in the same
        ' order. CSV, Space and Tab use it only as a flag that the header line has been read.
        Dim Offset As Long
        Dim vValue As String
        ' Becomes True the first time a node arrives out of first-timestep order, so the warning
        ' box is shown once per call.
        Dim CumulateNodeData As Boolean
        ' Step, in percent, by which PercentLimit is raised.
        Dim DivBy As Byte
        ' Text of the current processing stage, shown by the error handler. The data-line branches
        ' compare it so their debug box appears only on the first line of a run of data lines.
        Dim SheetStructure_CheckPoint As String
        Dim LastSourceLine As String                            ' Used to store and Id previously read line
        Dim SearchStr As String                                 ' Generic string declaration
        Dim VarArray() As String
        Dim PrevStr As String
        Dim TempCSVData As String
        Dim EndLabel As String
        Dim StartLabel As String
        ' Comma list of Desktop time values, later split into TimeSteps behind a leading SS.
        Dim TimeStepStr As String = ""
        ' True only while an ESATBL table body is being read. It is set after a header row that is
        ' followed by a blank line, and cleared by the next blank line.
        Dim DoDataLine As Boolean
        Dim LabelName As String
        Dim LabelValue As String
        Dim AttribSplit() As String
        Dim LoadQArray() As String
        Dim SearchCt As Long
        Dim LoadQFactor As Double
        Dim NextLine As String
        Dim HFluxFile As String
        Dim VecArrayName As String
        Dim HArea As Double
        Dim SArea As Double
        Dim EArea As Double
        Dim ZKey As String
        Dim TempStr As String

        'set defaults for CSVData
        SetNodeMapping = 0
        ABCount = False
        AreaUnits = ""
        FilterSSTimesteps = ValidData.AllData ' Ensure SS results are not filtered
        ' Every log write is guarded by IsNothing(LogWin). With LogWin left as Nothing, progress
        ' is visible only through the DebugDataset message boxes.
        LogWin = Nothing
        ' Upper bound 10000; the end of the loop grows these when fewer than 100 slots remain.
        ' TimeSteps has upper bound 1000 and grows the same way.
        CSVData = New String(10000) {}  ' redimension CSVData to a large number so we don't run out of areas (hopefully?)
        NodeList = New String(10000) {}
        NodeTypeList = New String(10000) {}
        TimeSteps = New String(1000) {}
        SourceParameterArray = New String(1) {}
        ' Alternating ESABLK Z keys and the paths that follow them: a key at slot n, its path at n
        ' + 1. It grows by 20 slots past the current row when full.
        CellFileList = New String(100) {}
        ' RowCt is the last used CellFileList slot, and -1 means none. The first key therefore
        ' lands in slot 0, and the Z-key lookup loop runs no passes when no keys were read.
        RowCt = -1
        ' One empty slot at index 0. Each Record header adds a slot, and data lines use their
        ' record number as the index, so record n maps to the nth Record header.
        GFFRecords = New String(0) {}

        ' turn on error handling and make sure file exists before trying to parse it
        On Error GoTo ErrHandler

        ' Collects non-convergence warnings. They are reported only at the end, so parsing
        ' continues past unconverged solutions.
        Dim ErrStr As String = ""                               ' Used to accumulate possible error messages during processing
        SheetStructure_CheckPoint = "Reading Data and storing for " & SheetName
        If IsNothing(LogWin) = False Then
            LogWin.WriteLine(SheetStructure_CheckPoint)
        End If
        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
        DblTime = Nothing
        DblTime = Now  'Store referene time
        ' Counters and cursors restart for this call. Offset 0 with NoTimesteps 0 means no row and
        ' no timestep yet.
        NoTimesteps = 0
        NoNodes = 0
        Offset = 0
        DivBy = 5
        CurrForm = ""
        NewTimeStep = ""
        LoopCt = ""
        QEntity = ""
        CumulateNodeData = False

        SheetStructure_CheckPoint = "Verifying source file exists"
        If IsNothing(LogWin) = False Then
            LogWin.WriteLine(SheetStructure_CheckPoint)
        End If
        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
        ' Checked in order: file, then format, then parameter. Each failure shows a message and
        ' returns before the file is opened. The freshly allocated arrays stay empty, and NoNodes
        ' and NoTimesteps stay at 0.
        If FSO.FileExists(SourceFile) = False Then
            MsgBox("Dataset File " & SourceFile & " not found for " & SheetName)
            Exit Sub
        ElseIf SourceFormat = "" Then
            MsgBox("No SourceFormat defined for " & SheetName)
            Exit Sub
        ElseIf SourceParameter = "" Then
            MsgBox("No SourceParameter defined for " & SheetName)
            Exit Sub
        End If

        ' Open the file for processing and store number of bytes in the file for progress and initialize lines and percent read

        SheetStructure_CheckPoint = "Opening TextStream"
        If IsNothing(LogWin) = False Then
            LogWin.WriteLine(SheetStructure_CheckPoint)
        End If
        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
        ' PercentRead adds each line's length plus 2 for its line break. Dividing that by this
        ' byte size approximates how much of the file has been read.
        TotalLines = FSO.GetFile(SourceFile).Size
        Thermal85File = New StreamReader(SourceFile)
        PercentRead = 0
        ' Progress starts at a 5 percent threshold and is raised by DivBy as reading passes each
        ' step.
        PercentLimit = 5

        SheetStructure_CheckPoint = "TextStream Opened"
        If IsNothing(LogWin) = False Then
            LogWin.WriteLine(SheetStructure_CheckPoint)
        End If
        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)

        ' Determine search character based on SourceFormat
        SheetStructure_CheckPoint = "Defining Search Character"
        If IsNothing(LogWin) = False Then
            LogWin.WriteLine(SheetStructure_CheckPoint)
        End If
        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
        ' In ESATAN, you have to Q[RAISE] to get the correct combined value
        SearchStr = SourceParameter
        ' Q[RAISE] is a Like pattern: Q followed by one of R, A, I, S or E. A request for Q
        ' therefore sums every ESATBL column whose ZENTS name matches, or every matching ESABLK
        ' entity. Example: ESATBL with SourceParameter Q gives SearchStr Q[RAISE].
        If (SourceFormat = "ESABLK" Or SourceFormat = "ESATBL") And SearchStr = "Q" Then
            SearchStr = "Q[RAISE]"
        End If
        ' G[LR] matches GL or GR, so an ESABLK request for G gathers both conductor kinds.
        ' NodeType later tells them apart by the GL prefix of the line.
        If SourceFormat = "ESABLK" And SearchStr = "G" Then
            SearchStr = "G[LR]"
        End If
        ' now that searchstr is defined, define the ESATAN sourceparameter for Block Solution
        SourceParameterArray(0) = SourceParameter
        SourceParameterArray(1) = "="

        SheetStructure_CheckPoint = "Entering Main Loop"
        If IsNothing(LogWin) = False Then
            LogWin.WriteLine(SheetStructure_CheckPoint)
        End If
        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
        ' Main read loop. It ends when ReadLine returns Nothing at end of file. It can also end
        ' early through Exit Do when NodesOnly filtering reaches a second timestep or an inner
        ' read reaches end of file.
        Do
            InputStr = Thermal85File.ReadLine
            ' LastSourceLine keeps the untrimmed text. The ESATBL header test needs it because
            ' that test matches on leading spaces.
            LastSourceLine = InputStr
            If IsNothing(InputStr) Then Exit Do
            ' Accumulate Percent Read
            PercentRead = PercentRead + InputStr.Length + 2
            InputStr = InputStr.Trim
            ' A blank line ends any ESATBL table body. It skips all parsers and goes straight to
            ' the array-growth and progress step.
            If InputStr = "" Then
                DoDataLine = False ' reset DoDataLine Flag
                GoTo SkipStr
            End If

            ' Each case parses one format. A SourceFormat not listed matches no case, so every
            ' line is read and dropped and the arrays stay empty.
            Select Case SourceFormat
                ' First check for combined blocks of text

                Case "SINDA85"
                    ' Submodel name lines set OSubName, which prefixes every node name found until
                    ' the next such line. Example: 'SUBMODEL NAME = MAIN' gives MAIN.
                    If InputStr Like "SUBMODEL NAME =*" Then
                        SheetStructure_CheckPoint = "Found Submodel Name"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        OSubName = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                    ElseIf InputStr = "STDSTL" Or InputStr = "FASTIC" Then
                        ' STEADY STATE SOLUTION FOUND, SET sCurrForm STATE VARIABLE TO "SS", SAVE THE PREVIOUS SOLUTION TYPE, AND RESET OffSet COUNTER
                        SheetStructure_CheckPoint = "Found Steady Solution"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        ' The old form is kept so that the next PROBLEM TIME line sees a change
                        ' and opens a new timestep.
                        OSearchDesc = CurrForm
                        CurrForm = "SS"
                    ElseIf InputStr = "FWDBCK" Then
                        SheetStructure_CheckPoint = "Found Transient Solution"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        OSearchDesc = CurrForm
                        CurrForm = "TR"
                    ElseIf InputStr Like "DIFFUSION NODES*" Then
                        ' Section headers set NodeType, which is copied into NodeTypeList for each
                        ' node first seen. Both spellings of the radiation conductor header map to
                        ' R.
                        NodeType = "D"
                    ElseIf InputStr Like "ARITHMETIC NODES*" Then
                        NodeType = "A"
                    ElseIf InputStr Like "BOUNDARY NODES*" Then
                        NodeType = "B"
                    ElseIf InputStr Like "HEATER NODES*" Then
                        NodeType = "H"
                    ElseIf InputStr Like "LINEAR CONDUCTORS*" Then
                        NodeType = "L"
                    ElseIf InputStr Like "RADIATIVE CONDUCTORS*" Then
                        NodeType = "R"
                    ElseIf InputStr Like "RADIATION CONDUCTORS*" Then
                        NodeType = "R"
                    ElseIf InputStr Like "PROBLEM TIME*" Then
                        ' In both Steady State and transient solutions, SINDA85 documents initial (and only) timestep as "PROBLEM TIME"
                        SheetStructure_CheckPoint = "Found Problem Time"
                        ' A PROBLEM TIME seen before any solver keyword belongs to the initial
                        ' state, which is labeled Initial in TimeSteps.
                        If IsNothing(CurrForm) = True Then CurrForm = "Initial"
                        If CurrForm = "" Then CurrForm = "Initial"
                        ' Obtain the Relevant lines for the timestep, attributes, and type
                        If DebugDataset = True Then MsgBox(SheetStructure_CheckPoint)

                        If CurrForm = "TR" Then
                            OldTimeStep = NewTimeStep
                            ' Only transient blocks carry a time. The text between '=' and 'VS.',
                            ' less the character just before VS., is trimmed. Example: 'PROBLEM
                            ' TIME = 10.0 VS. ...' leaves ' 10.0 VS. ...'; IndexOf('VS.') is 6,
                            ' Substring(0, 5) is ' 10.0', and trimming gives 10.0. A line without
                            ' VS. makes the length negative, and the error handler takes over.
                            NewTimeStep = InputStr.Substring(InputStr.IndexOf("=") + 1)
                            NewTimeStep = NewTimeStep.Substring(0, NewTimeStep.IndexOf("VS.") - 1).Trim
                        End If

                        ' A change of solution kind always opens a new timestep. Within the same
                        ' kind, a steady block opens one only when the iteration count changed,
                        ' and a transient block only when the time changed.
                        If CurrForm <> OSearchDesc Then
                            OSearchDesc = CurrForm
                            ' Offset still at 0 means no data row was stored since the previous
                            ' timestep was opened. That empty slot is reused by stepping
                            ' NoTimesteps back. Example: Initial is recorded, no data follows,
                            ' then SS opens; SS overwrites TimeSteps(0) and NoTimesteps stays 1.
                            If Offset = 0 And NoTimesteps > 0 Then NoTimesteps = NoTimesteps - 1
                            If CurrForm = "SS" Then
                                TimeSteps(NoTimesteps) = CurrForm
                            ElseIf CurrForm = "Initial" Then
                                TimeSteps(NoTimesteps) = "Initial"
                            Else
                                TimeSteps(NoTimesteps) = NewTimeStep
                            End If

                            NoTimesteps = NoTimesteps + 1
                            ' NoNodes is fixed when the second timestep opens, because Offset then
                            ' holds the row count of the first. Offset restarts at 0 so the next
                            ' block appends to the rows in first-timestep order. NodesOnly keeps
                            ' Offset, since its reading stops at the second timestep.
                            If NoTimesteps = 2 Then NoNodes = Offset
                            If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                        Else
                            If CurrForm = "SS" Then
                                ' Compares the last two iteration counts read. An unchanged count
                                ' means the same steady block was printed again, so nothing is
                                ' added.
                                If LoopCt <> ONLoop Then
                                    If Offset = 0 And NoTimesteps > 0 Then NoTimesteps = NoTimesteps - 1
                                    TimeSteps(NoTimesteps) = CurrForm
                                    NoTimesteps = NoTimesteps + 1
                                    If NoTimesteps = 2 Then NoNodes = Offset
                                    If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                End If
                            ElseIf CurrForm = "TR" Then
                                ' OldTimeStep took NewTimeStep's value just before parsing, so
                                ' this compares the current time with the previous PROBLEM TIME.
                                If NewTimeStep <> OldTimeStep Then
                                    If Offset = 0 And NoTimesteps > 0 Then NoTimesteps = NoTimesteps - 1
                                    TimeSteps(NoTimesteps) = NewTimeStep
                                    NoTimesteps = NoTimesteps + 1
                                    If NoTimesteps = 2 Then NoNodes = Offset
                                    If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                End If
                            End If
                        End If

                    ElseIf InputStr Like "NUMBER OF ITERATIONS*" Then
                        ' will need to finish as well to allow for non-convergence warnings
                        SheetStructure_CheckPoint = "Found Iteration Count"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        ' ONLoop takes the previous count before LoopCt is replaced, giving the
                        ' pair that the next PROBLEM TIME compares.
                        ONLoop = LoopCt
                        LoopCt = InputStr.Substring(InputStr.IndexOf("=") + 1)
                        LoopCt = LoopCt.Substring(0, LoopCt.IndexOf("VS.") - 1).Trim
                        ' LoopCt is cut before 'VS.' in the same way as the time. ACLOLoop is the
                        ' text starting 7 characters past the start of NLOOP, which skips 'NLOOP
                        ' ='. Example: 'NLOOP = 500' gives 500.
                        ACLOLoop = InputStr.Substring(InputStr.IndexOf("NLOOP") + 7).Trim
                        If IsNumeric(ACLOLoop) = True Then
                            If IsNumeric(LoopCt) = True Then
                                ' Equal counts mean the solver used every allowed iteration. The
                                ' warning names the time and the submodel and is kept in ErrStr.
                                If CLng(LoopCt) = CLng(ACLOLoop) Then ' Solution has not converged
                                    ErrStr = ErrStr & vbCrLf & "Solution did not converge at " & NewTimeStep & " for Submodel " & OSubName
                                End If
                            End If
                        End If

                    ElseIf InputStr Like SearchStr & "######=[- ]*" OrElse _
                     InputStr Like SearchStr & " #####=[- ]*" OrElse _
                     InputStr Like SearchStr & "  ####=[- ]*" OrElse _
                     InputStr Like SearchStr & "   ###=[- ]*" OrElse _
                     InputStr Like SearchStr & "    ##=[- ]*" OrElse _
                     InputStr Like SearchStr & "     #=[- ]*" Then
                        ' Data lines are SearchStr, then a six-character right-aligned number,
                        ' then '=' and a space or minus. Example: 'T    12= 20.5' for SearchStr T.
                        ' The debug box appears only on the first line of a run of data lines,
                        ' because the checkpoint is compared before it is set.
                        If DebugDataset And SheetStructure_CheckPoint <> "Found Data Line" Then
                            MsgBox("Found Data Line")
                        End If
                        SheetStructure_CheckPoint = "Found Data Line"
                        ' Filter handling shared by the parsers. NodesOnly parses only
                        ' first-timestep lines; once a second timestep has opened, it trims
                        ' NodeList to NoNodes and stops reading. TimestepsOnly sets NoStrings to
                        ' 0, so no values are stored while timestep bookkeeping continues. Any
                        ' other value, AllData here, parses every line.
                        Select Case FilterSSTimesteps
                            Case ValidData.TimestepsOnly, ValidData.NodesOnly
                                If FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                ElseIf FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ' NoNodes was set when the second timestep opened, so this
                                    ' keeps exactly the first timestep's names.
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    NoStrings = 0
                                End If
                            Case Else
                                StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                        End Select

                        ' StrArray(0) is not used. Each entry from 1 on holds one name and one
                        ' value, split at its '='.
                        For i = 1 To NoStrings - 1 'This was originally set to 1 To NoDataLines, but had to be changed owing to some difference in execution
                            ' The first timestep creates rows in the order met, and every later
                            ' timestep appends ',value' to them.
                            If NoTimesteps = 1 Then
                                ' The key is OSubName.name. The comparisons below must build it
                                ' the same way.
                                NodeList(Offset) = OSubName & "." & StrArray(i).Substring(0, StrArray(i).IndexOf("=")).Trim
                                NodeTypeList(Offset) = NodeType
                                CSVData(Offset) = StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                Offset = Offset + 1
                            Else
                                ' Fast path: the node at the current row matches, so the output
                                ' order is unchanged from the first timestep.
                                If NodeList(Offset) = OSubName & "." & StrArray(i).Substring(0, StrArray(i).IndexOf("=")).Trim Then
                                    ' Example: row '20.5' becomes '20.5,21.0' at the second
                                    ' timestep.
                                    CSVData(Offset) = CSVData(Offset) & "," & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                    Offset = Offset + 1
                                Else
                                    'Need to check for non-uniform dimension output (Time-dependent nodal output)
                                    If CumulateNodeData = False Then
                                        MsgBox("Non Uniform output detected (i.e. the order of nodes/submodels has" & vbCrLf & _
                                               "changed from previous timesteps.  Attempting to correlate...")
                                        CumulateNodeData = True
                                    End If
                                    ' -1 marks not found. The scan below sets Offset just past a
                                    ' match, so following entries try the fast path from there.
                                    Offset = -1
                                    ' Rows fill contiguously from 0, so the first empty name ends
                                    ' the search without reading every slot.
                                    For j = 0 To NodeList.GetUpperBound(0)
                                        If NodeList(j) = OSubName & "." & StrArray(i).Substring(0, StrArray(i).IndexOf("=")).Trim Then
                                            CSVData(j) = CSVData(j) & "," & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                            Offset = j + 1
                                            Exit For
                                        ElseIf Trim(NodeList(j)) = "" Then
                                            Exit For
                                        End If
                                    Next
                                    ' A node not found in the earlier rows is reported, and its
                                    ' value is not stored.
                                    If Offset = -1 Then
                                        MsgBox("Error: Node " & OSubName & "." & StrArray(i).Substring(0, StrArray(i).IndexOf("=")).Trim & " has not been found in previous output timesteps")
                                        ' Breaks into the debugger only when one is attached;
                                        ' otherwise processing goes on.
                                        If Diagnostics.Debugger.IsAttached Then Stop
                                    End If
                                End If
                            End If
                        Next
                    End If

                Case "SINDA/G"
                    ' The SINDA/G Case inspects both the steady state and transient output keywords.  Transient keywords_OK and STDSTS have been stripped out after they are encountered
                    If InputStr Like "*SCROUT*REQUIRES*" Or InputStr Like "*SNDSNR*REQUIRES*" Or InputStr Like "*STDSTL*REQUIRES*" Or InputStr Like "*STDSTS*REQUIRES*" Or _
                     InputStr Like "*SNHOSS*REQUIRES*" Or InputStr Like "*SNHOSD*REQUIRES*" Or InputStr Like "*SHSOSS*REQUIRES*" Or InputStr Like "*SSSPM*REQUIRES*" Or _
                     InputStr Like "*SNSOR*REQUIRES*" Or InputStr Like "*SNSOR1*REQUIRES*" Then
                        ' STEADY STATE SOLUTION FOUND, SET CUrrForm STATE VARIABLE TO "SS", SAVE THE PREVIOUS SOLUTION TYPE, AND RESET OffSet COUNTER
                        SheetStructure_CheckPoint = "Found Steady Solution"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        ' Any of these routine names followed by REQUIRES marks a steady solution.
                        ' NStateFlag lets the next data line decide whether a new timestep starts.
                        OSearchDesc = CurrForm
                        CurrForm = "SS"
                        NStateFlag = True
                    ElseIf InputStr Like "*SNFRDL*REQUIRES*" Or InputStr Like "*SNFRDS*REQUIRES*" Or _
                       InputStr Like "*FWDBKL*REQUIRES*" Or InputStr Like "*FWDBKS*REQUIRES*" Or _
                       InputStr Like "*FWDBCK*REQUIRES*" Or InputStr Like "*FWBKCD*REQUIRES*" Or _
                       InputStr Like "*ATSFBK*REQUIRES*" Or InputStr Like "*SNDUFR*REQUIRES*" Or _
                       InputStr Like "*ATSDUF*REQUIRES*" Or InputStr Like "*SNADE*REQUIRES*" Or _
                       InputStr Like "*SNTSM*REQUIRES*" Or InputStr Like "*SNTSM3*REQUIRES*" Or _
                       InputStr Like "*SNTSM1*REQUIRES*" Or InputStr Like "*SNTSM4*REQUIRES*" Or _
                       InputStr Like "*TRSPM*REQUIRES*" Then
                        ' Transient routine names set CurrForm to TR; the time comes from the next
                        ' TIME line.
                        SheetStructure_CheckPoint = "Found Transient Solution"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        OSearchDesc = CurrForm
                        CurrForm = "TR"
                        NStateFlag = True
                    ElseIf InputStr Like "TIME=*" Or InputStr Like "TIME =*" Then
                        SheetStructure_CheckPoint = "Found Problem Time"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        ' Define the current TimeStep, extracting from the position following the "="
                        If CurrForm = "TR" Then
                            ' PrevStr keeps the time from two lines back. If the same TIME is
                            ' printed twice before a data line clears NStateFlag, OldTimeStep is
                            ' put back, so the data line still sees the time as changed from the
                            ' last one recorded.
                            PrevStr = OldTimeStep
                            OldTimeStep = NewTimeStep
                            NewTimeStep = InputStr.Substring(InputStr.IndexOf("=") + 1)
                            ' The time is the text after '=', from its second character up to the
                            ' first comma. Example: 'TIME = 5.0, ...' leaves ' 5.0, ...';
                            ' IndexOf(',') is 4 and Substring(1, 3) gives 5.0. Without a comma,
                            ' the error handler takes over.
                            NewTimeStep = NewTimeStep.Substring(1, NewTimeStep.IndexOf(",") - 1).Trim
                            If NStateFlag And NewTimeStep = OldTimeStep Then OldTimeStep = PrevStr
                        End If
                        NStateFlag = True
                    ElseIf InputStr Like "*NLOOP =*" Then
                        ' will need to finish as well to allow for non-convergence warnings
                        SheetStructure_CheckPoint = "Found Iteration Max"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        ' The iteration limit is the whole text after '='.
                        ACLOLoop = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                    ElseIf InputStr Like "LOOPCT=*" Then
                        ' this may also need to be present in SINDA/Fluint
                        SheetStructure_CheckPoint = "Found Iteration Count"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        ' The same two-back guard as for TIME keeps ONLoop distinct from LoopCt
                        ' when a LOOPCT line repeats before data is read.
                        PrevStr = ONLoop
                        ONLoop = LoopCt
                        LoopCt = InputStr.Substring(InputStr.IndexOf("=") + 1)
                        ' Example: 'LOOPCT= 12, ...' leaves ' 12, ...' after '=', and Substring(1,
                        ' 2) gives 12.
                        LoopCt = LoopCt.Substring(1, LoopCt.IndexOf(",") - 1).Trim
                        If NStateFlag And LoopCt = ONLoop Then ONLoop = PrevStr
                        NStateFlag = True
                        If IsNumeric(ACLOLoop) = True Then
                            If IsNumeric(LoopCt) = True Then
                                ' Unlike the SINDA85 warning, this one names no submodel, because
                                ' OSubName is not set in this format.
                                If CLng(LoopCt) = CLng(ACLOLoop) Then ' Solution has not converged
                                    ErrStr = ErrStr & vbCrLf & "Solution did not converge at " & NewTimeStep
                                End If
                            End If
                        End If
                    ElseIf InputStr Like SearchStr & "####### =*" OrElse InputStr Like SearchStr & " ###### =*" OrElse _
                     InputStr Like SearchStr & "  ##### =*" OrElse InputStr Like SearchStr & "   #### =*" OrElse _
                     InputStr Like SearchStr & "    ### =*" OrElse InputStr Like SearchStr & "     ## =*" OrElse _
                     InputStr Like SearchStr & "      # =*" OrElse InputStr Like SearchStr & "#######=*" OrElse _
                     InputStr Like SearchStr & " ######=*" OrElse InputStr Like SearchStr & "  #####=*" OrElse _
                     InputStr Like SearchStr & "   ####=*" OrElse InputStr Like SearchStr & "    ###=*" OrElse _
                     InputStr Like SearchStr & "     ##=*" OrElse InputStr Like SearchStr & "      #=*" OrElse _
                     InputStr Like SearchStr & "########=*" OrElse InputStr Like SearchStr & "[ -]#######=*" OrElse _
                     InputStr Like SearchStr & " [ -]######=*" OrElse InputStr Like SearchStr & "  [ -]#####=*" OrElse _
                     InputStr Like SearchStr & "   [ -]####=*" OrElse InputStr Like SearchStr & "    [ -]###=*" OrElse _
                     InputStr Like SearchStr & "     [ -]##=*" OrElse InputStr Like SearchStr & "      [ -]#=*" _
                     Then
                        ' Only duplicate line written out if NSTATE=1 and the line has not already been written
                        If DebugDataset And SheetStructure_CheckPoint <> "Found Data Line" Then
                            MsgBox("Found Data Line")
                        End If
                        ' Data lines are SearchStr, then a seven- or eight-character number field
                        ' that may begin with a space or minus, then '=' or ' ='. The number field
                        ' is right-aligned, so the leading spaces are part of each pattern.
                        SheetStructure_CheckPoint = "Found Data Line"
                        ' Timestep bookkeeping runs only on the first data line after a marker. A
                        ' new solution kind always opens a timestep. A repeated steady block needs
                        ' a changed iteration count, and a repeated transient block needs a
                        ' changed time. Unlike SINDA85, an empty timestep slot is not reused.
                        If NStateFlag Then
                            If CurrForm <> OSearchDesc Then
                                ' Fill CheckVal with values for the preceding timestep, before converting to the named timestep
                                OSearchDesc = CurrForm
                                ONLoop = LoopCt
                                OldTimeStep = NewTimeStep
                                If CurrForm = "SS" Then
                                    TimeSteps(NoTimesteps) = CurrForm
                                Else
                                    TimeSteps(NoTimesteps) = NewTimeStep
                                End If

                                NoTimesteps = NoTimesteps + 1
                                If NoTimesteps = 2 Then NoNodes = Offset
                                If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                NStateFlag = False
                            Else
                                If CurrForm = "SS" Then
                                    If LoopCt <> ONLoop Then
                                        ONLoop = LoopCt
                                        TimeSteps(NoTimesteps) = CurrForm
                                        NoTimesteps = NoTimesteps + 1
                                        If NoTimesteps = 2 Then NoNodes = Offset
                                        If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                    End If
                                    NStateFlag = False
                                ElseIf CurrForm = "TR" Then
                                    If NewTimeStep <> OldTimeStep Then
                                        OldTimeStep = NewTimeStep
                                        TimeSteps(NoTimesteps) = NewTimeStep
                                        NoTimesteps = NoTimesteps + 1
                                        If NoTimesteps = 2 Then NoNodes = Offset
                                        If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                    End If
                                    NStateFlag = False
                                End If
                            End If
                        End If
                        Select Case FilterSSTimesteps
                            Case ValidData.TimestepsOnly, ValidData.NodesOnly
                                If FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                ElseIf FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    NoStrings = 0
                                End If
                            Case Else
                                StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                        End Select

                        For i = 1 To NoStrings - 1
                            If NoTimesteps = 1 Then
                                ' The first timestep records names as they appear, with no
                                ' submodel prefix.
                                NodeList(Offset) = StrArray(i).Substring(0, StrArray(i).IndexOf("=")).Trim
                                ' For G, a leading minus on the name marks a radiative conductor,
                                ' R; otherwise the type is L. For other parameters NodeTypeList is
                                ' left empty.
                                If SourceParameter = "G" Then
                                    ' If the node name starts with "-", then it is a radiative conductor
                                    If NodeList(Offset) Like "[-]*" Then
                                        NodeTypeList(Offset) = "R"
                                    Else
                                        NodeTypeList(Offset) = "L"
                                    End If
                                End If
                                ' The minus is removed only after the type has been taken from it.
                                ' Example: '-101' gives name 101 and type R.
                                If NodeList(Offset).Substring(0, 1) = "-" Then NodeList(Offset) = NodeList(Offset).Substring(1)
                                CSVData(Offset) = StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                Offset = Offset + 1
                            Else
                                ' Later timesteps rely on the same order and do not check names.
                                CSVData(Offset) = CSVData(Offset) & "," & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                Offset = Offset + 1
                            End If
                        Next 'i
                    End If

                Case "ESABLK"
                    ' SOLVIT anywhere in a line marks a steady solution, and SLFWBK a transient
                    ' one.
                    If InputStr Like "*SOLVIT*" Then
                        '  "Found Steady Solution"
                        OSearchDesc = CurrForm
                        CurrForm = "SS"
                        NStateFlag = True
                    ElseIf InputStr Like "*SLFWBK*" Then
                        OSearchDesc = CurrForm
                        CurrForm = "TR"
                        NStateFlag = True
                        ' Only a line that both contains SLFWBK and starts with 'TIMEN =' reads
                        ' the time here; other TIMEN lines are handled by the next branch.
                        If InputStr Like "TIMEN =*" Then
                            If CurrForm = "TR" Then
                                OldTimeStep = NewTimeStep
                                NewTimeStep = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                                If IsNumeric(NewTimeStep) = False Then
                                    ' A time followed by more text is cut at the first space,
                                    ' keeping only the leading number.
                                    NewTimeStep = NewTimeStep.Substring(0, NewTimeStep.IndexOf(" "))
                                End If
                                ' Rows written through FirstTimeStepIndex are folded into Offset,
                                ' so the next submodel or timestep block continues after them.
                                Offset = Offset + FirstTimeStepIndex
                                FirstTimeStepIndex = 0
                            End If
                        End If
                    ElseIf InputStr Like "TIMEN =*" Then
                        ' Define the current TimeStep, extracting from the position following the "="
                        ' Note that ESATAN distinguishes between the current search timestep (TIME) and the local time (TIMEN)
                        If CurrForm = "TR" Then
                            OldTimeStep = NewTimeStep
                            ' Here the time text is used whole, only trimmed; unlike the SLFWBK
                            ' branch, trailing text is not cut.
                            NewTimeStep = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                            Offset = Offset + FirstTimeStepIndex
                            FirstTimeStepIndex = 0
                        End If

                        NStateFlag = True
                        ' A TIMEN seen before any solution keyword starts a transient run.
                        ' Clearing OSearchDesc makes the next data line open a new timestep.
                        If CurrForm = "" Then
                            CurrForm = "TR"
                            OSearchDesc = ""
                        End If
                    ElseIf InputStr.ToUpper Like "+[A-Z]*" Then
                        ' A plus sign followed by a name starts a submodel, and the name is kept
                        ' in OSubName. QEntity is cleared so that the first entity of the new
                        ' submodel is recorded again.
                        OSubName = InputStr.Substring(1)
                        ' With Q[RAISE], rows written through FirstTimeStepIndex are folded into
                        ' Offset, so this submodel's rows follow the previous one's.
                        If SearchStr = "Q[RAISE]" Then Offset = Offset + FirstTimeStepIndex
                        QEntity = ""
                    ElseIf InputStr Like "BLOCK OUTPUT WITH ZENTS*" Then
                        ' capture the Output values
                        BuiltInString = InputStr.Substring(InputStr.IndexOf("'"))
                        BuiltInString = BuiltInString.Substring(0, BuiltInString.Length - 2)
                    ElseIf InputStr Like "VALUES FOR ENTITY Q*" Then
                        ' added check for q[RAISE] sourceparameter...it requires ARRAY ZENTS=ON output
                        If SearchStr = "Q[RAISE]" Then FirstTimeStepIndex = 0
                        If QEntity = "" Then
                            ' QEntity keeps the first entity name seen in the submodel: two
                            ' characters starting at the Q, such as QS. In later timesteps that
                            ' entity starts a new field, and the others are added into it.
                            QEntity = InputStr.Trim.Substring(InputStr.Trim.IndexOf("Q"), 2)
                        End If

                    ElseIf InputStr Like SearchStr & "#* = *" OrElse InputStr Like SearchStr & " #* = *" OrElse _
                     InputStr Like SearchStr & "  #* = *" OrElse InputStr Like SearchStr & "   #* = *" OrElse _
                     InputStr Like SearchStr & "    #* = *" OrElse InputStr Like SearchStr & "     #* = *" OrElse _
                     InputStr Like SearchStr & "      #* = *" OrElse InputStr Like SearchStr & "       #* = *" Then

                        ' Matches SearchStr, up to seven spaces, a digit, then ' = '. With
                        ' Q[RAISE], SearchStr is set to the line's first two characters, such as
                        ' QS, for the ParseString call and restored afterwards. The split needs
                        ' the actual entity name rather than the pattern.
                        Select Case FilterSSTimesteps
                            Case ValidData.TimestepsOnly, ValidData.NodesOnly
                                If FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    If SearchStr = "Q[RAISE]" Then
                                        SearchStr = InputStr.Trim.Substring(0, 2)
                                        StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                        SearchStr = "Q[RAISE]"
                                    Else
                                        StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                    End If
                                ElseIf FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    NoStrings = 0
                                End If
                            Case Else
                                If SearchStr = "Q[RAISE]" Then
                                    SearchStr = InputStr.Trim.Substring(0, 2)
                                    StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                    SearchStr = "Q[RAISE]"
                                Else
                                    StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                End If
                        End Select

                        ' Same bookkeeping as SINDA/G, except that within a transient block every
                        ' first data line after a marker opens a new timestep, without comparing
                        ' times.
                        If NStateFlag Then
                            If CurrForm <> OSearchDesc Then
                                OSearchDesc = CurrForm
                                ONLoop = LoopCt
                                OldTimeStep = NewTimeStep

                                'Ok...this is a weak patch for output at times that actually have a numeric time, but actually
                                'correspond to the "SS" solution type.  Instead of checking for values below NoTimesteps, this patch
                                'checks for lines, and if the line is SS, it will patch it...
                                If CurrForm = "SS" Then
                                    TimeSteps(NoTimesteps) = CurrForm
                                Else
                                    TimeSteps(NoTimesteps) = NewTimeStep
                                End If

                                NoTimesteps = NoTimesteps + 1
                                If NoTimesteps = 2 Then NoNodes = Offset
                                If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                NStateFlag = False
                            Else
                                If CurrForm = "SS" Then
                                    If LoopCt <> ONLoop Then
                                        ONLoop = LoopCt
                                        TimeSteps(NoTimesteps) = CurrForm
                                        NoTimesteps = NoTimesteps + 1
                                        If NoTimesteps = 2 Then NoNodes = Offset
                                        If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                    End If
                                    NStateFlag = False
                                ElseIf CurrForm = "TR" Then
                                    OldTimeStep = NewTimeStep
                                    TimeSteps(NoTimesteps) = NewTimeStep
                                    NoTimesteps = NoTimesteps + 1
                                    If NoTimesteps = 2 Then NoNodes = Offset
                                    If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                    NStateFlag = False
                                End If
                            End If
                        End If
                        For i = 1 To NoStrings - 1
                            If NoTimesteps = 1 Then
                                ' The name is the text before '=' less one more character, the
                                ' space of ' = '.
                                NodeList(Offset + FirstTimeStepIndex) = StrArray(i).Substring(0, StrArray(i).IndexOf("=") - 1).Trim
                                ' Q[RAISE] sums entities. The first one met in a timestep fills
                                ' each empty slot, later ones add to it, and FirstTimeStepIndex
                                ' steps one slot per entry. Example: QS stores 2.0 in a slot, then
                                ' QA adds 1.5, giving 3.5.
                                If SearchStr = "Q[RAISE]" Then
                                    If CSVData(Offset + FirstTimeStepIndex) = "" Then
                                        CSVData(Offset + FirstTimeStepIndex) = StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                        FirstTimeStepIndex = FirstTimeStepIndex + 1
                                    Else
                                        ' A non-numeric value is reported and not added.
                                        If Not IsNumeric(StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim) Then
                                            MsgBox("Non Numeric value detected in Output..." & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim)
                                        Else
                                            TempCSVData = CSVData(Offset + FirstTimeStepIndex)
                                            ' CSng converts both parts, so the sum is computed at
                                            ' single precision and the assignment turns it back
                                            ' into text.
                                            CSVData(Offset + FirstTimeStepIndex) = CSng(TempCSVData) + CSng(StrArray(i).Substring(StrArray(i).IndexOf("=") + 1))
                                            FirstTimeStepIndex = FirstTimeStepIndex + 1
                                        End If
                                    End If
                                Else
                                    CSVData(Offset) = StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                    Offset = Offset + 1
                                End If
                            Else
                                ' In later timesteps, the submodel's first entity starts a new
                                ' field, and every other entity is added into that last field.
                                If SearchStr = "Q[RAISE]" Then
                                    If InputStr.Trim.Substring(0, 2) = QEntity Then
                                        CSVData(Offset + FirstTimeStepIndex) = CSVData(Offset + FirstTimeStepIndex) & "," & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                        FirstTimeStepIndex = FirstTimeStepIndex + 1
                                    Else
                                        If Not IsNumeric(StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim) Then
                                            MsgBox("Non Numeric value detected in Output..." & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim)
                                        Else
                                            TempCSVData = CSVData(Offset + FirstTimeStepIndex)
                                            ' The last field is cut off and replaced by its sum
                                            ' with the new value. Example: '1.0,2.0' plus 0.5
                                            ' takes the '2.0' after the last comma, leaves '1.0,',
                                            ' and appends 2.5, giving '1.0,2.5'. InStrRev is
                                            ' 1-based, so used as a 0-based start it skips the
                                            ' comma.
                                            TempCSVData = TempCSVData.Substring(InStrRev(TempCSVData, ","))
                                            CSVData(Offset + FirstTimeStepIndex) = CSVData(Offset + FirstTimeStepIndex).Substring(0, CSVData(Offset + FirstTimeStepIndex).Length - 1 * TempCSVData.Length)
                                            CSVData(Offset + FirstTimeStepIndex) = CSVData(Offset + FirstTimeStepIndex) & CSng(TempCSVData) + CSng(StrArray(i).Substring(StrArray(i).IndexOf("=") + 1))
                                            FirstTimeStepIndex = FirstTimeStepIndex + 1
                                        End If
                                    End If
                                Else
                                    ' Other parameters append one field per entry, in
                                    ' first-timestep order.
                                    CSVData(Offset) = CSVData(Offset) & "," & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                    Offset = Offset + 1
                                End If
                            End If
                        Next '(i)

                        ' Since only one of the two find strings given above for ESABLK and ESATBL is found,
                        ' need to add code to inspect NoStrings with NoDataLines...
                    ElseIf InputStr.Trim Like SearchStr & "(*,*)* = *" OrElse _
                     InputStr.Trim Like SearchStr & "(*,*,*)* = *" _
                     Then

                        ' Matches array lines: a name with two or three indices in parentheses,
                        ' then ' = '. Both Q[RAISE] and G[LR] are swapped for the line's first two
                        ' characters for the split, then restored.
                        Select Case FilterSSTimesteps
                            Case ValidData.TimestepsOnly, ValidData.NodesOnly
                                If FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    If SearchStr = "Q[RAISE]" Then
                                        SearchStr = InputStr.Trim.Substring(0, 2)
                                        StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                        SearchStr = "Q[RAISE]"
                                    ElseIf SearchStr = "G[LR]" Then
                                        SearchStr = InputStr.Trim.Substring(0, 2)
                                        StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                        SearchStr = "G[LR]"
                                    Else
                                        StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                    End If
                                ElseIf FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    NoStrings = 0
                                End If
                            Case Else
                                If SearchStr = "Q[RAISE]" Then
                                    SearchStr = InputStr.Trim.Substring(0, 2)
                                    StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                    SearchStr = "Q[RAISE]"
                                ElseIf SearchStr = "G[LR]" Then
                                    SearchStr = InputStr.Trim.Substring(0, 2)
                                    StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                    SearchStr = "G[LR]"
                                Else
                                    StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                End If
                        End Select

                        ' Same timestep bookkeeping as the scalar ESABLK lines.
                        If NStateFlag Then
                            If CurrForm <> OSearchDesc Then
                                OSearchDesc = CurrForm
                                ONLoop = LoopCt
                                OldTimeStep = NewTimeStep

                                If CurrForm = "SS" Then
                                    TimeSteps(NoTimesteps) = CurrForm
                                Else
                                    TimeSteps(NoTimesteps) = NewTimeStep
                                End If

                                NoTimesteps = NoTimesteps + 1
                                If NoTimesteps = 2 Then NoNodes = Offset
                                If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                NStateFlag = False
                            Else
                                If CurrForm = "SS" Then
                                    If LoopCt <> ONLoop Then
                                        ONLoop = LoopCt
                                        TimeSteps(NoTimesteps) = CurrForm
                                        NoTimesteps = NoTimesteps + 1
                                        If NoTimesteps = 2 Then NoNodes = Offset
                                        If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                    End If
                                    NStateFlag = False
                                ElseIf CurrForm = "TR" Then
                                    OldTimeStep = NewTimeStep
                                    TimeSteps(NoTimesteps) = NewTimeStep
                                    NoTimesteps = NoTimesteps + 1
                                    If NoTimesteps = 2 Then NoNodes = Offset
                                    If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                    NStateFlag = False
                                End If
                            End If
                        End If

                        ' GL lines are linear conductors. Any other match, including Q array
                        ' lines, is typed R.
                        If InputStr.Trim Like "GL*" Then
                            NodeType = "L"
                        Else
                            NodeType = "R"
                        End If

                        For i = 1 To NoStrings - 1
                            ' The index text before ' =' is split at its commas into IntBuffer
                            ' fields.
                            TempStr = StrArray(i).Substring(0, StrArray(i).IndexOf("=") - 1).Trim
                            VarArray = ParseString(TempStr, ",", IntBuffer, True)
                            ' Need to check VarArray for correct dimension (1 for G[LR], 2-3 for Q[raise)
                            VarArray(0) = VarArray(0).Substring(1)
                            ' Indices qualified by a colon keep only the text after the last
                            ' colon. InStrRev is 1-based, so used as a 0-based start it skips the
                            ' colon. Example: 'Z3:5' gives 5.
                            If VarArray(0).IndexOf(":") <> -1 Then VarArray(0) = VarArray(0).Substring(InStrRev(VarArray(0), ":"))
                            If VarArray(1).IndexOf(":") <> -1 Then VarArray(1) = VarArray(1).Substring(InStrRev(VarArray(1), ":"))
                            If IntBuffer = 2 Then VarArray(1) = VarArray(1).Substring(0, VarArray(1).Length - 1)
                            If Not IsNumeric(VarArray(0)) Or Not IsNumeric(VarArray(1)) Then Stop
                            ' Only pairs whose first index is below the second are stored, so a
                            ' conductor printed for both directions is kept once. Example: (5,7)
                            ' is kept and (7,5) is skipped.
                            If CInt(VarArray(0)) < CInt(VarArray(1)) Then
                                If NoTimesteps = 1 Then
                                    ' The stored name is the full text before ' =', Z keys
                                    ' included; the keys are replaced after reading ends.
                                    NodeList(Offset + FirstTimeStepIndex) = StrArray(i).Substring(0, StrArray(i).IndexOf("=") - 1).Trim
                                    NodeTypeList(Offset + FirstTimeStepIndex) = NodeType
                                    If SearchStr = "Q[RAISE]" Then
                                        If CSVData(Offset + FirstTimeStepIndex) = "" Then
                                            CSVData(Offset + FirstTimeStepIndex) = StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                            FirstTimeStepIndex = FirstTimeStepIndex + 1
                                        Else
                                            If Not IsNumeric(StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim) Then
                                                MsgBox("Non Numeric value detected in Output..." & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim)
                                            Else
                                                TempCSVData = CSVData(Offset + FirstTimeStepIndex)
                                                CSVData(Offset + FirstTimeStepIndex) = CSng(TempCSVData) + CSng(StrArray(i).Substring(StrArray(i).IndexOf("=") + 1))
                                                FirstTimeStepIndex = FirstTimeStepIndex + 1
                                            End If
                                        End If
                                    Else
                                        CSVData(Offset) = StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                        Offset = Offset + 1
                                    End If
                                Else
                                    If SearchStr = "Q[RAISE]" Then
                                        If InputStr.Trim.Substring(0, 2) = QEntity Then
                                            CSVData(Offset + FirstTimeStepIndex) = CSVData(Offset + FirstTimeStepIndex) & "," & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                            FirstTimeStepIndex = FirstTimeStepIndex + 1
                                        Else
                                            If Not IsNumeric(StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim) Then
                                                MsgBox("Non Numeric value detected in Output..." & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim)
                                            Else
                                                TempCSVData = CSVData(Offset + FirstTimeStepIndex)
                                                TempCSVData = TempCSVData.Substring(InStrRev(TempCSVData, ","))
                                                CSVData(Offset + FirstTimeStepIndex) = CSVData(Offset + FirstTimeStepIndex).Substring(0, CSVData(Offset + FirstTimeStepIndex).Length - 1 * TempCSVData.Length)
                                                CSVData(Offset + FirstTimeStepIndex) = CSVData(Offset + FirstTimeStepIndex) & CSng(TempCSVData) + CSng(StrArray(i).Substring(StrArray(i).IndexOf("=") + 1))
                                                FirstTimeStepIndex = FirstTimeStepIndex + 1
                                            End If
                                        End If
                                    Else
                                        CSVData(Offset) = CSVData(Offset) & "," & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                        Offset = Offset + 1
                                    End If
                                End If
                            End If
                        Next i

                    ElseIf InputStr Like "Z# =*" Or _
                            InputStr Like "Z## =*" Or _
                            InputStr Like "Z### =*" Or _
                            InputStr Like "Z#### =*" Then
                        ' A key line such as 'Z12 =' is stored without its last character and
                        ' trimmed, giving Z12. The next line, from its third character, is stored
                        ' after it as the key's path. Keys are collected only in the first
                        ' timestep, but the second line is always consumed.
                        If NoTimesteps = 1 Then
                            RowCt = RowCt + 1
                            ' CellFileList grows to 20 slots past the current row when it is full.
                            If RowCt > (CellFileList.GetUpperBound(0)) Then
                                ReDim Preserve CellFileList(RowCt + 20)
                            End If
                            ' Store Codes to Name Variables
                            CellFileList(RowCt) = InputStr.Substring(0, InputStr.Trim.Length - 1).Trim
                        End If
                        ' A simple hack to capture the Multiline Nodes

                        InputStr = Thermal85File.ReadLine
                        ' Accumulate Percent Read
                        If IsNothing(InputStr) = True Then Exit Do
                        PercentRead = PercentRead + InputStr.Length + 2
                        InputStr = InputStr.Trim
                        If NoTimesteps = 1 Then
                            RowCt = RowCt + 1
                            If RowCt > (CellFileList.GetUpperBound(0)) Then
                                ReDim Preserve CellFileList(RowCt + 20)
                            End If
                            ' Store Codes to Name Variables
                            CellFileList(RowCt) = InputStr.Substring(2).Trim
                        End If
                    End If

                Case "ESATBL"
                    ' Solution markers, TIMEN lines and entity lines are handled as in ESABLK.
                    If InputStr Like "*SOLVIT*" Then
                        OSearchDesc = CurrForm
                        CurrForm = "SS"
                        NStateFlag = True
                    ElseIf InputStr Like "*SLFWBK*" Then
                        OSearchDesc = CurrForm
                        CurrForm = "TR"
                        NStateFlag = True
                        If InputStr Like "TIMEN =*" Then
                            If CurrForm = "TR" Then
                                OldTimeStep = NewTimeStep
                                NewTimeStep = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                                If IsNumeric(NewTimeStep) = False Then NewTimeStep = NewTimeStep.Substring(0, NewTimeStep.IndexOf(" "))
                                Offset = Offset + FirstTimeStepIndex
                                FirstTimeStepIndex = 0
                            End If
                        End If
                    ElseIf InputStr Like "TIMEN =*" Then
                        If CurrForm = "TR" Then
                            OldTimeStep = NewTimeStep
                            NewTimeStep = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                            Offset = Offset + FirstTimeStepIndex
                            FirstTimeStepIndex = 0
                        End If
                        NStateFlag = True
                        If CurrForm = "" Then
                            CurrForm = "TR"
                            OSearchDesc = ""
                        End If
                    ElseIf InputStr.ToUpper Like "+[A-Z]*" Then
                        OSubName = InputStr.Substring(1)
                        ' Unlike ESABLK, every submodel line folds FirstTimeStepIndex into Offset
                        ' and restarts it, since every table row is written through it.
                        Offset = Offset + FirstTimeStepIndex
                        FirstTimeStepIndex = 0
                        QEntity = ""
                    ElseIf InputStr Like "TABLE OUTPUT WITH ZENTS*" Then
                        ' ZENTS names the values in each table row. Example: "TABLE OUTPUT WITH
                        ' ZENTS = 'T,QS,L'" keeps 'T,QS,L' from the first apostrophe on.
                        ' Substring(1, length - 2) drops both apostrophes to give T,QS,L, and the
                        ' split gives NoZents 3.
                        BuiltInString = InputStr.Substring(InputStr.IndexOf("'"))
                        BuiltInString = BuiltInString.Substring(1, BuiltInString.Length - 2)
                        ZentsArray = ParseString(BuiltInString, ",", NoZents, True)
                        ' Tables met before any solution marker belong to the initial state and
                        ' are labeled Initial.
                        If CurrForm = "" Then
                            OSearchDesc = CurrForm
                            CurrForm = "Initial"
                            NStateFlag = True
                        End If
                    ElseIf InputStr.Substring(0, 1) = "1" And InputStr.Trim = "1" Then
                        ' Skip the page header lines
                        For i = 1 To 2
                            ' After a page-break line holding only '1', the next two lines are
                            ' read and dropped untrimmed, which skips the page header.
                            InputStr = Thermal85File.ReadLine
                            If IsNothing(InputStr) Then Exit Do
                            PercentRead = PercentRead + InputStr.Length + 2
                        Next
                    ElseIf LastSourceLine Like "       NODE*" Then
                        ' Store the column headers of the table
                        OldHeaderStr = HeaderStr
                        ' The untrimmed current line is tested, so a header row is one that starts
                        ' with seven spaces and NODE.
                        HeaderStr = ""
                        ' Each run of spaces becomes one comma. Example: 'NODE   T    QS' becomes
                        ' 'NODE,T,QS', giving NoColumns 3.
                        For i = 0 To InputStr.Length - 1
                            If InputStr.Substring(i, 1) = " " Then
                                If HeaderStr.Substring(HeaderStr.Length - 1) <> "," Then HeaderStr = HeaderStr & ","
                            Else
                                HeaderStr = HeaderStr & InputStr.Substring(i, 1)
                            End If
                        Next
                        HeaderArray = ParseString(HeaderStr, ",", NoColumns, True)
                        ' A header that differs from the previous table's restarts the row index.
                        ' Tables with the same header continue numbering rows where the last one
                        ' stopped.
                        If HeaderStr <> OldHeaderStr Then FirstTimeStepIndex = 0
                        ' The body is read only when the line after the header is blank. That
                        ' blank line is consumed here, so the blank check at the top of the loop
                        ' does not reset DoDataLine.
                        DoDataLine = True
                        InputStr = Thermal85File.ReadLine
                        If IsNothing(InputStr) Then Exit Do
                        PercentRead = PercentRead + InputStr.Length + 2
                        InputStr = InputStr.Trim
                        If InputStr <> "" Then DoDataLine = False
                    ElseIf InputStr Like "VALUES FOR ENTITY Q*" Then
                        If SearchStr = "Q[RAISE]" Then FirstTimeStepIndex = 0
                        If QEntity = "" Then
                            QEntity = InputStr.Trim.Substring(InputStr.Trim.IndexOf("Q"), 2)
                        End If
                    ElseIf InputStr = "" Then
                    ElseIf BuiltInString <> "" AndAlso InputStr.IndexOf(" ") <> -1 AndAlso IsNumeric(InputStr.Substring(0, InputStr.IndexOf(" "))) Then
                        ' Table rows are taken only after a ZENTS line has been seen, and only
                        ' when their first token, the node number, is numeric.
                        If DoDataLine Then
                            ' Only the stopping check matters here: NodesOnly trims NodeList and
                            ' stops reading once a second timestep has opened.
                            Select Case FilterSSTimesteps
                                Case ValidData.TimestepsOnly, ValidData.NodesOnly
                                    If FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    ElseIf FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps > 1 Then
                                        ReDim Preserve NodeList(NoNodes - 1)
                                        Exit Do
                                    Else
                                        NoStrings = 0
                                    End If
                            End Select

                            ' Separate the node number from the rest of the line
                            For i = 0 To InputStr.Length - 1
                                If InputStr.Substring(i, 1) = " " Then
                                    ' NodeLabel is the text before the first space, the node
                                    ' number; the rest of the row stays in InputStr.
                                    NodeLabel = InputStr.Substring(0, i)
                                    Exit For
                                End If
                            Next
                            If NodeLabel <> "" Then
                                InputStr = InputStr.Substring(NodeLabel.Length).Trim
                            Else
                                Stop
                            End If

                            ' A LABEL column may contain spaces, so runs of spaces cannot simply
                            ' become separators. ZENTS starting with L puts the label first, so
                            ' fields are taken from the right; ending with L, from the left;
                            ' otherwise from both ends. Fields become '|'-separated with the label
                            ' kept whole.
                            If BuiltInString Like "*L*" And HeaderStr Like "*LABEL*" Then
                                LabelName = ""
                                LabelValue = ""
                                PrevStr = ""
                                If BuiltInString Like "L*" Then
                                    EndLabel = ""
                                    ColIdx = NoColumns - 1
                                    ' Walks back from the end, collecting characters. Each run of
                                    ' spaces adds one '|' and moves ColIdx one column left, until
                                    ' that column is LABEL. Example: header NODE,LABEL,T,QS and
                                    ' row 'my part 20.5 1.2' give 'my part|20.5|1.2'.
                                    For i = InputStr.Length - 1 To 0 Step -1
                                        If InputStr.Substring(i, 1) = " " Then
                                            If EndLabel.Substring(0, 1) <> "|" Then
                                                EndLabel = "|" & EndLabel
                                                ColIdx = ColIdx - 1
                                            End If
                                            If HeaderArray(ColIdx) = "LABEL" Then
                                                LabelStart = 0
                                                LabelEnd = i
                                                Exit For
                                            End If
                                        Else
                                            EndLabel = InputStr.Substring(i, 1) & EndLabel
                                        End If
                                    Next
                                    TempCSVData = InputStr.Substring(0, LabelEnd).Trim & EndLabel
                                ElseIf BuiltInString Like "*L" Then
                                    StartLabel = ""
                                    ColIdx = 1
                                    ' Walks forward. Each run of spaces adds one '|' and moves
                                    ' ColIdx right until it reaches LABEL, whose text is all that
                                    ' remains. Example: header NODE,T,LABEL and row '20.5 my part'
                                    ' give '20.5|my part'.
                                    For i = 0 To InputStr.Length - 1
                                        If InputStr.Substring(i, 1) = " " Then
                                            If StartLabel.Substring(StartLabel.Length - 1, 1) <> "|" Then
                                                StartLabel = StartLabel & "|"
                                                ColIdx = ColIdx + 1
                                            End If
                                            If HeaderArray(ColIdx) = "LABEL" Then
                                                LabelStart = i
                                                LabelEnd = InputStr.Length - 1
                                                Exit For
                                            End If
                                        Else
                                            StartLabel = StartLabel & InputStr.Substring(i, 1)
                                        End If
                                    Next
                                    TempCSVData = StartLabel & InputStr.Substring(LabelStart).Trim
                                Else
                                    StartLabel = ""
                                    ColIdx = 1
                                    ' Label in the middle: the forward walk finds where the label
                                    ' starts, the backward walk finds where it ends, and the three
                                    ' parts are joined.
                                    For i = 0 To InputStr.Length - 1
                                        If InputStr.Substring(i, 1) = " " Then
                                            If StartLabel.Substring(StartLabel.Length - 1, 1) <> "|" Then
                                                StartLabel = StartLabel & "|"
                                                ColIdx = ColIdx + 1
                                            End If
                                            If HeaderArray(ColIdx) = "LABEL" Then
                                                LabelStart = i
                                                LabelEnd = InputStr.Length - 1
                                                Exit For
                                            End If
                                        Else
                                            StartLabel = StartLabel & InputStr.Substring(i, 1)
                                        End If
                                    Next
                                    EndLabel = ""
                                    ColIdx = NoColumns - 1
                                    For i = InputStr.Length - 1 To 0 Step -1
                                        If InputStr.Substring(i, 1) = " " Then
                                            If EndLabel.Substring(0, 1) <> "|" Then
                                                EndLabel = "|" & EndLabel
                                                ColIdx = ColIdx - 1
                                            End If
                                            If HeaderArray(ColIdx) = "LABEL" Then
                                                LabelEnd = i
                                                Exit For
                                            End If
                                        Else
                                            EndLabel = InputStr.Substring(i, 1) & EndLabel
                                        End If
                                    Next
                                    TempCSVData = StartLabel & InputStr.Substring(LabelStart, LabelEnd - LabelStart).Trim & EndLabel
                                End If
                            Else
                                TempCSVData = ""
                                ' Without a label, each run of spaces becomes one '|'. Example:
                                ' '20.5   1.2' gives '20.5|1.2'.
                                For i = 0 To InputStr.Length - 1
                                    If InputStr.Substring(i, 1) = " " Then
                                        If TempCSVData.Substring(TempCSVData.Length - 1, 1) <> "|" Then
                                            TempCSVData = TempCSVData & "|"
                                            ColIdx = ColIdx - 1
                                        End If
                                    Else
                                        TempCSVData = TempCSVData & InputStr.Substring(i, 1)
                                    End If
                                Next
                            End If

                            ' This bookkeeping runs before the row is stored, so the row that opens
                            ' a new timestep is stored with the new count and slot.
                            If NStateFlag Then
                                If CurrForm <> OSearchDesc Then
                                    OSearchDesc = CurrForm
                                    ONLoop = LoopCt
                                    OldTimeStep = NewTimeStep

                                    'Ok...this is a weak patch for output at times that actually have a numeric time, but actually
                                    'correspond to the "SS" solution type.  Instead of checking for values below NoTimesteps, this patch
                                    'checks for lines, and if the line is SS, it will patch it...
                                    If CurrForm = "SS" Or CurrForm = "Initial" Then
                                        TimeSteps(NoTimesteps) = CurrForm
                                    Else
                                        TimeSteps(NoTimesteps) = NewTimeStep
                                    End If

                                    NoTimesteps = NoTimesteps + 1
                                    If NoTimesteps = 2 Then NoNodes = Offset
                                    If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                    NStateFlag = False
                                Else
                                    If CurrForm = "SS" Then
                                        If LoopCt <> ONLoop Then
                                            ONLoop = LoopCt
                                            TimeSteps(NoTimesteps) = CurrForm
                                            NoTimesteps = NoTimesteps + 1
                                            If NoTimesteps = 2 Then NoNodes = Offset
                                            If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                        End If
                                        NStateFlag = False
                                    ElseIf CurrForm = "TR" Then
                                        OldTimeStep = NewTimeStep
                                        TimeSteps(NoTimesteps) = NewTimeStep
                                        NoTimesteps = NoTimesteps + 1
                                        If NoTimesteps = 2 Then NoNodes = Offset
                                        If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                                        NStateFlag = False
                                    End If
                                End If
                            End If

                            ' A node's fields may span several tables, each holding a slice of the
                            ' ZENTS columns. Each row's fields are appended to its slot behind a
                            ' '|'. The text before the first '|' holds the values of earlier
                            ' timesteps.
                            If NoColumns > 0 And NoZents > 0 Then
                                CSVData(Offset + FirstTimeStepIndex) = CSVData(Offset + FirstTimeStepIndex) & "|" & TempCSVData
                                ' When this table's last column is the last ZENTS entry, the
                                ' node's fields are complete. The earlier-timestep text is
                                ' restored, NodeList gets the node number, and the collected
                                ' fields are split so each lines up with its ZENTS name.
                                If HeaderArray(NoColumns - 1) = ZentsArray(NoZents - 1) OrElse HeaderArray(NoColumns - 1) = "LABEL" And ZentsArray(NoZents - 1) = "L" Then
                                    TempCSVData = CSVData(Offset + FirstTimeStepIndex)
                                    CSVData(Offset + FirstTimeStepIndex) = TempCSVData.Substring(0, TempCSVData.IndexOf("|"))
                                    NodeList(Offset + FirstTimeStepIndex) = NodeLabel
                                    TempCSVData = TempCSVData.Substring(TempCSVData.IndexOf("|") + 1)
                                    StrArray = ParseString(TempCSVData, "|", NoStrings, True)
                                    TempCSVData = "0.00"
                                    ' For Q[RAISE], every field whose ZENTS name matches the
                                    ' pattern is summed. Example: ZENTS T,QS,QA with fields 20.5,
                                    ' 1.0, 2.0 gives 3. The first timestep stores the value alone;
                                    ' later ones add ',value'.
                                    If SearchStr = "Q[RAISE]" Then
                                        For i = 0 To NoZents - 1
                                            If ZentsArray(i) Like SearchStr Then
                                                If IsNumeric(StrArray(i)) Then
                                                    TempCSVData = (CSng(TempCSVData) + CSng(StrArray(i))).ToString.Trim
                                                Else
                                                    MsgBox("Non numeric data detected in output.  InputStr = " & vbCrLf & InputStr)
                                                End If
                                            End If
                                        Next
                                        CSVData(Offset + FirstTimeStepIndex) = CSVData(Offset + FirstTimeStepIndex) & IIf(NoTimesteps = 1, "", ",") & TempCSVData
                                    Else
                                        ' Other parameters take the first field whose ZENTS name
                                        ' equals SearchStr exactly.
                                        For i = 0 To NoZents - 1
                                            If ZentsArray(i) = SearchStr Then
                                                CSVData(Offset + FirstTimeStepIndex) = CSVData(Offset + FirstTimeStepIndex) & IIf(NoTimesteps = 1, "", ",") & StrArray(i)
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                                ' The row index advances for every data row, so each node keeps
                                ' the same slot as long as the tables repeat the same node order.
                                FirstTimeStepIndex = FirstTimeStepIndex + 1
                            End If

                        End If
                    End If

                Case "TMG"
                    ' A line starting -99999 starts a timestep. The time is the text after the
                    ' first six characters, NoNodes is fixed when the second timestep starts, and
                    ' Offset restarts at the first node.
                    If InputStr Like "-99999*" Then
                        NewTimeStep = InputStr.Substring(6).Trim
                        TimeSteps(NoTimesteps) = NewTimeStep
                        NoTimesteps = NoTimesteps + 1
                        If NoTimesteps = 2 Then NoNodes = Offset
                        Offset = 0
                    Else
                        Select Case FilterSSTimesteps
                            Case ValidData.TimestepsOnly, ValidData.NodesOnly
                                If FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                ElseIf FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    NoStrings = 0
                                End If
                            Case Else
                                StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                        End Select
                        ' The first timestep takes the name as the text before the first space and
                        ' the value as the text after it. Later timesteps append values in the
                        ' same row order.
                        If NoTimesteps = 1 Then
                            NodeList(Offset) = StrArray(i).Substring(0, StrArray(i).IndexOf(" ")).Trim
                            CSVData(Offset) = StrArray(i).Substring(StrArray(i).IndexOf(" ") + 1).Trim
                            Offset = Offset + 1
                        Else
                            CSVData(Offset) = CSVData(Offset) & "," & StrArray(i).Substring(StrArray(i).IndexOf(" ") + 1).Trim
                            Offset = Offset + 1
                        End If
                    End If

                Case "TAK"
                    ' The three steady markers set LoopCt to 0, 1 or 2. Every marker raises
                    ' NStateFlag, so the next data line opens a new timestep.
                    If InputStr Like "Begin Solution: Routine SSITER*" Then
                        SheetStructure_CheckPoint = "Found Steady Solution"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        OSearchDesc = CurrForm
                        CurrForm = "SS"
                        LoopCt = "0"
                        NStateFlag = True
                    ElseIf InputStr Like "Begin Solution: Routine FWDBCK*" Or InputStr Like "Begin Solution: Routine FWDWRD*" Or InputStr Like "Begin Solution: Routine BCKWRD*" Then
                        SheetStructure_CheckPoint = "Found Transient Solution"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        OSearchDesc = CurrForm
                        CurrForm = "TR"
                        NStateFlag = True
                    ElseIf InputStr.Trim Like "Solution has converged after*" Then
                        SheetStructure_CheckPoint = "Found Steady Solution"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        OSearchDesc = CurrForm
                        CurrForm = "SS"
                        LoopCt = "1"
                        NStateFlag = True
                    ElseIf InputStr.Trim Like "Solution has NOT converged after*" Then
                        SheetStructure_CheckPoint = "Found Steady Solution"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        OSearchDesc = CurrForm
                        CurrForm = "SS"
                        LoopCt = "2"
                        NStateFlag = True
                    ElseIf InputStr Like "Time =*" Then
                        SheetStructure_CheckPoint = "Found Problem Time"
                        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                        If CurrForm = "TR" Then
                            OldTimeStep = NewTimeStep
                            NewTimeStep = InputStr.Substring(InputStr.IndexOf("=") + 1)
                            ' The time is the text after '=', from its second character up to the
                            ' first colon. Example: 'Time = 100.0 : ...' leaves ' 100.0 : ...';
                            ' IndexOf(':') is 7, and Substring(1, 6) trimmed gives 100.0.
                            NewTimeStep = NewTimeStep.Substring(1, NewTimeStep.IndexOf(":") - 1).Trim
                        End If
                        NStateFlag = True
                    ElseIf InputStr Like SearchStr & "######=*" OrElse _
                     InputStr Like SearchStr & " #####=*" OrElse _
                     InputStr Like SearchStr & "  ####=*" OrElse _
                     InputStr Like SearchStr & "   ###=*" OrElse _
                     InputStr Like SearchStr & "    ##=*" OrElse _
                     InputStr Like SearchStr & "     #=*" Then
                        ' Same data-line shape as SINDA85, but without the check for a space or
                        ' minus after '='.
                        If DebugDataset And SheetStructure_CheckPoint <> "Found Data Line" Then
                            MsgBox("Found Data Line")
                        End If
                        SheetStructure_CheckPoint = "Found Data Line"
                        ' Here every marker opens a new timestep at the next data line, with no
                        ' comparison of kinds, times or counts.
                        If NStateFlag Then
                            If CurrForm = "SS" Then
                                TimeSteps(NoTimesteps) = CurrForm
                            Else
                                TimeSteps(NoTimesteps) = NewTimeStep
                            End If
                            NoTimesteps = NoTimesteps + 1
                            If NoTimesteps = 2 Then NoNodes = Offset
                            If FilterSSTimesteps <> ValidData.NodesOnly Then Offset = 0
                            NStateFlag = False
                        End If
                        Select Case FilterSSTimesteps
                            Case ValidData.TimestepsOnly, ValidData.NodesOnly
                                If FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps = 1 Then
                                    StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                                ElseIf FilterSSTimesteps = ValidData.NodesOnly And NoTimesteps > 1 Then
                                    ReDim Preserve NodeList(NoNodes - 1)
                                    Exit Do
                                Else
                                    NoStrings = 0
                                End If
                            Case Else
                                StrArray = ParseString(InputStr, SearchStr, NoStrings, True)
                        End Select
                        For i = 1 To NoStrings - 1
                            ' For G, NodeType resets to L only at the first row of a timestep.
                            ' After a value below 1E-8 it stays R for every later row, so entries
                            ' before the first near-zero value are L and all entries from it on
                            ' are R. CSng raises an error on a non-numeric value.
                            If Offset = 0 And SourceParameter = "G" Then NodeType = "L"
                            If NoTimesteps = 1 Then
                                NodeList(Offset) = StrArray(i).Substring(0, StrArray(i).IndexOf("=")).Trim
                                CSVData(Offset) = StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                If CSng(CSVData(Offset)) < 0.00000001 Then NodeType = "R"
                                NodeTypeList(Offset) = NodeType
                                Offset = Offset + 1
                            Else
                                CSVData(Offset) = CSVData(Offset) & "," & StrArray(i).Substring(StrArray(i).IndexOf("=") + 1).Trim
                                Offset = Offset + 1
                            End If
                        Next
                    End If

                Case "TSS"
                    ' Lines starting with C are comments.
                    If InputStr.Substring(0, 1) = "C" Then
                    Else
                        ' All spaces are removed before matching, so keywords and values are
                        ' compared without spacing.
                        InputStr = InputStr.Replace(" ", "")
                        If InputStr Like "HEADERARRAY*" Then
                            HeaderFlag = True
                        ElseIf InputStr Like "HEADER*" Then
                            HeaderFlag = False
                        ElseIf InputStr Like "MQ*" Or InputStr Like "Q*" Then
                            ' A Q line met before any DA11MC call marks the data as steady.
                            If Not DA11MCFound Then SteadyState = True
                            AreaMultiplier = "1."
                            ' A Q line may end in '*factor'. For SearchStr Q the factor scales
                            ' every value of the row; otherwise it is dropped. Either way, the
                            ' first character and everything from '*' on are removed.
                            If InputStr.IndexOf("*") <> -1 And SearchStr = "Q" Then
                                AreaMultiplier = InputStr.Substring(InputStr.IndexOf("*") + 1)
                                If Not IsNumeric(AreaMultiplier) Then
                                    MsgBox("Area Multiplier " & AreaMultiplier & " is not a numeric.  Setting to 1.0")
                                    AreaMultiplier = "1."
                                End If
                                InputStr = InputStr.Substring(1, InputStr.IndexOf("*") - 1)
                            ElseIf InputStr.IndexOf("*") <> -1 Then
                                InputStr = InputStr.Substring(1, InputStr.IndexOf("*") - 1)
                            End If
                            ' The value after '=' is put in front of the row. Heat-array values
                            ' each begin with a comma, so the steady value becomes the first
                            ' field. Q lines pair with rows by order. Example: row ',1.0,2.0' and
                            ' Q value 5.0 give '5.0,1.0,2.0'.
                            CSVData(Offset) = InputStr.Substring(InputStr.IndexOf("=") + 1) & CSVData(Offset)
                            If AreaMultiplier <> "1." Then
                                ' Example: multiplier 2 turns '5.0,1.0' into '10,2'.
                                VarArray = ParseString(CSVData(Offset), ",", NoStrings, True)
                                CSVData(Offset) = (CSng(VarArray(0)) * CSng(AreaMultiplier)).ToString
                                For j = 1 To NoStrings - 1
                                    CSVData(Offset) = CSVData(Offset) & "," & (CSng(VarArray(j)) * CSng(AreaMultiplier)).ToString
                                Next
                            End If
                            Offset = Offset + 1
                        ElseIf InputStr Like "MCALLDA11MC*" Or InputStr Like "CALLDA11MC*" Then
                            DA11MCFound = True
                        ElseIf InputStr Like "MIF(*" Or InputStr Like "IF(*" Then
                        ElseIf InputStr Like "MELSE" Or InputStr Like "ELSE" Then
                        ElseIf InputStr Like "MENDIF" Or InputStr Like "ENDIF" Then
                        ElseIf InputStr = "END" Then
                        ElseIf InputStr Like "*#$TIMEARRAY" Or InputStr Like "*#=$TIMEARRAY" Then
                            ' A time array line resets TimeSteps to one slot. Each following line
                            ' is added to TimeSteps(0) behind a comma until a heat array begins.
                            InTimeArray = True
                            ReDim TimeSteps(0)
                        ElseIf InputStr Like "*#$HEAT*" Or InputStr Like "*#=$HEAT*" Then
                            InTimeArray = False
                            ' A heat array line starts a new node row, named by the text after its
                            ' colon. The lines after it add comma-led values to that row.
                            NoNodes = NoNodes + 1
                            NodeList(NoNodes - 1) = InputStr.Substring(InputStr.IndexOf(":") + 1)
                        ElseIf Not InTimeArray Then
                            CSVData(NoNodes - 1) = CSVData(NoNodes - 1) & "," & InputStr
                        Else
                            TimeSteps(0) = TimeSteps(0) & "," & InputStr
                        End If
                    End If

                Case "Desktop"
                    ' Section comments switch the reading mode through InArea, InAttrib, InLoadQ
                    ' and InLoadQStr. Later branches test these flags, and the order of the
                    ' branches decides which mode wins when several are set. Other lines starting
                    ' with C are ignored only after all the specific C headers have been tested.
                    If InputStr.Length >= 23 AndAlso InputStr.Substring(0, 23).ToUpper = "C RELATIVE NODE STORAGE" Then
                        InLoadQStr = False
                        InArea = True
                        InLoadQ = False
                        InAttrib = False
                        InArea = False
                    ElseIf InputStr.Length >= 13 AndAlso InputStr.Substring(0, 13).ToUpper = "C DUMMY ARRAY" Then
                    ElseIf InputStr.Length >= 23 AndAlso InputStr.Substring(0, 23).ToUpper = "C SCALE FACTORS USED BY" Then
                        ' Scale factor lines go to LastLoadQAttrib. InAttrib is tested before
                        ' InArea, so they are not taken as area data.
                        InAttrib = True
                        InLoadQ = False
                        InLoadQStr = False
                        InArea = True
                    ElseIf InputStr.IndexOf("for node") <> -1 Or InputStr.IndexOf("Area =") <> -1 Then
                        ' Before a new header replaces the area code, a combined block (codes 1 to
                        ' 4) that held just one entry sets ABCount.
                        If SetNodeMapping = 1 And AreaCode < 5 And AreaCode > 0 And Not ABCount Then
                            ABCount = True
                        End If
                        ' The longest phrases are tested first, since 'solar' alone also appears
                        ' in the combined phrases. Codes 1 to 4 are combined areas, and 5 to 7 are
                        ' single ones.
                        If InputStr.IndexOf("solar albedo planetshine") <> -1 Then
                            AreaCode = 1
                        ElseIf InputStr.IndexOf("solar albedo") <> -1 Then
                            AreaCode = 2
                        ElseIf InputStr.IndexOf("solar planetshine") <> -1 Then
                            AreaCode = 3
                        ElseIf InputStr.IndexOf("albedo planetshine") <> -1 Then
                            AreaCode = 4
                        ElseIf InputStr.IndexOf("solar") <> -1 Then
                            AreaCode = 5
                        ElseIf InputStr.IndexOf("albedo") <> -1 Then
                            AreaCode = 6
                        ElseIf InputStr.IndexOf("planetshine") <> -1 Then
                            AreaCode = 7
                        End If
                        SetNodeMapping = 0
                    ElseIf InputStr.Length >= 16 AndAlso InputStr.Substring(0, 16).ToUpper = "C     AREA UNITS" Then
                        ' The units text starts at the 19th character.
                        AreaUnits = InputStr.Substring(18).Trim
                    ElseIf InputStr.Length >= 22 AndAlso InputStr.Substring(0, 22).ToUpper = "C     DATA ARRAY UNITS" Then
                        ' A SourceParameter ending in a double quote asks for flux. If the data
                        ' units do not end in '/' followed by the area units, the quote is dropped
                        ' and heat rate is read instead. Example: area units m2 with data units
                        ' W/m2 keep flux.
                        If SourceParameter Like "*""" Then
                            If Not InputStr.Substring(24).Trim Like "*/" & AreaUnits Then
                                MsgBox("Heat Flux requested, but only Heat Rate data found in " & SourceFile & vbCrLf & "Changing Parameter to Heat Rate.")
                                SourceParameter = SourceParameter.Substring(0, SourceParameter.Length - 1)
                            End If
                        End If
                    ElseIf InputStr.Length >= 12 AndAlso InputStr.Substring(0, 12).ToUpper = "C TIME ARRAY" Then
                        ' The time array uses area code 0, so its '=' line starts TimeStepStr and
                        ' the lines after it extend it.
                        AreaCode = 0
                        InLoadQ = False
                        InArea = True
                        InAttrib = False
                    ElseIf InputStr.Length >= 17 AndAlso InputStr.Substring(0, 17).ToUpper = "C AVERAGE HEATING" Then
                        InLoadQ = True
                        InAttrib = False
                    ElseIf InputStr.Length >= 1 AndAlso InputStr.Substring(0, 1).ToUpper = "C" Then
                    ElseIf InputStr.Length >= 6 AndAlso (InputStr.Substring(0, 5).ToUpper = "PSTOP" Or InputStr.Substring(0, 6).ToUpper = "PSTART") Then
                    ElseIf InputStr.Length >= 17 AndAlso InputStr.Substring(0, 17).ToUpper = "HEADER ARRAY DATA" Then
                        InArea = True
                        InLoadQStr = False
                        InLoadQ = False
                        InAttrib = False
                        InArea = False
                    ElseIf InputStr.Length >= 18 AndAlso InputStr.Substring(0, 18).ToUpper = "HEADER CARRAY DATA" Then
                        InLoadQStr = True
                        InArea = False
                        InLoadQ = False
                        InAttrib = False
                    ElseIf InputStr.IndexOf("=") <> -1 And InAttrib Then
                        LastLoadQAttrib = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                    ElseIf InAttrib Then
                        LastLoadQAttrib = LastLoadQAttrib & "," & InputStr.Trim
                    ElseIf InputStr.IndexOf("=") <> -1 And InLoadQ Then
                        LastLoadQ = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                    ElseIf InLoadQ Then
                        LastLoadQ = LastLoadQ & "," & InputStr.Trim
                    ElseIf InputStr.IndexOf("=") <> -1 And InLoadQStr Then
                        ' Names from the string array are joined with commas across lines.
                        LastLoadQStr = LastLoadQStr & IIf(LastLoadQStr = "", "", ",") & InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                    ElseIf InputStr.IndexOf("=") <> -1 And AreaCode = 0 And InArea Then
                        TimeStepStr = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                        SetNodeMapping = SetNodeMapping + 1
                    ElseIf AreaCode = 0 And InArea Then
                        TimeStepStr = TimeStepStr & "," & InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                    ElseIf InputStr.IndexOf("=") <> -1 And AreaCode <> 0 And InArea Then
                        ' Each '=' line in an area block starts a new row. Offset counts rows, the
                        ' name is the text before '=', and the values follow it.
                        SetNodeMapping = SetNodeMapping + 1
                        Offset = Offset + 1
                        NodeList(Offset - 1) = InputStr.Substring(0, InputStr.IndexOf("=")).Trim
                        CSVData(Offset - 1) = InputStr.Substring(InputStr.IndexOf("=") + 1).Trim
                        ' The position since the header picks the prefix. Code 1 names the first
                        ' three entries SOLAR., ALBEDO. and EARTH.; code 2 gives SOLAR. and
                        ' ALBEDO.; code 3 gives SOLAR. and EARTH.; code 4 gives ALBEDO. and EARTH.
                        ' Codes 5, 6 and 7 name only the first entry, SOLAR., ALBEDO. or EARTH.
                        ' respectively.
                        If AreaCode <= 3 And SetNodeMapping = 1 Then
                            InputStr = "SOLAR."
                        ElseIf AreaCode <= 2 And SetNodeMapping = 2 Then
                            InputStr = "ALBEDO."
                        ElseIf AreaCode = 1 And SetNodeMapping = 3 Then
                            InputStr = "EARTH."
                        ElseIf AreaCode = 3 And SetNodeMapping = 2 Then
                            InputStr = "EARTH."
                        ElseIf AreaCode = 4 And SetNodeMapping = 1 Then
                            InputStr = "ALBEDO."
                        ElseIf AreaCode = 4 And SetNodeMapping = 2 Then
                            InputStr = "EARTH."
                        ElseIf AreaCode = 5 And SetNodeMapping = 1 Then
                            InputStr = "SOLAR."
                        ElseIf AreaCode = 6 And SetNodeMapping = 1 Then
                            InputStr = "ALBEDO."
                        ElseIf AreaCode = 7 And SetNodeMapping = 1 Then
                            InputStr = "EARTH."
                        End If
                        NodeList(Offset - 1) = InputStr & NodeList(Offset - 1)
                    ElseIf InArea Then
                        ' Continuation lines append their values to the last row.
                        CSVData(Offset - 1) = CSVData(Offset - 1) & "," & InputStr.Trim
                    End If

                Case "GFF"
                    If InputStr Like "Description*" Then
                    ElseIf InputStr Like "Format*" Then
                    ElseIf InputStr Like "Record*" Then
                        ' Each Record header adds a slot for that record's attribute list.
                        ReDim Preserve GFFRecords(GFFRecords.GetUpperBound(0) + 1)
                    ElseIf InputStr Like "Comment*" Then
                    ElseIf InputStr Like "Attribute*" Then
                        ' The attribute name is the first word after the colon; names are joined
                        ' with '|' in order.
                        InputStr = InputStr.Substring(InputStr.IndexOf(":") + 1).Trim
                        InputStr = InputStr.Substring(0, InputStr.IndexOf(" ")).Trim
                        If GFFRecords(GFFRecords.GetUpperBound(0)) = "" Then
                            GFFRecords(GFFRecords.GetUpperBound(0)) = InputStr
                        Else
                            GFFRecords(GFFRecords.GetUpperBound(0)) = GFFRecords(GFFRecords.GetUpperBound(0)) & "|" & InputStr
                        End If
                    ElseIf InputStr Like "Map*" Then
                        ' A Map line adds one enumeration entry behind '~' on the last attribute:
                        ' the text after its first word, with quotes removed. The nth Map line is
                        ' thus entry n, and entry 0 is the attribute name.
                        InputStr = InputStr.Substring(InputStr.IndexOf(":") + 1).Trim
                        InputStr = InputStr.Substring(InputStr.IndexOf(" ") + 1).Trim.Replace("""", "")
                        GFFRecords(GFFRecords.GetUpperBound(0)) = GFFRecords(GFFRecords.GetUpperBound(0)) & "~" & InputStr
                    ElseIf InputStr Like "End_Header*" Then
                    Else
                        ' Data lines start with their record number. A change of record reloads
                        ' the attribute list from the slot with that number.
                        If IsNumeric(InputStr.Substring(0, InputStr.IndexOf(" "))) Then
                            If Int(InputStr.Substring(0, InputStr.IndexOf(" "))) <> RecordNo Then
                                RecordNo = Int(InputStr.Substring(0, InputStr.IndexOf(" ")))
                                AttribArray = ParseString(GFFRecords(RecordNo), "|", NoStrings, True)
                            End If
                        End If
                        ' One field per attribute of the record.
                        cVector = New String(AttribArray.GetUpperBound(0)) {}
                        InputStr = InputStr.Substring(InputStr.IndexOf(" ")).Trim
                        i = 0
                        ' Splits the rest of the line into fields. A quoted field runs to the next
                        ' quote and may hold spaces; an unquoted one runs to the next space. The
                        ' last field ends the loop. Example: '0.5 "My Node" 12' gives 0.5, My Node
                        ' and 12.
                        Do
                            If InputStr Like """*" Then
                                If InputStr.IndexOf("""", 1) = -1 Then
                                    cAttribStr = InputStr
                                    cVector(i) = cAttribStr
                                    Exit Do
                                End If
                                cAttribStr = InputStr.Substring(1, InputStr.IndexOf("""", 1) - 1).Replace("""", "").Trim
                                cVector(i) = cAttribStr
                                InputStr = InputStr.Substring(InputStr.IndexOf("""", 1) + 1).Trim
                            Else
                                If InputStr.IndexOf(" ") = -1 Then
                                    cAttribStr = InputStr
                                    cVector(i) = cAttribStr
                                    Exit Do
                                End If
                                cAttribStr = InputStr.Substring(0, InputStr.IndexOf(" ")).Trim.Replace("""", "")
                                cVector(i) = cAttribStr
                                InputStr = InputStr.Substring(InputStr.IndexOf(" ")).Trim
                            End If
                            i = i + 1
                        Loop
                        vValue = ""
                        GFFNode = ""
                        OSubName = ""
                        ' Each field is read by the name of its attribute. Enumerated attributes
                        ' turn a field value n into Map entry n.
                        For i = 0 To cVector.GetUpperBound(0)
                            VarArray = ParseString(AttribArray(i), "~", NoStrings, True)
                            Select Case VarArray(0)
                                Case "Time"
                                    NewTimeStep = cVector(i)
                                    ' A new Time value opens a timestep and restarts Offset, so
                                    ' rows fill in the same order each time.
                                    If OldTimeStep <> NewTimeStep Or IsNothing(OldTimeStep) Then
                                        If IsNothing(OldTimeStep) Then
                                            OldTimeStep = cVector(i)
                                        Else
                                            OldTimeStep = NewTimeStep
                                        End If
                                        TimeSteps(NoTimesteps) = NewTimeStep
                                        NoTimesteps = NoTimesteps + 1
                                        Offset = 0
                                    End If
                                Case "Model_Name"
                                    If IsNumeric(cVector(i)) Then
                                        OSubName = VarArray(CInt(cVector(i)))
                                    Else
                                        MsgBox("Non-numeric value detected where enumeration expected for " & VarArray(0))
                                    End If
                                Case "Type"
                                    If IsNumeric(cVector(i)) Then
                                        GFFType = VarArray(CInt(cVector(i)))
                                    Else
                                        MsgBox("Non-numeric value detected where enumeration expected for " & VarArray(0))
                                    End If
                                Case "Node_Number"
                                    GFFNode = cVector(i)
                                Case "Capacitance"
                                    If SourceParameter = "C" Then vValue = cVector(i)
                                Case "Temperature"
                                    If SourceParameter = "T" Then vValue = cVector(i)
                                Case "Total_Albedo_Heat_Source"
                                    If SourceParameter = "QA" Then vValue = cVector(i)
                                    ' For Q, the four heat sources are added in double precision.
                                    ' Example: albedo 1.5 and earth 2 give 3.5. Str leaves a
                                    ' leading space on a positive value, which Trim removes.
                                    If SourceParameter = "Q" And vValue = "" Then
                                        vValue = cVector(i)
                                    ElseIf SourceParameter = "Q" And IsNumeric(cVector(i)) Then
                                        vValue = Trim(Str(CDbl(vValue) + CDbl(cVector(i))))
                                    ElseIf SourceParameter = "Q" Then
                                        MsgBox("Non Numeric value detected for " & AttribArray(i))
                                    End If
                                Case "Total_Earth_Heat_Source"
                                    If SourceParameter = "QE" Then vValue = cVector(i)
                                    If SourceParameter = "Q" And vValue = "" Then
                                        vValue = cVector(i)
                                    ElseIf SourceParameter = "Q" And IsNumeric(cVector(i)) Then
                                        vValue = Trim(Str(CDbl(vValue) + CDbl(cVector(i))))
                                    ElseIf SourceParameter = "Q" Then
                                        MsgBox("Non Numeric value detected for " & AttribArray(i))
                                    End If
                                Case "Total_Solar_Heat_Source"
                                    If SourceParameter = "QS" Then vValue = cVector(i)
                                    If SourceParameter = "Q" And vValue = "" Then
                                        vValue = cVector(i)
                                    ElseIf SourceParameter = "Q" And IsNumeric(cVector(i)) Then
                                        vValue = Trim(Str(CDbl(vValue) + CDbl(cVector(i))))
                                    ElseIf SourceParameter = "Q" Then
                                        MsgBox("Non Numeric value detected for " & AttribArray(i))
                                    End If
                                Case "Total_Internal_Heat_Source"
                                    If SourceParameter = "QI" Then vValue = cVector(i)
                                    If SourceParameter = "Q" And vValue = "" Then
                                        vValue = cVector(i)
                                    ElseIf SourceParameter = "Q" And IsNumeric(cVector(i)) Then
                                        vValue = Trim(Str(CDbl(vValue) + CDbl(cVector(i))))
                                    ElseIf SourceParameter = "Q" Then
                                        MsgBox("Non Numeric value detected for " & AttribArray(i))
                                    End If
                                Case "Model_Name_For_Conductors"
                                    If IsNumeric(cVector(i)) Then
                                        OSubName = VarArray(CInt(cVector(i)))
                                    Else
                                        MsgBox("Non-numeric value detected where enumeration expected for " & VarArray(0))
                                    End If
                                Case "Model_Name_From_Node"
                                    If IsNumeric(cVector(i)) Then
                                        FromModel = VarArray(CInt(cVector(i)))
                                    Else
                                        MsgBox("Non-numeric value detected where enumeration expected for " & VarArray(0))
                                    End If
                                Case "Model_Name_To_Node"
                                    If IsNumeric(cVector(i)) Then
                                        ToModel = VarArray(CInt(cVector(i)))
                                    Else
                                        MsgBox("Non-numeric value detected where enumeration expected for " & VarArray(0))
                                    End If
                                Case "From_Node"
                                    FromNode = cVector(i)
                                Case "To_Node"
                                    ToNode = cVector(i)
                                Case "Value"
                                    If SourceParameter Like "G*" Then vValue = cVector(i)
                                Case Else
                            End Select
                        Next
                        ' A line with no value for the requested parameter stores nothing.
                        If vValue <> "" Then
                            ' Nodes are named submodel.node and conductors type(from,to). The
                            ' first timestep creates rows and keeps NoNodes equal to their count.
                            ' Later timesteps must meet the same names in the same order, and a
                            ' mismatch halts at Stop.
                            If NoTimesteps = 1 And SourceParameter.Substring(0, 1) <> "G" Then
                                NodeList(Offset) = OSubName & "." & GFFNode
                                CSVData(Offset) = vValue
                                Offset = Offset + 1
                                NoNodes = Offset
                            ElseIf NoTimesteps = 1 And SourceParameter.Substring(0, 1) = "G" Then
                                NodeList(Offset) = GFFType & "(" & FromNode & "," & ToNode & ")"
                                CSVData(Offset) = vValue
                                Offset = Offset + 1
                                NoNodes = Offset
                            ElseIf NodeList(Offset) = OSubName & "." & GFFNode And SourceParameter.Substring(0, 1) <> "G" Then
                                CSVData(Offset) = CSVData(Offset) & "," & vValue
                                Offset = Offset + 1
                            ElseIf NodeList(Offset) = GFFType & "(" & FromNode & "," & ToNode & ")" And SourceParameter.Substring(0, 1) = "G" Then
                                CSVData(Offset) = CSVData(Offset) & "," & vValue
                                Offset = Offset + 1
                            Else
                                Stop
                            End If
                        End If
                    End If

                Case "CSV", "Space", "Tab"
                    ' Space data has runs of spaces collapsed to one and then turned into commas.
                    ' Tab data has its tabs turned into commas.
                    If SourceFormat = "Space" Then
                        Do While InputStr.IndexOf("  ") <> -1
                            InputStr = ReplaceString(InputStr, "  ", " ")
                        Loop
                        InputStr = InputStr.Replace(" ", ",")
                    ElseIf SourceFormat = "Tab" Then
                        InputStr = InputStr.Replace(vbTab, ",")
                    End If
                    If InputStr.IndexOf(",") <> -1 Then
                        VarArray = ParseString(InputStr, ",", NoStrings, True)
                        ' Example: the header 'Node,0,10,20' gives TimeSteps 0, 10 and 20, with
                        ' NoTimesteps 3; the first field is dropped.
                        If Offset = 0 Then
                            ' First line holds the timesteps
                            ReDim TimeSteps(NoStrings - 1)
                            NoTimesteps = NoStrings - 1
                            For i = 1 To NoStrings - 1
                                TimeSteps(i - 1) = VarArray(i)
                            Next
                            Offset = 1
                        ElseIf InputStr.IndexOf(",") <> -1 Then
                            NodeList(NoNodes) = InputStr.Substring(0, InputStr.IndexOf(","))
                            CSVData(NoNodes) = InputStr.Substring(InputStr.IndexOf(",") + 1)
                            NoNodes = NoNodes + 1
                        End If
                    End If
            End Select
SkipStr:
            ' Keeps at least 100 free slots past Offset + FirstTimeStepIndex, and past NoNodes for
            ' the readers that count rows in NoNodes. NodeTypeList and CSVData take NodeList's new
            ' bound, so all three stay the same length. TimeSteps keeps 100 free slots likewise.
            If Offset + FirstTimeStepIndex + 100 > NodeList.GetUpperBound(0) Or NoNodes + 100 > NodeList.GetUpperBound(0) Then
                ReDim Preserve NodeList(NodeList.GetUpperBound(0) + 10000)
                ReDim Preserve NodeTypeList(NodeList.GetUpperBound(0))
                ReDim Preserve CSVData(NodeList.GetUpperBound(0))
            End If
            If NoTimesteps + 100 > TimeSteps.GetUpperBound(0) Then ReDim Preserve TimeSteps(TimeSteps.GetUpperBound(0) + 1000)
            ' If the percent read exceeds the percent read limit, increase the percent read limit by 5%
            If CByte(PercentRead / TotalLines * 100) >= PercentLimit + DivBy Then PercentLimit = PercentLimit + DivBy
        Loop

        SheetStructure_CheckPoint = "Done reading File"
        If IsNothing(LogWin) = False Then
            LogWin.WriteLine(SheetStructure_CheckPoint)
        End If
        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
        ' Special pre-parsing fix (for TSS type files)
        If SourceFormat = "TSS" Then
            SheetStructure_CheckPoint = "Adding Steady State Values for TSS"
            If IsNothing(LogWin) = False Then
                LogWin.WriteLine(SheetStructure_CheckPoint)
            End If
            If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
            ' this code simply attaches the SS identifier to the beginning of the first timestep line
            TimeSteps(0) = "SS" & TimeSteps(0)
            VarArray = ParseString(TimeSteps(0), ",", NoStrings, True)
            ReDim TimeSteps(NoStrings - 1)
            For i = 0 To NoStrings - 1
                TimeSteps(i) = VarArray(i)
            Next i
            NoTimesteps = NoStrings
            ' Special pre-parsing fix (for Aerotherm Desktop-type files)
        ElseIf SourceFormat = "Desktop" Then
            ' Combined data cannot supply a single component, so a component request is turned
            ' into Q, keeping any flux quote. Names lose their prefix: SOLAR.100 becomes
            ' TOTAL.100. The renaming stops at the first empty name.
            If ABCount Then
                If SourceParameter Like "Q[SAE]*" Then
                    MsgBox("A source parameter of " & SourceParameter & " was requested, but only combined data was found." & vbCrLf & _
                           "Please reoutput Desktop data as separate Solar, Albedo and Planet arrays if needed." & vbCrLf & _
                           "SourceParameter changed to Q" & IIf(SourceParameter.IndexOf("""") <> -1, """", ""))
                    SourceParameter = "Q" & IIf(SourceParameter.IndexOf("""") <> -1, """", "")
                End If
                For i = 0 To NodeList.GetUpperBound(0)
                    If Not (IsNothing(NodeList(i)) Or NodeList(i) = "") Then
                        NodeList(i) = "TOTAL." & NodeList(i).Substring(NodeList(i).IndexOf(".") + 1)
                    Else
                        Exit For
                    End If
                Next i
            End If

            ' Example: TimeStepStr '0,100,200' gives TimeSteps SS, 0, 100, 200 and NoTimesteps 4.
            ' The steady value is put in front of each row below.
            VarArray = ParseString("SS," & TimeStepStr, ",", NoTimesteps, True)
            ReDim TimeSteps(NoTimesteps - 1)
            For i = 0 To NoTimesteps - 1
                TimeSteps(i) = VarArray(i)
            Next i

            ' When both LoadQ values and names are present, the steady values come from them;
            ' otherwise they come from the companion .hrl file.
            If LastLoadQ <> "" And LastLoadQStr <> "" Then
                SheetStructure_CheckPoint = "Adding Steady State Values for Desktop - LoadQ"
                If IsNothing(LogWin) = False Then
                    LogWin.WriteLine(SheetStructure_CheckPoint)
                End If
                If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                VecArray = ParseString(LastLoadQStr, ",", NoFLoadQMatch, True)
                Offset = 0
                ' Non-numeric entries are submodel names that apply to the numbers after them, and
                ' the list is compacted in place. Example: 'MAIN,1,2,SUB,5' gives MAIN.1, MAIN.2,
                ' SUB.5 and Offset 3. Writing at Offset never overtakes i, so no unread entry is
                ' overwritten.
                For i = 0 To NoFLoadQMatch - 1
                    If IsNumeric(VecArray(i)) Then
                        VecArray(Offset) = sOrigSUBNO & "." & VecArray(i)
                        Offset = Offset + 1
                    Else
                        sOrigSUBNO = VecArray(i)
                    End If
                Next i

                ReDim Preserve VecArray(Offset - 1)
                AttribSplit = ParseString(LastLoadQAttrib, ",", NoFLoadQMatch, True)
                LoadQArray = ParseString(LastLoadQ, ",", NoFLoadQMatch, True)
                SearchCt = 0
                ' Zero loads are skipped, and SearchCt counts them so later entries shift down.
                ' Example: loads 0, 3, 4 put entries 1 and 2 in rows 0 and 1. Each load is put in
                ' front of its row, scaled by its factor when both lists have the same length.
                For i = 0 To NoFLoadQMatch - 1
                    If CSng(LoadQArray(i)) = 0 Then
                        SearchCt = SearchCt + 1
                    Else
                        NodeList(i - SearchCt) = VecArray(i)
                        If NoFLoadQMatch - 1 = AttribSplit.GetUpperBound(0) Then
                            CSVData(i - SearchCt) = (CDbl(LoadQArray(i)) * CDbl(AttribSplit(i))).ToString.Trim & "," & CSVData(i - SearchCt)
                        Else
                            CSVData(i - SearchCt) = LoadQArray(i) & "," & CSVData(i - SearchCt)
                        End If
                    End If
                Next
                ' NoNodes counts the nonzero loads.
                NoNodes = NoFLoadQMatch - SearchCt
            Else
                ' Need to modify this code to account for arrays with non-unity spacing
                SheetStructure_CheckPoint = "Adding Steady State Values for Desktop - DA11MC"
                If IsNothing(LogWin) = False Then
                    LogWin.WriteLine(SheetStructure_CheckPoint)
                End If
                If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                ' The companion file shares the folder and base name of the source, with a .hrl
                ' extension.
                HFluxFile = FSO.GetParentFolderName(SourceFile) & "\" & FSO.GetBaseName(SourceFile) & ".hrl"
                ' The source file has been read to its end, so its reader is closed first.
                Thermal85File.Close()

                If Not FSO.FileExists(HFluxFile) Then
                    MsgBox("Dataset File " & HFluxFile & " not found for " & SheetName)
                    Exit Sub
                End If
                ' Open the file for processing and store number of bytes in the file for progress and initialize lines and percent read
                SheetStructure_CheckPoint = "Opening TextStream"
                If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
                TotalLines = FSO.GetFile(HFluxFile).Size
                Thermal85File = New StreamReader(HFluxFile)
                PercentRead = 0
                PercentLimit = 5

                SheetStructure_CheckPoint = "TextStream Opened"
                If DebugDataset Then MsgBox(SheetStructure_CheckPoint)

                NextLine = ""
                Offset = 0
                M = 0

                ' NextLine holds one line of look-ahead, so continuation lines can be joined onto
                ' InputStr before it is parsed. Starting it empty makes the first pass handle an
                ' empty string, which the length check skips.
                Do
                    InputStr = NextLine
                    If IsNothing(InputStr) Then Exit Do
                    NextLine = Thermal85File.ReadLine
                    If Not IsNothing(NextLine) Then
                        ' Extract the NodeList with limited legth error accommodation for multiline descriptors
                        While NextLine.Length > 6 AndAlso ((NextLine.Substring(0, 1).ToUpper = "M" Or NextLine.Substring(0, 1).ToUpper = " ") And (NextLine.Substring(5, 1) <> " " And NextLine.Substring(5, 1) <> "0"))
                            ' A continuation line starts with M or a space and has neither a space
                            ' nor 0 in its sixth column. Its text from the seventh character on is
                            ' appended.
                            InputStr = InputStr & NextLine.Substring(6)
                            NextLine = Thermal85File.ReadLine
                        End While
                    End If
                    If IsNothing(InputStr) = True Then Exit Do ' weed out IO errors
                    If InputStr.Length > 1 Then
                        ' The first column is dropped before matching.
                        InputStr = InputStr.Substring(1).Trim
                        If InputStr = "" Then
                        ElseIf InputStr = "IF(NSOL .GT. 1) THEN" Then
                            ' The IF(NSOL .GT. 1) block holds the transient data. Entering it
                            ' restarts the row counters and the three component vectors.
                            NStateFlag = True
                            M = 0
                            Offset = 0
                            ReDim VecArray(0)
                            ReDim SVecArray(0)
                            ReDim EVecArray(0)
                        ElseIf InputStr = "ELSE" Then
                            ' The ELSE block holds the steady assignments. These are put in front
                            ' of the rows built by the IF block, so they are matched by order.
                            NStateFlag = False
                            M = 0
                            Offset = 0
                        ElseIf InputStr = "ENDIF" Then
                            ' ENDIF trims NodeList and CSVData to the rows written and sets
                            ' NoNodes.
                            ReDim Preserve NodeList(Offset - 1)
                            ReDim Preserve CSVData(Offset - 1)
                            NoNodes = Offset

                        ElseIf InputStr.Substring(0).Trim Like "CALL DA11MC*" And NStateFlag Then
                            ' The fifth comma field is the scale factor. Flux requests, marked by
                            ' a double quote in SourceParameter, use 1 instead.
                            VarArray = ParseString(InputStr, ",", VarCt, True)
                            If Not IsNumeric(VarArray(4)) Then
                                MsgBox("Illegal format found in CALL DA11MC..." & VarArray(4))
                            Else
                                LoadQFactor = CDbl(VarArray(4))
                                If SourceParameter.IndexOf("""") <> -1 Then LoadQFactor = 1.0#

                                ' Row M of the area data is rescaled. For QS, QA and QE, rows
                                ' whose name lacks the matching prefix are zeroed, so only the
                                ' requested component survives. Example: factor 2 and row SOLAR.10
                                ' '1,2' give '2,4' for QS and '0,0' for QA.
                                VarArray = ParseString(CSVData(M), ",", VarCt, True)
                                CSVData(M) = ""
                                For i = 0 To VarCt - 1
                                    If Not (SourceParameter = "Q" Or SourceParameter = "Q""") Then
                                        If SourceParameter Like "QS*" Then
                                            ' Value not in array
                                            If Not NodeList(M) Like "SOLAR*" Then VarArray(i) = "0.0"
                                        ElseIf SourceParameter Like "QA*" Then
                                            If Not NodeList(M) Like "ALBEDO*" Then VarArray(i) = "0.0"
                                        ElseIf SourceParameter Like "QE*" Then
                                            If Not NodeList(M) Like "EARTH*" Then VarArray(i) = "0.0"
                                        End If
                                    End If
                                    CSVData(M) = CSVData(M) & "," & (LoadQFactor * CDbl(VarArray(i))).ToString
                                Next i
                                CSVData(M) = CSVData(M).Substring(1)
                                'Store CSVData in node array
                                If VecArray(0) = "" Then
                                    ' Up to three calls before an assignment are kept in VecArray,
                                    ' SVecArray and EVecArray, in that order. An element left
                                    ' empty by ReDim compares equal to an empty string, so the
                                    ' first free vector takes the row.
                                    VecArray = ParseString(CSVData(M), ",", VarCt, True)
                                ElseIf SVecArray(0) = "" Then
                                    SVecArray = ParseString(CSVData(M), ",", VarCt, True)
                                ElseIf EVecArray(0) = "" Then
                                    EVecArray = ParseString(CSVData(M), ",", VarCt, True)
                                End If
                            End If
                            M = M + 1
                        ElseIf InputStr.IndexOf("=") <> -1 And NStateFlag Then
                            VecArrayName = InputStr.Substring(1, InputStr.IndexOf("=") - 1).Trim
                            ' Output Array Data and Initialize Offset for next time Array

                            If VecArray.GetUpperBound(0) = 0 Then MsgBox("No entries detected for transient...")
                            ' The vectors are added element by element when their bounds match;
                            ' otherwise a message is shown and that vector is not added. Example:
                            ' 1,2 plus 3,4 gives 4,6.
                            If SVecArray.GetUpperBound(0) <> 0 Then
                                If SVecArray.GetUpperBound(0) = VecArray.GetUpperBound(0) Then
                                    For i = 0 To VecArray.GetUpperBound(0)
                                        If Not IsNumeric(VecArray(i)) Then MsgBox("Non-numeric value detected..." & VecArray(i))

                                        If Not IsNumeric(SVecArray(i)) Then MsgBox("Non-numeric value detected..." & SVecArray(i))

                                        VecArray(i) = CDbl(VecArray(i)) + CDbl(SVecArray(i))
                                    Next
                                Else
                                    MsgBox("Inconsistent array dimensions detected")
                                End If
                                If EVecArray.GetUpperBound(0) <> 0 Then
                                    If EVecArray.GetUpperBound(0) = VecArray.GetUpperBound(0) Then
                                        For i = 0 To VecArray.GetUpperBound(0)
                                            If Not IsNumeric(VecArray(i)) Then MsgBox("Non-numeric value detected..." & VecArray(i))

                                            If Not IsNumeric(EVecArray(i)) Then MsgBox("Non-numeric value detected..." & EVecArray(i))

                                            VecArray(i) = CDbl(VecArray(i)) + CDbl(EVecArray(i))
                                        Next
                                    Else
                                        MsgBox("Inconsistent array dimensions detected")
                                    End If
                                End If
                            End If

                            ' The sum becomes row Offset, comma-joined, and the vectors are
                            ' cleared for the next group.
                            CSVData(Offset) = ""
                            For i = 0 To VecArray.GetUpperBound(0)
                                CSVData(Offset) = CSVData(Offset) & IIf(CSVData(Offset) = "", "", ",") & VecArray(i).ToString
                            Next
                            Offset = Offset + 1
                            ReDim VecArray(0)
                            ReDim SVecArray(0)
                            ReDim EVecArray(0)
                        ElseIf InputStr.IndexOf("=") <> -1 And InputStr.IndexOf(".Q") <> -1 And Not NStateFlag Then
                            ' Need to make sure that there is an equals sign inLineStr before getting into the following code
                            HArea = 0#
                            SArea = 0#
                            EArea = 0#
                            ' The name is the text before '=' less one character, with '.Q' turned
                            ' into '.'. Example: 'X.Q10 =' gives X.10.
                            VecArrayName = InputStr.Substring(0, InputStr.IndexOf("=") - 1).Trim.Replace(".Q", ".")
                            ' Replacing '=', '*' and ' +' with commas and dropping parentheses
                            ' turns the expression into a flat list of numbers and names.
                            InputStr = InputStr.Replace("=", ",").Replace("*", ",").Replace(" +", ",").Replace("(", "").Replace(")", "")
                            VarArray = ParseString(InputStr, ",", VarCt, True)
                            ' An odd field count ends in a scale factor, unless flux is requested.
                            ' With three fields, the third is the whole value. In longer lists,
                            ' each STEST, ATEST or PTEST adds the scaled number before it to its
                            ' own total.
                            If VarCt Mod 2 = 1 And SourceParameter.IndexOf("""") = -1 Then
                                LoadQFactor = CDbl(VarArray(VarCt - 1))
                            Else
                                LoadQFactor = 1.0#
                            End If
                            If VarCt = 3 Then HArea = CDbl(VarArray(2))
                            For i = 3 To VarCt - 1
                                If VarArray(i) = "STEST" Then HArea = HArea + LoadQFactor * CDbl(VarArray(i - 1))
                                If VarArray(i) = "ATEST" Then SArea = SArea + LoadQFactor * CDbl(VarArray(i - 1))
                                If VarArray(i) = "PTEST" Then EArea = EArea + LoadQFactor * CDbl(VarArray(i - 1))
                            Next i
                            'Store CSVData in node array
                            If SourceParameter = "Q" Or SourceParameter = "Q""" Then
                                CSVData(Offset) = (HArea + SArea + EArea).ToString & "," & CSVData(Offset)
                            ElseIf SourceParameter = "QS" Or SourceParameter = "QS""" Then
                                CSVData(Offset) = HArea.ToString & "," & CSVData(Offset)
                            ElseIf SourceParameter = "QA" Or SourceParameter = "QA""" Then
                                CSVData(Offset) = SArea.ToString & "," & CSVData(Offset)
                            ElseIf SourceParameter = "QE" Or SourceParameter = "QE""" Then
                                CSVData(Offset) = EArea.ToString & "," & CSVData(Offset)
                            End If
                            NodeList(Offset) = VecArrayName
                            Offset = Offset + 1
                        Else
                            'Header Card
                        End If
                    End If
                Loop

                Thermal85File.Close()

            End If
        End If

        ' With one timestep, NoNodes was never set at the second timestep, so it comes from
        ' Offset. ESATBL and Q[RAISE] fill Offset + FirstTimeStepIndex, so that index is added.
        ' CSV, Space and Tab counted NoNodes row by row, their Offset being only a flag. An
        ' empty first timestep is labeled SS.
        If NoTimesteps = 1 Then
            If Not (SourceFormat = "CSV" Or SourceFormat = "Space" Or SourceFormat = "Tab") Then NoNodes = Offset
            If SourceFormat = "ESATBL" Or SearchStr = "Q[RAISE]" Then NoNodes = Offset + FirstTimeStepIndex
            If TimeSteps(0) = "" Then TimeSteps(0) = "SS"
        End If
        If SourceFormat = "ESABLK" And SourceParameter Like "G*" Then
            ' Replace ESATAN Z references with actual paths
            SheetStructure_CheckPoint = "Replacing ESATAN Z references with actual Submodel paths"
            If IsNothing(LogWin) = False Then
                LogWin.WriteLine(SheetStructure_CheckPoint)
            End If
            If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
            For i = 0 To NoNodes - 1
                ' Commas inside the name become semicolons, so the stored name holds no comma.
                NodeList(i) = NodeList(i).Replace(",", ";") 'replace all commas with semi-colons
                ' Any Z in the name starts a key, read up to the next colon. A key found in
                ' CellFileList gives way to the path stored after it. TempStr, where each key found
                ' is removed with its colon, is the one searched, so a Z in a path is no key. A key
                ' not found shows a message and ends processing of that name.
                TempStr = NodeList(i)
                ' Example: the name '(Z1:5;Z2:7)' with CellFileList Z1, A, Z2, B becomes
                ' '(A:5;B:7)'.
                Do While TempStr.IndexOf("Z") <> -1
                    ZKey = TempStr.Substring(TempStr.IndexOf("Z"))
                    ZKey = ZKey.Substring(0, ZKey.IndexOf(":"))
                    For j = 0 To RowCt
                        If ZKey = CellFileList(j) Then
                            TempStr = ReplaceString(TempStr, ZKey & ":", "")
                            NodeList(i) = ReplaceString(NodeList(i), ZKey & ":", CellFileList(j + 1) & ":")
                            Exit For
                        End If
                    Next j
                    ' When the For loop finds no key, j ends at RowCt + 1.
                    If j > RowCt Then
                        MsgBox(ZKey & " not found in Esatan Submodel Key Codes!")
                        Exit Do
                    End If
                Loop
            Next i
        End If
        Thermal85File.Close()
        Thermal85File = Nothing
        FSO = Nothing

        SheetStructure_CheckPoint = "Redimensioning the Data Arrays"
        If IsNothing(LogWin) = False Then
            LogWin.WriteLine(SheetStructure_CheckPoint)
        End If
        If DebugDataset Then MsgBox(SheetStructure_CheckPoint)

        ' CSVData is trimmed only when all data was kept. Names are trimmed unless only timesteps
        ' were kept, and TimeSteps unless only names were. A NoNodes of 0 leaves empty arrays.
        If FilterSSTimesteps = ValidData.AllData Then ReDim Preserve CSVData(NoNodes - 1)
        If FilterSSTimesteps <> ValidData.TimestepsOnly Then
            ReDim Preserve NodeList(NoNodes - 1)
            ReDim Preserve NodeTypeList(NoNodes - 1)
        End If

        ' Need to redimension the TimeSteps Array, but should only need to do so if NoTimesteps is greater than that in the last record read
        If FilterSSTimesteps <> ValidData.NodesOnly Then
            ReDim Preserve TimeSteps(NoTimesteps - 1)
        End If

        ' The cycle and steady-state indices are worked out for every parameter except L.
        If SearchStr <> "L" Then
            SheetStructure_CheckPoint = "Defining Last Cycle and Output TImesteps"
            If IsNothing(LogWin) = False Then
                LogWin.WriteLine(SheetStructure_CheckPoint)
            End If
            If DebugDataset Then MsgBox(SheetStructure_CheckPoint)
            ' This Code defines the Last Cycle indices and ensures they have been output
            ' First, redefine the SS TimeStep Indices and LastCycle Indices based on the timesteps being output for this case
            ' Set the flag = true for all timesteps (in anticipation that there will be no filetering

            If Not SSIndex = -1 Or Not LastCycleStart = -1 And Not LastCycleEnd = -1 Then
                ' Need to reinitialize if dataset has already been defined
                SSIndex = -1
                SSIndexFiltered = -1
                LastCycleStart = -1
                LastCycleStartFiltered = -1
                LastCycleEnd = -1
                LastCycleEndFiltered = -1
            End If

            If FilterSSTimesteps <> ValidData.TimestepsOnly Then
                ReDim OutputTimeStepsBool(NoTimesteps - 1)
                ReDim OutputTimeSteps(NoTimesteps - 1)
                ' Every timestep starts marked for output, so the filtered indices equal the plain
                ' ones here.
                For i = NoTimesteps - 1 To 0 Step -1
                    OutputTimeStepsBool(i) = True
                    OutputTimeSteps(i) = TimeSteps(i)
                Next i
                NoOutputTimeSteps = NoTimesteps
                ' Scans backward. A non-numeric last entry is the steady state and leaves no
                ' cycle. Otherwise the last entry ends the cycle, which starts where the time
                ' drops below the one before it, right after an SS entry, or at 0 when neither
                ' occurs. Example: SS,0,10,20 gives end 3, start 1, SSIndex 0; 0,10,0,10 gives end
                ' 3, start 2, SSIndex -1.
                For i = NoTimesteps - 1 To 0 Step -1
                    If LastCycleEnd = -1 Then
                        If IsNumeric(TimeSteps(i)) Then
                            LastCycleEnd = i
                            LastCycleEndFiltered = i
                        Else
                            ' This assumes that the first ImeStep Stored is a Steady State solution
                            LastCycleEnd = -1
                            LastCycleStart = -1
                            LastCycleEndFiltered = -1
                            LastCycleStartFiltered = -1
                            SSIndex = i
                            SSIndexFiltered = i
                            Exit For
                        End If
                    Else
                        If LastCycleStart = -1 AndAlso IsNumeric(TimeSteps(i)) Then
                            If i > 0 AndAlso IsNumeric(TimeSteps(i - 1)) Then
                                If CSng(TimeSteps(i)) < CSng(TimeSteps(i - 1)) Then
                                    LastCycleStart = i
                                    LastCycleStartFiltered = i
                                End If
                            ElseIf i = 0 And IsNumeric(TimeSteps(i)) Then
                                LastCycleStart = i
                                LastCycleStartFiltered = i
                                SSIndex = -1
                                SSIndexFiltered = -1
                            End If
                        Else
                            If TimeSteps(i).ToUpper = "SS" Then
                                If LastCycleStart = -1 And Not LastCycleEnd = -1 Then LastCycleStart = i + 1
                                ' The filtered start is the first output-marked timestep after the
                                ' SS entry.
                                For j = i + 1 To OutputTimeSteps.GetUpperBound(0)
                                    If OutputTimeStepsBool(j) = True Then
                                        LastCycleStartFiltered = j
                                        Exit For
                                    End If
                                Next j
                                SSIndex = i
                                SSIndexFiltered = i
                                Exit For
                            End If
                        End If
                    End If
                Next i
            End If
        End If

        If IsNothing(Thermal85File) = False Then Thermal85File.Close()
        ' Warnings are shown only when a log window exists, but ErrorEncountered is set either
        ' way.
        If ErrStr <> "" Then
            ErrorEncountered = True
            If IsNothing(LogWin) = False Then
                MsgBox("Warnings encountered during processing.  Please check log file")
                LogWin.WriteLine("Warnings encountered during processing:" & ErrStr)
            End If
        End If

        Exit Sub
' Any runtime error jumps here, such as a Substring past the end of a short line or CSng on
' non-numeric text. The message names the checkpoint and the last line read. ErrorEncountered is
' set, the reader is closed, and the arrays are left as filled, untrimmed.
ErrHandler:
        MsgBox("Error occurred in GetCSVData method on DataSet " & SheetName & vbCrLf & "Last known checkpoint was " & SheetStructure_CheckPoint & _
               vbCrLf & "Last InputStr was " & vbCrLf & InputStr & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl)
        If IsNothing(LogWin) = False Then
            LogWin.WriteLine("Error occurred in GetCSVData method on DataSet " & SheetName & vbCrLf & "Last known checkpoint was " & SheetStructure_CheckPoint & _
                             vbCrLf & "Last InputStr was " & vbCrLf & InputStr & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl)
        End If
        ErrorEncountered = True
        If IsNothing(Thermal85File) = False Then Thermal85File.Close()
        Exit Sub
        Resume

    End Sub

End Class

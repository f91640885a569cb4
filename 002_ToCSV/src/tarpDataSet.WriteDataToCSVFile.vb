Option Strict Off
Option Explicit On

Imports System.IO
Imports Scripting

Partial Public Class tarpDataSet

#Region " Class Definitions "

    'Defined types of valid data in dataset
    Public Enum ValidData
        NodesOnly = 1
        TimestepsOnly = 2
        NodesAndTimestepsOnly = 3
        AllData = 4
    End Enum

#End Region

#Region " Public Variables "

    'Public variables used to define dataset

    'Read from Excel File

    'Exclusively for PREP2DFLOW input file generation

#End Region

#Region " Public Methods "

    'Main Sub to Kick Off All Data Export to CSV -- call this first
    Public Sub WriteDataToCSVFile(Optional ByRef Filename As String = "", Optional ByRef UseMatrixData As Boolean = False, Optional ByRef TruncateTimesteps As Boolean = True)

        'Define a blank string to be used for all comments
        Dim object_fso As New FileSystemObject
        Dim strOutput As String
        Dim strHeader As String                         'Header line repeated at the top of each split file
        Dim strComment As String

        'We need three indices to store the matrix
        Dim intIndex As Integer                         'This stores the index of the timestep (row index, i)
        Dim intIndex2 As Integer                        'This stores the index of the node (column index, J)
        Dim intMaxCol As Integer
        Dim intMaxRow As Integer
        Dim intSheetBaseNumber As Integer

        'File to store data
        Dim objFile As StreamWriter
        Dim objException As Exception

        strComment = "Defining file to write data"
        If DebugDataset Then MsgBox(strComment)

        'First thing, define the file to write the data
        If Filename = "" Then
            MsgBox("Filename " & Filename & " not specified...defaulting to directory for source file.")
            ' Filename is passed ByRef, so the caller's variable receives this default path. The
            ' default is the source file's folder with SheetName plus ".CSV".
            Filename = object_fso.GetParentFolderName(SourceFile) & "\" & SheetName & ".CSV"
        End If

        'If there is no data, then we need to get it
        strComment = "Calling GetCSVData"
        If DebugDataset Then MsgBox(strComment)
        ' Data is loaded only when no timestep has been read yet (New() sets NoTimesteps to -1)
        ' and MatrixData is not being used. The check below runs again in case loading found
        ' nothing.
        If NoTimesteps < 1 And UseMatrixData = False Then
            Call GetCSVData()
        End If

        'Make sure that there is data to output
        If NoTimesteps < 1 And UseMatrixData = False Then
            MsgBox("No data found to output")
            Exit Sub
        ElseIf IsNothing(MatrixData) And UseMatrixData = True Then
            MsgBox("No data found to output")
            Exit Sub
        Else

            ' Without UseMatrixData the matrix is filled from CSVData: one row per node, one
            ' column per timestep.
            If UseMatrixData = False Then
                ReDim MatrixData(NoNodes - 1, NoTimesteps - 1)
                For intIndex2 = 0 To NoNodes - 1
                    Dim strValues() As String = CSVData(intIndex2).Split(","c)
                    For intIndex = 0 To NoTimesteps - 1
                        MatrixData(intIndex2, intIndex) = strValues(intIndex)
                    Next intIndex
                Next intIndex2
            End If

            'Store the Filtering Criteria as Range Objects
            strComment = "Storing Data Filtering Criteria"
            If DebugDataset Then MsgBox(strComment)
            Dim RangeNode As New Common.NodeRange

            'Filter parameters are used to filter the output in both the TO and the TFULL
            If FilterOutput Then
                If FilterCriteria.Trim = "" Then
                    MsgBox("No Filter Criteria specified for filtered output.  Resetting FilterOutput to False")
                    ' Clearing FilterOutput changes the field itself, so later calls on this
                    ' object are also unfiltered.
                    FilterOutput = False
                Else
                    RangeNode.StoreRange(FilterCriteria)
                End If
            End If

            'Open the file to write to
            strComment = "Opening TextStream"
            If DebugDataset Then MsgBox(strComment)

            'Open StreamWriter as Filename and observe any potential errors
            Try
                objFile = New StreamWriter(Filename)

            Catch objException
                MsgBox("Filename " & Filename & " could not be accessed.  Please make sure it is not in use")
                ' The file could not be opened, so nothing has been written.
                Exit Sub
            End Try
            strComment = "TextStream Opened"
            If DebugDataset Then MsgBox(strComment)

            'Check if we need to transpose the output or not
            If TransposeOutput Then
                strComment = "Output is to be transposed"
                If DebugDataset Then MsgBox(strComment)

                'Define the number of columns and rows that can be written to the spreadsheet
                'Excel has a known limit of 256 columns and 65536 rows.  This means that the first
                'three columns and these rows / columns are used for other purposes (node number,
                'top of peak retrieval, timesteps, etc)
                intMaxCol = 255
                ' Rows left for timesteps shrink by one for each statistic turned on. With Min,
                ' Avg and Max on, this gives 65532 - 3 = 65529.
                intMaxRow = 65532

                'Give this code more flexibility by defining the maximium number of columns for output
                If IncludeMin = True Then intMaxRow = intMaxRow - 1
                If IncludeAvg = True Then intMaxRow = intMaxRow - 1
                If IncludeMax = True Then intMaxRow = intMaxRow - 1
                If IncludeTimeMin = True Then intMaxRow = intMaxRow - 1
                If IncludeTimeMax = True Then intMaxRow = intMaxRow - 1
                If IncludeDelta = True Then intMaxRow = intMaxRow - 1

                'Write the title row (timesteps) to the spreadsheet starting in C1
                If SourceParameter.Substring(0, 1) = "G" Then
                    strOutput = "Cond#"
                Else
                    strOutput = "Node#"
                End If

                'Define a field for the NoOutputNodes
                NoOutputNodes = 0

                'Once the first value has been written out, then we know that we can start at j = 1
                For intIndex2 = 0 To IIf(NoNodes > intMaxCol, intMaxCol - 1, NoNodes - 1)

                    'If we are filtering results, then first check to make sure that we actually
                    If FilterOutput = False OrElse (FilterOutput = True And RangeNode.CheckRange(NodeList(intIndex2))) Then
                        strOutput = strOutput & "," & NodeList(intIndex2)
                        ' NoOutputNodes ends up as the number of node columns actually written,
                        ' after filtering and the column bound.
                        NoOutputNodes = NoOutputNodes + 1
                    End If

                Next intIndex2

                'Write the Output
                objFile.WriteLine(strOutput)

                'Write out the data now. Start with the first row, moving down the rows until complete
                strComment = "Outputting Data"
                If DebugDataset Then MsgBox(strComment)

                NoOutputTimeSteps = 0

                For intIndex = 0 To NoTimesteps - 1
                    If OutputTimeStepsBool(intIndex) = True Then
                        ' A timestep label that is not numeric is copied as it stands, because
                        ' multiplying text inside a formula would not evaluate.
                        If ConvertTimeFrom = ConvertTimeTo Or IsNumeric(TimeSteps(intIndex)) = False Then
                            strOutput = TimeSteps(intIndex)
                        Else
                            ' The leading "=" makes the spreadsheet compute the converted time
                            ' when the file is opened. A timestep of 30 with factor 60 becomes =30
                            ' * 60.
                            strOutput = "=" & TimeSteps(intIndex) & " * " & ConversionArray(0, ConvertTimeFrom, ConvertTimeTo, 0)
                        End If

                        'Loop over each NODE (looping over columns)
                        For intIndex2 = 0 To IIf(NoNodes > intMaxCol, intMaxCol - 1, NoNodes - 1)
                            ' This uses the same node bound and filter test as the header loop, so
                            ' each value lands under its own node's heading.
                            If FilterOutput = False OrElse (FilterOutput = True And RangeNode.CheckRange(NodeList(intIndex2))) Then

                                'Make sure that there is a valid conversion.  If not, then divert to the next output option
                                If (ConvertParam1From = ConvertParam1To And ConvertParam2From = ConvertParam2To) = False And ((Data.Length <> 1 AndAlso Data(intIndex2, intIndex).ToString <> "") Or (Data.Length = 1 AndAlso MatrixData(intIndex2, intIndex) <> "")) Then

                                    'If the source data are currently in a string sometimes they do not retained their formatting.  Just dump the original
                                    '   string into the spreadsheet...may result in string to number messages go to the extension field, minor change
                                    '   in the display number spacing
                                    If Data.Length <> 1 Then
                                        strOutput = strOutput & ",=" & Data(intIndex2, intIndex).ToString
                                    Else
                                        strOutput = strOutput & ",=" & MatrixData(intIndex2, intIndex)
                                    End If

                                    'Add an '=' sign before the number is written to the spreadsheet (so Excel recognizes to treat this as a number)

                                    'Add the conversion factor to the end of the equation for excel to calculate
                                    If SourceParameter = "T" Then
                                        ' Temperature uses a factor plus an offset, and the
                                        ' spreadsheet works it out. With a factor of 2 and an
                                        ' offset of 5, a value of 10 is written as =10 * 2 + 5,
                                        ' which shows as 25.
                                        strOutput = strOutput & " * " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 0)
                                        strOutput = strOutput & " + " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 1)
                                    ElseIf SourceParameter = "Q" Then
                                        strOutput = strOutput & " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                    ElseIf SourceParameter = "Q""" Then
                                        strOutput = strOutput & " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                        strOutput = strOutput & " / " & ConversionArray(3, ConvertParam1From, ConvertParam1To, 0)
                                    ElseIf SourceParameter = "G" Then
                                        ' For conduit data the factor depends on the node type. L
                                        ' uses the Param1 units with table 4, and R uses the
                                        ' Param2 units with table 3. Any other type keeps the bare
                                        ' =value.
                                        If NodeTypeList(intIndex2) = "L" Then
                                            strOutput = strOutput & " * " & ConversionArray(4, ConvertParam1From, ConvertParam1To, 0)
                                        ElseIf NodeTypeList(intIndex2) = "R" Then
                                            strOutput = strOutput & " * " & ConversionArray(3, ConvertParam2From, ConvertParam2To, 0)
                                        End If
                                    ElseIf SourceParameter = "C" Then
                                        strOutput = strOutput & " * " & ConversionArray(6, ConvertParam1From, ConvertParam1To, 0)
                                    End If
                                Else
                                    'If this doesn't work, just copy the original string to the spreadsheet
                                    If Data.Length = 1 Then
                                        strOutput = strOutput & "," & MatrixData(intIndex2, intIndex).ToString
                                    Else
                                        strOutput = strOutput & "," & Data(intIndex2, intIndex).ToString
                                    End If
                                End If
                            End If
                        Next intIndex2

                        'Increment the number of output timesteps
                        NoOutputTimeSteps = NoOutputTimeSteps + 1

                        'Write the Output
                        objFile.WriteLine(strOutput)

                        'Identify when the row limit has been reached
                        If NoOutputTimeSteps = intMaxRow Then Exit For

                    End If
                Next intIndex

            Else

                'If we are not transposing data, then write the number of columns next
                strComment = "Output is not transposed"
                If DebugDataset Then MsgBox(strComment)

                'In this case, the columns are no longer the nodes, but rather the timestep
                intMaxCol = 255 - 3
                intMaxRow = 65534

                'Give this code more flexibility by defining the maximium number of columns for output
                If IncludeMin = True Then intMaxCol = intMaxCol - 1
                If IncludeAvg = True Then intMaxCol = intMaxCol - 1
                If IncludeMax = True Then intMaxCol = intMaxCol - 1
                If IncludeTimeMin = True Then intMaxCol = intMaxCol - 1
                If IncludeTimeMax = True Then intMaxCol = intMaxCol - 1
                If IncludeDelta = True Then intMaxCol = intMaxCol - 1

                'Sheets are typically named (sheet1, sheet 2, etc).  Define the sheet base number
                intSheetBaseNumber = 1

                'Check the type of data.  If we are looking at G Data we use cond#
                If SourceParameter.Substring(0, 1) = "G" Then
                    strOutput = "Cond#"
                Else
                    strOutput = "Node#"
                End If

                'call this outside the transpose loop
                NoOutputTimeSteps = 0

                'Loop through the number of timesteps
                For intIndex = 0 To NoTimesteps - 1

                    'If the user is trying to output a timestep that is selected for output then
                    If OutputTimeStepsBool(intIndex) = True Then

                        'Check to make sure that the number of rows is not exceeded
                        If NoOutputTimeSteps = intMaxCol Then

                            MsgBox("More Timesteps were found (" & NoTimesteps & ") than can be output (" & intMaxCol & ") for " & SheetName & "" & vbCrLf & "The data will be truncated in the ouptut" & vbCrLf & vbCrLf & "Solution Options:" & vbCrLf & "  1. Transpose the output" & vbCrLf & "  2. Only output selected Timesteps" & vbCrLf & "  3. Do not output Min, Avg, Max, etc if only a few more columns are needed")

                            'SSIndexFiltered, LAstCycleStartFiltered, LAstCycleEndFiltered
                            If LastCycleStartFiltered > intMaxCol Then LastCycleStartFiltered = intMaxCol - 1
                            If LastCycleEndFiltered > intMaxCol Then LastCycleEndFiltered = intMaxCol - 1
                            If SSIndexFiltered > intMaxCol Then SSIndexFiltered = intMaxCol - 1

                            ' The node rows below test the same OutputTimeStepsBool flags, so
                            ' clearing them keeps every row the same width as the header. The
                            ' cleared flags stay changed on this object after the sub returns.
                            For l As Long = intIndex To NoTimesteps - 1
                                OutputTimeStepsBool(l) = False
                            Next l

                            Exit For

                        End If

                        'Write the title row (timesteps) to the spreadsheet starting in C1
                        If ConvertTimeFrom = ConvertTimeTo Or IsNumeric(TimeSteps(intIndex)) = False Then
                            strOutput = strOutput & "," & TimeSteps(intIndex)
                        Else
                            strOutput = strOutput & ",=" & TimeSteps(intIndex) & " * " & ConversionArray(0, ConvertTimeFrom, ConvertTimeTo, 0)
                        End If

                        'Increment the number of output timesteps
                        NoOutputTimeSteps = NoOutputTimeSteps + 1

                    End If
                Next intIndex

                'Write the Output
                objFile.WriteLine(strOutput)
                ' The header is kept here, after truncation has already cut the timestep list.
                ' Later files then repeat exactly the columns written to the first file.
                strHeader = strOutput

                'Write out the data now. Start with the first row, moving down the rows until complete
                strComment = "Outputting Data"
                If DebugDataset Then MsgBox(strComment)

                'Initialize NoOutputNodes
                NoOutputNodes = 0

                'If we are not converting parameters, then just write the data to a spreadsheet.
                For intIndex2 = 0 To NoNodes - 1
                    'Make sure that there are data to output

                    'If we are filtering results, then first check to make sure that we actually
                    If FilterOutput = False OrElse (FilterOutput = True AndAlso RangeNode.CheckRange(NodeList(intIndex2))) Then

                        NoOutputNodes = NoOutputNodes + 1

                        'Write the number of nodes at the beginning of each row
                        strOutput = NodeList(intIndex2)

                        'call this outside the transpose loop
                        NoOutputTimeSteps = 0

                        'Loop over each TIMESTEP (looping over rows)
                        For intIndex = 0 To NoTimesteps - 1

                            'Only include data where the output field is defined to be TRUE
                            If OutputTimeStepsBool(intIndex) = True Then

                                'Make sure that there is a valid conversion.  If not, then divert to the next output option
                                If (ConvertParam1From = ConvertParam1To And ConvertParam2From = ConvertParam2To) = False And ((Data.Length > 1 AndAlso Data(intIndex2, intIndex).ToString <> "") Or (Data.Length = 1 AndAlso MatrixData(intIndex2, intIndex) <> "")) Then

                                    'Add an '=' sign before the number is written to the spreadsheet (so Excel recognizes to treat this as a number)

                                    If Data.Length <> 1 Then
                                        strOutput = strOutput & ",=" & Data(intIndex2, intIndex).ToString
                                    Else
                                        strOutput = strOutput & ",=" & MatrixData(intIndex2, intIndex)
                                    End If

                                    'Add the conversion factor to the end of the equation for excel to calculate
                                    If SourceParameter = "T" Then
                                        strOutput = strOutput & " * " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 0)
                                        strOutput = strOutput & " + " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 1)
                                    ElseIf SourceParameter = "Q" Then
                                        strOutput = strOutput & " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                    ElseIf SourceParameter = "Q""" Then
                                        strOutput = strOutput & " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                        strOutput = strOutput & " / " & ConversionArray(3, ConvertParam1From, ConvertParam1To, 0)
                                    ElseIf SourceParameter = "G" Then
                                        ' L uses the Param1 units with table 4, and R uses the
                                        ' Param2 units with table 3. Any other type gets no
                                        ' factor.
                                        If NodeTypeList(intIndex2) = "L" Then
                                            strOutput = strOutput & " * " & ConversionArray(4, ConvertParam1From, ConvertParam1To, 0)
                                        ElseIf NodeTypeList(intIndex2) = "R" Then
                                            strOutput = strOutput & " * " & ConversionArray(3, ConvertParam2From, ConvertParam2To, 0)
                                        End If
                                    ElseIf SourceParameter = "C" Then
                                        strOutput = strOutput & " * " & ConversionArray(6, ConvertParam1From, ConvertParam1To, 0)
                                    End If
                                Else
                                    'Just copy the original string directly to the spreadsheet
                                    If Data.Length = 1 Then
                                        strOutput = strOutput & "," & MatrixData(intIndex2, intIndex)
                                    Else
                                        strOutput = strOutput & "," & Data(intIndex2, intIndex).ToString
                                    End If
                                End If

                                NoOutputTimeSteps = NoOutputTimeSteps + 1

                                ' The counter goes up after the value is added, so a row stops at
                                ' intMaxCol values, matching the truncated header.
                                If NoOutputTimeSteps = intMaxCol Then
                                    Exit For
                                End If

                            End If
                        Next intIndex

                        'Write the Output
                        objFile.WriteLine(strOutput)

                        ' Every 65534 node rows the output moves on to a new numbered file, so
                        ' each file holds at most the header row plus 65534 data rows, which is
                        ' 65535 rows in all.
                        If NoOutputNodes Mod 65534 = 0 Then
                            strComment = "Splitting data over multiple sheets"
                            If DebugDataset Then MsgBox(strComment)

                            objFile.Close()
                            objFile = Nothing

                            'Increment the filename
                            intSheetBaseNumber = intSheetBaseNumber + 1

                            Try
                                ' The new file sits in the same folder and gets the running number
                                ' put before the extension. For example, Flow.CSV is followed by
                                ' Flow2.CSV, then Flow3.CSV.
                                objFile = New StreamWriter(object_fso.GetParentFolderName(Filename) & "\" & object_fso.GetBaseName(Filename) & CStr(intSheetBaseNumber) & "." & object_fso.GetExtensionName(Filename))
                                ' Each split file starts with the same timestep header as the
                                ' first file, so its columns read the same way.
                                objFile.WriteLine(strHeader)
                            Catch objException
                                MsgBox("Filename " & object_fso.GetParentFolderName(Filename) & "\" & object_fso.GetBaseName(Filename) & CStr(intSheetBaseNumber) & "." & object_fso.GetExtensionName(Filename) & " could not be accessed.  Please make sure it is not in use")
                                ' The previous file is already closed and cleared, so leaving here
                                ' leaves no file open. The files written so far stay on disk.
                                Exit Sub
                            End Try
                        End If

                    End If
                Next intIndex2

            End If

            'Close the file
            If IsNothing(objFile) = False Then objFile.Close()

        End If

    End Sub

#End Region

End Class

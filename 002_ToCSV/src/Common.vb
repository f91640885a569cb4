' Shared helpers for splitting and replacing text, ordering values, sorting and searching arrays,
' finding files on local drives, a reversible XOR string transform, fixed-width number formatting,
' and parsing and checking node ranges. CompareValues is the hub: QuickSort and BinarySearch route
' every ordering decision through it, and its comma-hierarchy mode calls ParseString to split each
' value. FindFile calls GetDrivesList when it is given no folder, and hands back its result by
' rewriting the FileName argument. The module-level fields hold program-wide settings, including
' one ini_info record of paths and flags. A NodeRange needs StoreRange before CheckRange, because
' CheckRange reads the arrays that StoreRange fills.
Imports System.Math
Imports System.IO

Module Common
    Public thermal_model_no_conds As Integer
    ''' <summary>
    ''' Declared with no As clause, so both fields are typed Object.
    ''' </summary>
    Public text_editor_loc, file_loc
    ''' <summary>
    ''' Picks how CompareValues orders two values: LongThenString compares as Double when both are
    ''' numeric and as strings otherwise; StringLength compares only lengths;
    ''' CommaSeparatedHeirarchy compares comma-separated numeric fields left to right.
    ''' </summary>
    Public Enum CompareOptions
        LongThenString
        StringLength
        CommaSeparatedHeirarchy
    End Enum
    ''' <summary>
    ''' Holds one ini_info record, the structure of String and Boolean settings declared at the end
    ''' of this module.
    ''' </summary>
    Public cur_ini As ini_info
    Public thermal_ini_loc As String
    Public timed_ok As Boolean
    Public msgbox_duration As Integer
    '-------------------------------------------------------------------------------
    Function ParseString(ByRef InputStr As String, ByVal Separator As Object, ByRef NoEntries As Integer, Optional ByRef TrimValues As Boolean = True) As String()
        Dim strTemp As String
        Dim ArrayCounter As Integer, StartPos As Integer, ii As Integer, jj As Integer, FieldWidth As Short
        Dim ParsedStrings() As String
        If Not IsArray(Separator) Then
            If TypeName(Separator) = "Byte" Or TypeName(Separator) = "Integer" Or TypeName(Separator) = "Long" Then
                'split into equal size pieces
                FieldWidth = Separator
                'we want to make sure and add in the last bit, no matter how small
                NoEntries = Int(Len(InputStr) / FieldWidth) + IIf(Len(InputStr) Mod FieldWidth <> 0, 1, 0)
                ' Example: "abcdefg" with width 3 gives Int(7/3) = 2 plus 1 for the remainder, so
                ' three pieces "abc", "def" and "g". Empty input gives zero pieces and an empty
                ' array.
                ReDim ParsedStrings(NoEntries - 1)
                For ii = 0 To NoEntries - 1
                    ParsedStrings(ii) = Mid(InputStr, ii * FieldWidth + 1, FieldWidth)
                    If TrimValues Then ParsedStrings(ii) = Trim(ParsedStrings(ii))
                Next
                ParseString = ParsedStrings
            ElseIf TypeName(Separator) = "String" Then
                '    'we're receiving a single string to use as the string delimiter
                ParsedStrings = Split(InputStr, CStr(Separator))
                ' Split yields every field, including empty ones between adjacent delimiters, so
                ' the count is the upper bound plus one.
                NoEntries = UBound(ParsedStrings) + 1
                If TrimValues Then
                    For ii = 0 To NoEntries - 1
                        ParsedStrings(ii) = Trim(ParsedStrings(ii))
                    Next
                End If
                ParseString = ParsedStrings
            Else
                MsgBox("Illegal delimiter type entered")
                ParseString = Nothing
                NoEntries = -1
            End If
        Else
            If TypeName(Separator(0)) = "Byte" Or TypeName(Separator(0)) = "Integer" Or TypeName(Separator(0)) = "Long" Then
                'we're parsing on exactly defined field widths
                'make sure all array values are numeric
                NoEntries = UBound(Separator) + 1
                ReDim ParsedStrings(NoEntries - 1)
                ArrayCounter = 1
                For ii = 0 To NoEntries - 1
                    If Not IsNumeric(Separator(ii)) Then
                        MsgBox("Illegal value entered in Field Width Array")
                        ParseString = Nothing
                        NoEntries = -1
                        ' Any non-numeric width stops the whole parse rather than skipping that
                        ' one field.
                        GoTo Exit_Point
                    Else
                        ParsedStrings(ii) = Mid(InputStr, ArrayCounter, CShort(Separator(ii)))
                        ArrayCounter += Separator(ii)
                    End If
                Next
                ParseString = ParsedStrings
            ElseIf TypeName(Separator(0)) = "String" Then
                'we're parsing on a specific delimiter string
                ReDim ParsedStrings(20)
                ' The array starts with 21 slots and grows by 20 whenever the next index passes
                ' the upper bound. strTemp is a single character, so only one-character delimiters
                ' can ever match.
                ArrayCounter = 1
                NoEntries = 0
                For ii = 1 To Len(InputStr)
                    strTemp = Mid(InputStr, ii, 1)
                    For jj = 0 To UBound(Separator)
                        If TypeName(Separator(jj)) = "String" Then
                            If strTemp = Separator(jj) Then
                                ' Takes the text from the start of the current field up to the
                                ' character before the delimiter, then moves the field start past
                                ' the delimiter.
                                ParsedStrings(NoEntries) = Mid(InputStr, ArrayCounter, ii - ArrayCounter)
                                If TrimValues Then
                                    ParsedStrings(NoEntries) = Trim(ParsedStrings(NoEntries))
                                End If
                                ArrayCounter = ii + 1
                                NoEntries += 1
                                Exit For
                            ElseIf ii = Len(InputStr) Then
                                ' On the final character, when it is not a delimiter, the rest of
                                ' the string is stored in the next slot but not counted yet; the
                                ' count is added after the loop.
                                ParsedStrings(NoEntries) = Mid(InputStr, ArrayCounter, ii - ArrayCounter + 1)
                                If TrimValues Then
                                    ParsedStrings(NoEntries) = Trim(ParsedStrings(NoEntries))
                                End If
                            End If
                            If NoEntries > UBound(ParsedStrings) Then
                                ReDim Preserve ParsedStrings(NoEntries + 20)
                            End If
                        End If
                    Next
                Next
                'text after the last delimiter was stored as the final field above
                If ArrayCounter <= Len(InputStr) Then NoEntries += 1
                ' ReDim to NoEntries, not NoEntries - 1, keeps one extra slot, so callers should
                ' loop with NoEntries and not with UBound.
                ReDim Preserve ParsedStrings(NoEntries)
                ParseString = ParsedStrings
            End If
        End If
Exit_Point:
    End Function

    ''' <summary>
    ''' Find and ReplaceWith may each be one string or an array of strings; a single string is
    ''' wrapped in a one-element array so that one loop serves both forms. Pairs are applied in
    ''' order, each to the output of the one before, so Find {"a","b"} with ReplaceWith {"b","c"}
    ''' turns "a" into "c".
    ''' </summary>
    Function ReplaceString(ByRef InputStr As String, ByVal Find As Object, ByVal ReplaceWith As Object) As String
        Dim strTempStr As String, ii As Short
        If Not IsArray(Find) Then
            If TypeName(Find) = "String" Then
                Find = New Object() {CStr(Find)}
            Else
                MsgBox("Only string expressions are valid for the Find parameter")
                Goto Exit_Point
            End If
        End If
        If Not IsArray(ReplaceWith) Then
            If TypeName(ReplaceWith) = "String" Then
                ReplaceWith = New Object() {CStr(ReplaceWith)}
            Else
                MsgBox("Only string expressions are valid for the ReplaceWith parameter")
                Goto Exit_Point
            End If
        End If
        ' Arrays of unequal length show a message and return without setting the result.
        If UBound(ReplaceWith) <> UBound(Find) Then
            MsgBox("The Find array and the ReplaceWith array must have the same dimensions")
            Goto Exit_Point
        Else
            strTempStr = InputStr
            For ii = 0 To UBound(Find)
                strTempStr = Replace(strTempStr, (CStr(Find(ii))), (CStr(ReplaceWith(ii))))
            Next
        End If
        ReplaceString = strTempStr
Exit_Point:
    End Function

    ''' <summary>
    ''' Recursive quicksort that partitions around the middle element and sorts SortArray in place
    ''' from First to Last inclusive. Up to four companion arrays get the same swaps so their
    ''' entries stay aligned with SortArray. With SortIndexFor2D set, SortArray is two-dimensional
    ''' and is ordered by that column; KeepIndexesTogether swaps whole rows, otherwise only that
    ''' column is swapped.
    ''' </summary>
    Sub QuickSort(ByRef SortArray As Object, ByVal First As Integer, ByVal Last As Integer, Optional ByRef SortAscending As Object = True, Optional ByRef CompareMethod As CompareOptions = CompareOptions.LongThenString, Optional ByRef SecondArray As Object = Nothing, Optional ByRef ThirdArray As Object = Nothing, Optional ByRef FourthArray As Object = Nothing, Optional ByRef FifthArray As Object = Nothing, Optional ByRef SortIndexFor2D As Short = -1, Optional ByRef KeepIndexesTogether As Boolean = False)
        Dim PivotValue, intTemp, PivotValue2, PivotValue3, PivotValue4, PivotValue5 As Object, LengthArray, UpperLimit, LowerLimit, i, k, l, m, n, o As Integer, bContinue As Boolean
        Dim SortByThree, SortByFour, SortByFive, SortBySix As Boolean
        ' Any run-time error jumps to the handler, which reports it and ends this call.
        On Error GoTo ErrorInQuickSort
        If Not IsNothing(SecondArray) Then SortByThree = True
        If Not IsNothing(ThirdArray) Then SortByFour = True
        If Not IsNothing(FourthArray) Then SortByFive = True
        If Not IsNothing(FifthArray) Then SortBySix = True
        LowerLimit = First
        UpperLimit = Last
        If SortIndexFor2D = -1 Then
            ' The pivot value is copied once, so later swaps do not change what the scans compare
            ' against.
            PivotValue = SortArray((First + Last) / 2)
        Else
            PivotValue = SortArray((First + Last) / 2, SortIndexFor2D)
        End If
        Do
            If SortIndexFor2D = -1 Then
                If SortAscending Then
                    ' The comparisons are strict, so an element equal to the pivot stops both
                    ' scans; the pivot itself therefore keeps each scan inside the range.
                    Do While CBool(CompareValues(SortArray(LowerLimit), PivotValue, "<", CompareMethod))
                        LowerLimit = LowerLimit + 1
                    Loop 'while loop
                    Do While CBool(CompareValues(SortArray(UpperLimit), PivotValue, ">", CompareMethod))
                        UpperLimit = UpperLimit - 1
                    Loop 'while loop
                Else
                    ' Descending order reverses both tests, so larger values gather on the low
                    ' side.
                    Do While CBool(CompareValues(SortArray(LowerLimit), PivotValue, ">", CompareMethod))
                        LowerLimit = LowerLimit + 1
                    Loop 'while loop
                    Do While CBool(CompareValues(SortArray(UpperLimit), PivotValue, "<", CompareMethod))
                        UpperLimit = UpperLimit - 1
                    Loop 'while loop
                End If
            Else
                'sort this two-dimensional array by the column slice specified by the user
                If SortAscending Then
                    Do While CBool(CompareValues(SortArray(LowerLimit, SortIndexFor2D), PivotValue, "<", CompareMethod))
                        LowerLimit = LowerLimit + 1
                    Loop 'while loop
                    Do While CBool(CompareValues(SortArray(UpperLimit, SortIndexFor2D), PivotValue, ">", CompareMethod))
                        UpperLimit = UpperLimit - 1
                    Loop 'while loop
                Else
                    Do While CBool(CompareValues(SortArray(LowerLimit, SortIndexFor2D), PivotValue, ">", CompareMethod))
                        LowerLimit = LowerLimit + 1
                    Loop 'while loop
                    Do While CBool(CompareValues(SortArray(UpperLimit, SortIndexFor2D), PivotValue, "<", CompareMethod))
                        UpperLimit = UpperLimit - 1
                    Loop 'while loop
                End If
            End If
            ' Swaps the two out-of-place elements, then steps both limits inward; once they cross,
            ' First..UpperLimit holds values on one side of the pivot and LowerLimit..Last the
            ' other.
            If LowerLimit <= UpperLimit Then
                If SortIndexFor2D = -1 Then
                    intTemp = SortArray(LowerLimit)
                    SortArray(LowerLimit) = SortArray(UpperLimit)
                    SortArray(UpperLimit) = intTemp
                    If SortByThree Then
                        intTemp = SecondArray(LowerLimit)
                        SecondArray(LowerLimit) = SecondArray(UpperLimit)
                        SecondArray(UpperLimit) = intTemp
                    End If
                    If SortByFour Then
                        intTemp = ThirdArray(LowerLimit)
                        ThirdArray(LowerLimit) = ThirdArray(UpperLimit)
                        ThirdArray(UpperLimit) = intTemp
                    End If
                    If SortByFive Then
                        intTemp = FourthArray(LowerLimit)
                        FourthArray(LowerLimit) = FourthArray(UpperLimit)
                        FourthArray(UpperLimit) = intTemp
                    End If
                    If SortBySix Then
                        intTemp = FifthArray(LowerLimit)
                        FifthArray(LowerLimit) = FifthArray(UpperLimit)
                        FifthArray(UpperLimit) = intTemp
                    End If
                Else
                    If KeepIndexesTogether Then
                        ' Swaps every column of the two rows, so each row moves as a unit.
                        For o = 0 To UBound(SortArray, 2)
                            intTemp = SortArray(LowerLimit, o)
                            SortArray(LowerLimit, o) = SortArray(UpperLimit, o)
                            SortArray(UpperLimit, o) = intTemp
                        Next
                    Else
                        intTemp = SortArray(LowerLimit, SortIndexFor2D)
                        SortArray(LowerLimit, SortIndexFor2D) = SortArray(UpperLimit, SortIndexFor2D)
                        SortArray(UpperLimit, SortIndexFor2D) = intTemp
                    End If
                    If SortByThree Then
                        If KeepIndexesTogether Then
                            For n = 0 To UBound(SecondArray, 2)
                                intTemp = SecondArray(LowerLimit, n)
                                SecondArray(LowerLimit, n) = SecondArray(UpperLimit, n)
                                SecondArray(UpperLimit, n) = intTemp
                            Next
                        Else
                            ' In column-only mode a companion array is swapped only when it has
                            ' the sort column; narrower arrays are left as they are.
                            If SortIndexFor2D <= UBound(SecondArray, 2) Then
                                intTemp = SecondArray(LowerLimit, SortIndexFor2D)
                                SecondArray(LowerLimit, SortIndexFor2D) = SecondArray(UpperLimit, SortIndexFor2D)
                                SecondArray(UpperLimit, SortIndexFor2D) = intTemp
                            End If
                        End If
                    End If
                    If SortByFour Then
                        If KeepIndexesTogether Then
                            For m = 0 To UBound(ThirdArray, 2)
                                intTemp = ThirdArray(LowerLimit, m)
                                ThirdArray(LowerLimit, m) = ThirdArray(UpperLimit, m)
                                ThirdArray(UpperLimit, m) = intTemp
                            Next
                        Else
                            If SortIndexFor2D <= UBound(ThirdArray, 2) Then
                                intTemp = ThirdArray(LowerLimit, SortIndexFor2D)
                                ThirdArray(LowerLimit, SortIndexFor2D) = ThirdArray(UpperLimit, SortIndexFor2D)
                                ThirdArray(UpperLimit, SortIndexFor2D) = intTemp
                            End If
                        End If
                    End If
                    If SortByFive Then
                        If KeepIndexesTogether Then
                            For l = 0 To UBound(FourthArray, 2)
                                intTemp = FourthArray(LowerLimit, l)
                                FourthArray(LowerLimit, l) = FourthArray(UpperLimit, l)
                                FourthArray(UpperLimit, l) = intTemp
                            Next
                        Else
                            If SortIndexFor2D <= UBound(FourthArray, 2) Then
                                intTemp = FourthArray(LowerLimit, SortIndexFor2D)
                                FourthArray(LowerLimit, SortIndexFor2D) = FourthArray(UpperLimit, SortIndexFor2D)
                                FourthArray(UpperLimit, SortIndexFor2D) = intTemp
                            End If
                        End If
                    End If
                    If SortBySix Then
                        If KeepIndexesTogether Then
                            For k = 0 To UBound(FifthArray, 2)
                                intTemp = FifthArray(LowerLimit, k)
                                FifthArray(LowerLimit, k) = FifthArray(UpperLimit, k)
                                FifthArray(UpperLimit, k) = intTemp
                            Next
                        Else
                            If SortIndexFor2D <= UBound(FifthArray, 2) Then
                                intTemp = FifthArray(LowerLimit, SortIndexFor2D)
                                FifthArray(LowerLimit, SortIndexFor2D) = FifthArray(UpperLimit, SortIndexFor2D)
                                FifthArray(UpperLimit, SortIndexFor2D) = intTemp
                            End If
                        End If
                    End If
                End If
                LowerLimit = LowerLimit + 1
                UpperLimit = UpperLimit - 1
            End If
        Loop Until LowerLimit > UpperLimit
        ' Recurses only into sides that still hold more than one element, and passes every option
        ' on so that companions keep receiving the same swaps.
        If First < UpperLimit Then QuickSort(SortArray, First, UpperLimit, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether)
        If LowerLimit < Last Then QuickSort(SortArray, LowerLimit, Last, SortAscending, CompareMethod, SecondArray, ThirdArray, FourthArray, FifthArray, SortIndexFor2D, KeepIndexesTogether)
        Exit Sub
ErrorInQuickSort:
        ' Shows the error and returns without raising it again, so the range may be left partly
        ' sorted.
        MsgBox("Error in QuickSort" & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl & vbCrLf & "Please contact Sample Vendor at support@vendor.example")
        Exit Sub
        Resume
    End Sub

    ''' <summary>
    ''' Returns whether Value1 CompareType Value2 holds under CompareMethod. Operators may be
    ''' written as symbols or codes: &gt;= GE, &gt; GT, &lt;= LE, &lt; LT, = EQ, and &lt;&gt; NE or
    ''' !=. An operator not in this list makes the result False.
    ''' </summary>
    Function CompareValues(ByVal Value1 As Object, ByVal Value2 As Object, ByRef CompareType As String, ByRef CompareMethod As CompareOptions)
        Dim i, intFieldNo, NoFields, NoFields2 As Integer, FirstTime As Boolean, ThisValue1, ThisValue2
        ' And binds tighter than Or, so this branch runs when both values are numeric under
        ' LongThenString, or whenever the method is StringLength.
        If IsNumeric(Value1) And IsNumeric(Value2) And CompareMethod = CompareOptions.LongThenString Or CompareMethod = CompareOptions.StringLength Then
            If CompareMethod = CompareOptions.StringLength Then
                ' Only lengths are compared: "abc" against "de" compares 3 with 2, so ">" is True
                ' even though "abc" sorts first as text.
                Value1 = Len(Value1)
                Value2 = Len(Value2)
            Else
                Value1 = CDbl(Value1)
                Value2 = CDbl(Value2)
            End If
            CompareValues = False
            If (">=" = CompareType Or "GE" = CompareType) And Value1 >= Value2 Then
                CompareValues = True
            ElseIf (">" = CompareType Or "GT" = CompareType) And Value1 > Value2 Then
                CompareValues = True
            ElseIf ("<=" = CompareType Or "LE" = CompareType) And Value1 <= Value2 Then
                CompareValues = True
            ElseIf ("<" = CompareType Or "LT" = CompareType) And Value1 < Value2 Then
                CompareValues = True
            ElseIf ("=" = CompareType Or "EQ" = CompareType) And Value1 = Value2 Then
                CompareValues = True
            ElseIf ("<>" = CompareType Or "NE" = CompareType Or "!=" = CompareType) And Value1 <> Value2 Then
                CompareValues = True
            End If
        Else
            If CompareMethod = CompareOptions.LongThenString Then
                ' The arguments are reversed, so i = 1 means Value1 sorts before Value2. That is
                ' why "<" tests i = 1 and ">" tests i = -1: for "apple" and "banana",
                ' StrComp("banana", "apple") = 1, so "<" is True.
                i = StrComp(Value2, Value1)
                CompareValues = False
                If (">=" = CompareType Or "GE" = CompareType) And i <= 0 Then
                    CompareValues = True
                ElseIf (">" = CompareType Or "GT" = CompareType) And i = -1 Then
                    CompareValues = True
                ElseIf ("<=" = CompareType Or "LE" = CompareType) And i >= 0 Then
                    CompareValues = True
                ElseIf ("<" = CompareType Or "LT" = CompareType) And i = 1 Then
                    CompareValues = True
                ElseIf ("=" = CompareType Or "EQ" = CompareType) And i = 0 Then
                    CompareValues = True
                ElseIf ("<>" = CompareType Or "NE" = CompareType Or "!=" = CompareType) And i <> 0 Then
                    CompareValues = True
                End If
            ElseIf CompareMethod = CompareOptions.CommaSeparatedHeirarchy Then
                ' Each value is split on commas and each field is compared as a Double. For
                ' "1,2,3" against "1,3" the first fields tie and the second fields give 2 < 3, so
                ' "<" is True.
                ThisValue1 = ParseString(CStr(Value1), ",", NoFields, True)
                ThisValue2 = ParseString(CStr(Value2), ",", NoFields2, True)
                ' Only the fields both values have are compared; the first unequal pair decides
                ' the result and the function returns there.
                For intFieldNo = 1 To IIf(NoFields > NoFields2, NoFields2, NoFields)
                    Value1 = CDbl(ThisValue1(intFieldNo - 1))
                    Value2 = CDbl(ThisValue2(intFieldNo - 1))
                    If Value1 = Value2 Then
                        'we gotta look at each subfield until they are not equal
                        CompareValues = False
                    Else
                        CompareValues = False
                        If (">=" = CompareType Or "GE" = CompareType) And Value1 >= Value2 Then
                            CompareValues = True
                        ElseIf (">" = CompareType Or "GT" = CompareType) And Value1 > Value2 Then
                            CompareValues = True
                        ElseIf ("<=" = CompareType Or "LE" = CompareType) And Value1 <= Value2 Then
                            CompareValues = True
                        ElseIf ("<" = CompareType Or "LT" = CompareType) And Value1 < Value2 Then
                            CompareValues = True
                        ElseIf ("=" = CompareType Or "EQ" = CompareType) And Value1 = Value2 Then
                            CompareValues = True
                        ElseIf ("<>" = CompareType Or "NE" = CompareType Or "!=" = CompareType) And Value1 <> Value2 Then
                            CompareValues = True
                        End If
                        Exit Function
                    End If
                Next
                'if we reach this point we know that all the fields were equal upto that point
                CompareValues = IIf(NoFields > NoFields2, False, True)
                If CompareType Like "*<*" Then CompareValues = Not CompareValues
                'with as many fields on each side the two values are equal
                If NoFields = NoFields2 Then CompareValues = (CompareType = ">=" Or CompareType = "GE" Or CompareType = "<=" Or CompareType = "LE" Or CompareType = "=" Or CompareType = "EQ")
            End If
        End If
    End Function

    ''' <summary>
    ''' Looks up TestValue in an array sorted ascending under the same CompareMethod, in one
    ''' dimension or by one column of a 2D array. It returns the index of a match and -1 when the
    ''' probes run out. The probe starts at half of the smallest power of two above UBound and moves
    ''' up or down by a step that halves each pass.
    ''' </summary>
    Function BinarySearch(ByRef TestValue As Object, ByRef LookupArray As Object, Optional ByVal CompareMethod As CompareOptions = CompareOptions.LongThenString, Optional ByRef LookupIndexFor2D As Short = -1) As Integer
        Dim LookupLength, LookupOffset, ThisIndex As Integer, LogOffset As Integer, diff As Boolean
        On Error GoTo ErrorInBinarySearch
        LookupLength = UBound(LookupArray)
        LogOffset = 1
        ' Example: UBound 5 doubles LogOffset 1, 2, 4, 8, so the first probe is index 4 with step
        ' 4; the next probe is index 2 or 6 with step 2.
        Do Until LookupLength < LogOffset
            LogOffset = LogOffset * 2
        Loop
        LookupLength = UBound(LookupArray)
        ThisIndex = LogOffset / 2
        LookupOffset = LogOffset / 2
        If LookupIndexFor2D = -1 Then
            ' Index 0 is checked first with a plain equality test, because the halving probes
            ' start near the middle.
            If LookupArray(0) = TestValue Then
                ThisIndex = 0
                diff = True
                BinarySearch = 0
                Exit Function
            End If
        Else
            If LookupArray(0, LookupIndexFor2D) = TestValue Then
                ThisIndex = 0
                diff = True
                BinarySearch = 0
                Exit Function
            End If
        End If
        Do While (LookupOffset > 0.25)
            If LookupIndexFor2D = -1 Then
                ' A probe past the last index moves down, which can happen because the power of
                ' two can exceed the array length.
                If ThisIndex > LookupLength Then
                    ThisIndex = ThisIndex - (LookupOffset / 2)
                    LookupOffset = LookupOffset / 2
                ElseIf CBool(CompareValues(LookupArray(ThisIndex), TestValue, "<", CompareMethod)) Then
                    ThisIndex = ThisIndex + (LookupOffset / 2)
                    LookupOffset = LookupOffset / 2
                ElseIf CBool(CompareValues(LookupArray(ThisIndex), TestValue, ">", CompareMethod)) Then
                    ThisIndex = ThisIndex - (LookupOffset / 2)
                    LookupOffset = LookupOffset / 2
                ElseIf CBool(CompareValues(LookupArray(ThisIndex), TestValue, "=", CompareMethod)) Then
                    BinarySearch = ThisIndex
                    Exit Function
                Else
                    ThisIndex = LookupLength / 2
                    LookupOffset = LookupLength / 2
                End If
            Else
                If ThisIndex > LookupLength Then
                    ThisIndex = ThisIndex - (LookupOffset / 2)
                    LookupOffset = LookupOffset / 2
                ElseIf CBool(CompareValues(LookupArray(ThisIndex, LookupIndexFor2D), TestValue, "<", CompareMethod)) Then
                    ThisIndex = ThisIndex + (LookupOffset / 2)
                    LookupOffset = LookupOffset / 2
                ElseIf CBool(CompareValues(LookupArray(ThisIndex, LookupIndexFor2D), TestValue, ">", CompareMethod)) Then
                    ThisIndex = ThisIndex - (LookupOffset / 2)
                    LookupOffset = LookupOffset / 2
                ElseIf CBool(CompareValues(LookupArray(ThisIndex, LookupIndexFor2D), TestValue, "=", CompareMethod)) Then
                    BinarySearch = ThisIndex
                    Exit Function
                Else
                    ThisIndex = LookupLength / 2
                    LookupOffset = LookupLength / 2
                End If
            End If
            ' Once the step has shrunk to nothing without a match, the result is -1.
            If LookupOffset <= 0.25 Then
                If Not diff Then
                    BinarySearch = -1
                Else
                    Stop
                End If
                Exit Function
            End If
        Loop
        Exit Function
ErrorInBinarySearch:
        MsgBox("Error in BinarySearch" & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl & vbCrLf & "Please contact Sample Vendor at support@vendor.example")
        Exit Function
        Resume Exit_Point
Exit_Point:
        Exit Function
    End Function

    ''' <summary>
    ''' Lists the drive letters, upper-cased and without a colon, of drives that are not network,
    ''' removable or CD-ROM drives, using the Scripting runtime. The buffer holds 101 letters and is
    ''' trimmed to the number found. On an error it returns the single letter "C".
    ''' </summary>
    Function GetDrivesList() As String()
        Dim FS As Scripting.FileSystemObject, Drive As Scripting.Drive, DrivesList(100) As String, DrivesCollection As Scripting.Drives, i As Integer
        On Error GoTo ErrorInGetDrivesList
        i = 0
        FS = New Scripting.FileSystemObject
        DrivesCollection = FS.Drives
        For Each Drive In DrivesCollection
            With Drive
                ' The jump lands on the label just before Next, so a skipped drive does not
                ' advance the counter.
                If .DriveType = Scripting.DriveTypeConst.Remote Or .DriveType = Scripting.DriveTypeConst.Removable Or .DriveType = Scripting.DriveTypeConst.CDRom Then GoTo GetNextDrive
                DrivesList(i) = .DriveLetter.ToUpper
                i += 1
            End With
GetNextDrive:
        Next
        ' When no drive qualifies, i is 0 and the array becomes empty.
        ReDim Preserve DrivesList(i - 1)
        GetDrivesList = DrivesList
        Exit Function
ErrorInGetDrivesList:
        MsgBox("Error in GetDrivesList" & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl & vbCrLf & "Please contact Sample Vendor at support@vendor.example")
        ReDim GetDrivesList(0)
        GetDrivesList(0) = "C"
    End Function

    ''' <summary>
    ''' Reads a text file line by line and tracks the share of bytes read, adding two to each line
    ''' length for the line break. For a 1000-byte file, one 50-character line gives 52 bytes, or 5
    ''' percent. A missing file leads to no action, and the lines read are not kept.
    ''' </summary>
    Sub GenericRead(ByVal FileStr As String)
        Dim FS As New Scripting.FileSystemObject, FileLen As Single, LineIn As String, IncrementAmount, PrevIncrement As Byte, FileReader As StreamReader, BytesCounter As Single
        ' Breaks into the debugger when one is attached.
        If Diagnostics.Debugger.IsAttached Then Stop
        If Not FS.FileExists(FileStr) Then
        Else
            FileLen = CSng(FS.GetFile(FileStr).Size)
            FileReader = New StreamReader(FileStr)
            BytesCounter = 0
            PrevIncrement = 5
            Do
                LineIn = FileReader.ReadLine
                If IsNothing(LineIn) Then Exit Do
                BytesCounter += LineIn.Length + 2
                If CInt(BytesCounter / FileLen * 100) > PrevIncrement Then PrevIncrement += IncrementAmount
            Loop
            FileReader.Close()
            FileReader = Nothing
            FS = Nothing
            '    'make sure the file is now closed
        End If
    End Sub
    ''' <summary>
    ''' Depth-first search for FileName. When the file is found, FileName is rewritten to its full
    ''' path, and that ByRef argument is the only way the result reaches the caller. With no folder
    ''' given, each drive from GetDrivesList is searched in order, starting at its root.
    ''' </summary>
    Sub FindFile(ByRef FileName As String, Optional ByVal FileDir As String = "")
        Dim Drives() As String, DriveNo As Integer
        Dim SearchFolders As Scripting.Folders, NextFolder As Scripting.Folder
        Dim FS As New Scripting.FileSystemObject
        On Error GoTo FileSearchError
        If FileDir = "" Then
            Drives = GetDrivesList()
            For DriveNo = 0 To UBound(Drives)
                FileDir = Drives(DriveNo) & ":"
                If FS.FileExists(FileDir & "\" & FileName) Then
                    FileName = FileDir & "\" & FileName
                Else
                    FindFile(FileName, FileDir)
                    ' A nested call signals success only by rewriting FileName, so the caller
                    ' tests whether that name now exists to stop searching further drives or
                    ' folders.
                    If FS.FileExists(FileName) Then Exit Sub
                End If
            Next
        Else
            'search the current folder and all subfolders
            If FS.FileExists(FileDir & "\" & FileName) Then
                FileName = FileDir & "\" & FileName
                Exit Sub
            Else
                ' Each subfolder is searched in turn, with its own subfolders searched before the
                ' next sibling.
                SearchFolders = FS.GetFolder(FileDir & "\").SubFolders
                For Each NextFolder In SearchFolders
                    FindFile(FileName, NextFolder.Path)
                    If FS.FileExists(FileName) Then Exit Sub
                Next
            End If
        End If
        Exit Sub
FileSearchError:
        If FileDir <> "" Then
            MsgBox("Error in FindFile" & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl & vbCrLf & "Error searching for file " & FileName & " in path " & vbCrLf & FileDir & vbCrLf & "Please contact Sample Vendor at support@vendor.example")
        Else
            MsgBox("Error in FindFile" & vbCrLf & Err.Description & vbCrLf & "at line number " & Err.Erl & vbCrLf & "Error searching for file " & FileName & " in path " & vbCrLf & NextFolder.Path & vbCrLf & "Please contact Sample Vendor at support@vendor.example")
        End If
        ' Continues after the statement that failed, so a folder that cannot be read is reported
        ' and passed over and the search goes on.
        Resume Next
    End Sub

    ''' <summary>
    ''' XORs each character code with every key character, each adjusted by the character position,
    ''' then with 1, and ends the result with the characters 1, 2 and 3. Since ^ binds tighter than
    ''' unary minus, -1 ^ jj is always -1, so the adjustment is to subtract the position: key "A"
    ''' (65) at position 1 gives 64.
    ''' </summary>
    Public Function EncryptStr(ByRef InputStr As String, ByRef Key As String) As String
        Dim ii As Integer, LetterValue As Short, Letter As String, jj As Integer, RedimedArray() As Byte
        ' The buffer is indexed from 1, so slot 0 is unused.
        ReDim RedimedArray(InputStr.Length)
        EncryptStr = ""
        For ii = 1 To InputStr.Length
            RedimedArray(ii) = Asc(InputStr.Chars(ii - 1))
            For jj = 1 To Key.Length
                LetterValue = Asc(Mid(Key, jj, 1)) + (ii * -1 ^ jj)
                ' Keeps each key value in the range 1 to 128 by wrapping it by 128.
                If LetterValue > 128 Then LetterValue = LetterValue - 128
                If LetterValue <= 0 Then LetterValue = LetterValue + 128
                RedimedArray(ii) = RedimedArray(ii) Xor LetterValue
            Next
            RedimedArray(ii) = RedimedArray(ii) Xor 1
            EncryptStr = EncryptStr & Chr(RedimedArray(ii))
        Next
        EncryptStr = EncryptStr & Chr(1) & Chr(2) & Chr(3)
        Exit Function
    End Function

    ''' <summary>
    ''' Reverses EncryptStr with the same key: it drops the three trailing marker characters, undoes
    ''' the final XOR with 1, then XORs the same position-adjusted key values. XOR order does not
    ''' matter, so running the key backwards restores each character. An empty input returns
    ''' Nothing.
    ''' </summary>
    Public Function DecryptStr(ByRef InputStr As String, ByRef Key As String) As String
        Dim ii As Integer, LetterValue As Short, DecryptStr2 As String, jj As Integer, RedimedArray(InputStr.Length) As Byte
        If Not InputStr Like "" Then
            DecryptStr2 = ""
            For ii = 1 To InputStr.Length - 3
                RedimedArray(ii) = Asc(InputStr.Chars(ii - 1))
                RedimedArray(ii) = RedimedArray(ii) Xor 1
                For jj = Key.Length To 1 Step -1
                    LetterValue = Asc(Mid(Key, jj, 1)) + (ii * -1 ^ jj)
                    If LetterValue > 128 Then LetterValue = LetterValue - 128
                    If LetterValue <= 0 Then LetterValue = LetterValue + 128
                    RedimedArray(ii) = RedimedArray(ii) Xor LetterValue
                Next
                DecryptStr2 = DecryptStr2 & Chr(RedimedArray(ii))
            Next
            DecryptStr = DecryptStr2
        End If
    End Function

    ''' <summary>
    ''' Counts occurrences of SubString in InputStr, overlapping ones included, because each search
    ''' resumes one character after the start of the last match: "aaa" with "aa" gives 2. InStr
    ''' returns 0 when there is no match, so the +1 turns that into 1, which ends the loop.
    ''' </summary>
    Public Function SubstringCount(ByVal InputStr As String, ByVal SubString As String) As Integer
        Dim intSearchPosition As Integer, intCount As Integer
        intSearchPosition = 1
        intCount = 0
        Do
            intSearchPosition = InStr(intSearchPosition, InputStr, SubString) + 1
            If intSearchPosition <> 1 Then
                intCount = intCount + 1
            Else
                Exit Do
            End If
        Loop
        SubstringCount = intCount
    End Function

    ''' <summary>
    ''' Launches Program on Filename through Shell. Program and Filename are quoted so paths with
    ''' spaces survive, and Argument goes in between unquoted. If Program is empty or not an
    ''' existing file, nothing is launched.
    ''' </summary>
    Public Sub OpenInProgram(ByVal Filename As String, Optional ByVal Program As String = "", Optional ByVal Argument As String = "")
        Dim cmdstring As String, FS As New Scripting.FileSystemObject
        If Program = "" Or Not (FS.FileExists(Program)) Then Exit Sub
        Dim lngReturn As Integer
        ' Example: Program C:\Tools\ed.exe, Argument -r and Filename a b.txt give
        ' "C:\Tools\ed.exe" -r "a b.txt".
        cmdstring = """" & Program & """ " + Argument + " """ & Filename & """"
        lngReturn = Shell(cmdstring, AppWinStyle.NormalFocus)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns a new Double array with upper bounds NewIndex1 and NewIndex2, copying only the
    ''' region that both arrays share; cells outside the old bounds stay 0. Bounds (2,3) resized to
    ''' (4,1) copy rows 0 to 2 and columns 0 to 1.
    ''' </summary>
    Public Function RedimArrayPreserve(ByVal NewIndex1 As Long, ByVal NewIndex2 As Long, ByVal BaseArray(,) As Double) As Double(,)
        Dim LastIndex1 As Long, LastIndex2 As Long, ii As Long, jj As Long
        LastIndex1 = BaseArray.GetUpperBound(0)
        LastIndex2 = BaseArray.GetUpperBound(1)
        ReDim RedimArrayPreserve(NewIndex1, NewIndex2)
        For ii = 0 To IIf(LastIndex1 > NewIndex1, NewIndex1, LastIndex1)
            For jj = 0 To IIf(LastIndex2 > NewIndex2, NewIndex2, LastIndex2)
                RedimArrayPreserve.SetValue(BaseArray(ii, jj), ii, jj)
            Next
        Next
    End Function

    ''' <summary>
    ''' Builds a text block: a header line of eight spaces, ArrayNo, " = $ " and the comment, then
    ''' the values five to a line. Each value is followed by a comma and padded to 15 characters,
    ''' and the first value on each line is indented ten spaces. Entries equal to "SS" are skipped
    ''' and do not count toward the five per line.
    ''' </summary>
    Public Function FormatArray(ByVal Data() As Object, ByVal NoValues As Integer, ByVal ArrayNo As Integer, ByVal ArrayComment As String) As String
        Dim strTemp, strTemp2 As String, ii As Long, intCounter As Integer
        intCounter = 0
        strTemp2 = Space(8) & ArrayNo & " = $ " & ArrayComment & vbCrLf
        For ii = 0 To NoValues - 1
            'give special treatment to SS calls
            If CStr(Data(ii)).Trim <> "SS" Then
                ' Non-zero values smaller than 0.001 in magnitude use exponent notation; the
                ' others use fixed notation. A positive value gets a leading space so that it
                ' lines up with a minus sign: 1.5 becomes " 1.50" and 0.0005 becomes " 5.00E-04".
                If Math.Abs(CSng(Data(ii))) < 0.001 And Data(ii) <> 0.0# Then
                    If CSng(Data(ii)) < 0 Then
                        strTemp = Format(CSng(Data(ii)), "0.00###E+00")
                    Else
                        strTemp = Format(CSng(Data(ii)), " 0.00###E+00")
                    End If
                ElseIf CSng(Data(ii)) < 0 Then
                    strTemp = Format(CSng(Data(ii)), "0.00#####")
                Else
                    strTemp = Format(CSng(Data(ii)), " 0.00#####")
                End If
                strTemp = strTemp & ","
                If strTemp.Length < 15 Then strTemp = strTemp & Space(15 - strTemp.Length)
                ' intCounter counts only the values written, so this tests for the first column of
                ' a line.
                If (intCounter + 1) Mod 5 = 1 Then
                    If ii = NoValues - 1 Then
                        ' The last value has its comma turned into a space, so the block does not
                        ' end with a comma.
                        strTemp2 = strTemp2 & Space(10) & strTemp.Replace(",", " ")
                    Else
                        strTemp2 = strTemp2 & Space(10) & strTemp
                    End If
                ElseIf (intCounter + 1) Mod 5 = 0 Then
                    If ii = NoValues - 1 Then
                        ' The fifth value on a line is trimmed and has no comma, so the line ends
                        ' flush before its line break.
                        strTemp2 = strTemp2 & strTemp.Replace(",", " ").Trim
                    Else
                        strTemp2 = strTemp2 & strTemp.Replace(",", " ").Trim & vbCrLf
                    End If
                Else
                    If ii = NoValues - 1 Then
                        strTemp2 = strTemp2 & " " & strTemp.Replace(",", " ").Trim
                    Else
                        strTemp2 = strTemp2 & strTemp
                    End If
                End If
                intCounter = intCounter + 1
            End If
        Next
        FormatArray = strTemp2
    End Function

    ''' <summary>
    ''' A string counts as an integer only if its trimmed text matches the text of its Long value:
    ''' "42" and " 42 " pass, but "42.0" and "+42" fail. Among other numeric types only Short,
    ''' Integer and Long return True, so Byte, Decimal and Double values are False.
    ''' </summary>
    Function IsInteger(ByVal Expression As Object) As Boolean
        If IsNumeric(Expression) Then
            If TypeOf Expression Is String Then
                If Expression.Trim = CLng(Expression).ToString.Trim Then
                    IsInteger = True
                Else
                    IsInteger = False
                End If
            ElseIf TypeOf Expression Is Short Or TypeOf Expression Is Integer Or TypeOf Expression Is Long Or TypeOf Expression Is Int16 Or TypeOf Expression Is Int32 Or TypeOf Expression Is Int64 Then
                IsInteger = True
            Else
                IsInteger = False
            End If
        Else
            IsInteger = False
        End If
    End Function

    ''' <summary>
    ''' Parses a comma list of node specifications such as "12", "4-9", "A.7", "A.3-A.8" or "A.*"
    ''' into two parallel arrays, Submodels and Nodes. A single node is stored as its number. A
    ''' range is stored as a "&gt;=low" slot followed by a "&lt;=high" slot, and CheckRange reads
    ''' those two slots as a pair.
    ''' </summary>
    Class NodeRange
        ''' <summary>
        ''' When False, CheckRange ignores submodel names and matches on node numbers only.
        ''' </summary>
        Public UseSubmodels As Boolean = True
        Private RangeText As String, Nodes() As String, Submodels() As String
        ReadOnly Property TextRange() As String
            Get
                TextRange = RangeText
            End Get
        End Property
        Sub StoreRange(ByVal Range As String)
            Dim strTempArray() As String, ii As Integer, jj As Integer, RangeType As Byte, TestValue As String, NoEntries As Integer, kk As Byte
            RangeText = Range
            ' A blank range stores one wildcard slot, which CheckRange treats as matching every
            ' node.
            If Range.Trim = "" Then
                'this should be a no op range
                ReDim Submodels(0)
                Submodels(0) = "*"
                ReDim Nodes(0)
                Nodes(0) = "*"
            Else
                strTempArray = ParseString(Range, ",", NoEntries)
                ' Two slots per entry are reserved because a range takes two; the arrays are
                ' trimmed to the slots used at the end.
                ReDim Submodels(NoEntries * 2)
                ReDim Nodes(NoEntries * 2)
                jj = 0
                For ii = 0 To NoEntries - 1
                    ' Only the first "-" splits an entry; the text before it is the low end, and
                    ' the text after it becomes TestValue on the second pass.
                    If strTempArray(ii).IndexOf("-") <> -1 Then
                        RangeType = 2
                        TestValue = strTempArray(ii).Substring(0, strTempArray(ii).IndexOf("-"))
                    Else
                        RangeType = 1
                        TestValue = strTempArray(ii)
                    End If
                    For kk = 1 To RangeType
                        If kk = 2 Then TestValue = strTempArray(ii).Substring(strTempArray(ii).IndexOf("-") + 1)
                        If IsNumeric(TestValue) Then
                            ' A bare number has no submodel and gets the wildcard; the upper end
                            ' of a range copies the submodel of its lower end. "4-9" stores "*"
                            ' with ">=4" and "*" with "<=9".
                            If kk = 1 Then Submodels(jj) = "*" Else Submodels(jj) = Submodels(jj - 1)
                            If RangeType = 1 Then
                                Nodes(jj) = TestValue
                            Else
                                If kk = 1 Then Nodes(jj) = ">=" & TestValue Else If kk = 2 Then Nodes(jj) = "<=" & TestValue
                            End If
                            jj = jj + 1
                        ElseIf strTempArray(ii).IndexOf(".") <> -1 Then
                            ' Trace "A.3-A.8": the first pass stores submodel "A" with ">=3", the
                            ' second copies "A" and stores "<=8". Entries that are neither numeric
                            ' nor contain a "." are passed over without a message.
                            If kk = 1 Then Submodels(jj) = TestValue.Substring(0, TestValue.IndexOf(".")).ToUpper Else Submodels(jj) = Submodels(jj - 1)
                            TestValue = TestValue.Substring(TestValue.IndexOf(".") + 1)
                            ' The node part must be a number or "*". Otherwise the whole range is
                            ' discarded and TextRange reads "Error".
                            If Not IsNumeric(TestValue) And TestValue <> "*" Then
                                MsgBox("Illegal value entered for NodeRange: " & Range)
                                RangeText = "Error"
                                ReDim Nodes(0)
                                ReDim Submodels(0)
                                Exit Sub
                            End If
                            If RangeType = 1 Then
                                Nodes(jj) = TestValue
                            Else
                                If kk = 1 Then Nodes(jj) = ">=" & TestValue Else If kk = 2 Then Nodes(jj) = "<=" & TestValue
                            End If
                            jj = jj + 1
                        End If
                    Next
                Next
                ' If no entry produced a slot, jj is 0 and both arrays end up empty.
                ReDim Preserve Nodes(jj - 1)
                ReDim Preserve Submodels(jj - 1)
            End If
        End Sub

        'upon request, check if the node is contained in the range specified
        Function CheckRange(ByVal CheckNode As String) As Boolean
            ' CheckNode is either a plain number or "SUB.number". With submodels in use, a
            ' non-numeric node without a "." is rejected at once.
            Dim ii As Integer, CheckNo As Long, CheckSubmodel As String
            If UseSubmodels And Not IsNumeric(CheckNode) Then
                If CheckNode.IndexOf(".") <> -1 Then CheckSubmodel = CheckNode.Substring(0, CheckNode.IndexOf(".")) Else GoTo Not_Valid
            Else
                CheckSubmodel = "*"
            End If
            If IsNumeric(CheckNode) Then
                CheckNo = CType(CheckNode, Integer)
            ElseIf CheckNode.IndexOf(".") <> -1 Then
                CheckNo = CType(CheckNode.Substring(CheckNode.IndexOf(".") + 1), Integer)
            Else
                GoTo Not_Valid
            End If
            For ii = 0 To UBound(Nodes)
                If UseSubmodels Then
                    ' A submodel matches if the names are equal ignoring case, or if either side
                    ' is the wildcard.
                    If CheckSubmodel = "*" Or CheckSubmodel.ToUpper = Submodels(ii).ToUpper Or Submodels(ii) = "*" Then
                        If Nodes(ii).StartsWith(">=") Then
                            ' A ">=" slot is tested together with the "<=" slot after it. On a
                            ' miss, ii is advanced past that upper slot. For Nodes {">=4","<=9"},
                            ' node "6" matches and node "12" does not.
                            If CheckNo >= CType(Nodes(ii).Substring(2), Integer) And CheckNo <= CType(Nodes(ii + 1).Substring(2), Integer) Then
                                CheckRange = True
                                Exit Function
                            Else
                                ii = ii + 1
                            End If
                        ElseIf Nodes(ii) = "*" Then
                            CheckRange = True
                            Exit Function
                        ElseIf CheckNo = CType(Nodes(ii), Integer) Then
                            CheckRange = True
                            Exit Function
                        End If
                    End If
                ElseIf Nodes(ii).StartsWith(">=") Then
                    If CheckNo >= CType(Nodes(ii).Substring(2), Integer) And CheckNo <= CType(Nodes(ii + 1).Substring(2), Integer) Then
                        CheckRange = True
                        Exit Function
                    Else
                        ii = ii + 1
                    End If
                ElseIf Nodes(ii) = "*" Then
                    CheckRange = True
                    Exit Function
                ElseIf CheckNo = CType(Nodes(ii), Integer) Then
                    CheckRange = True
                    Exit Function
                End If
            Next
' Reached when no slot matched or the node text could not be read.
Not_Valid:
            CheckRange = False
        End Function
    End Class

    ''' <summary>
    ''' Adds no members to CollectionBase, so it offers only the public members of the base class.
    ''' </summary>
    Public Class StringCollection
        Inherits System.Collections.CollectionBase
    End Class

    ''' <summary>
    ''' Groups directory paths, file locations and option flags. Each name in a list takes the type
    ''' of the next As clause, so every field is either a String or a Boolean.
    ''' </summary>
    Public Structure ini_info
        Dim GeoMainDir, GeoSubDir, OptMainDir, OptSubDir, ExcelDir, WordPadDir, RadkDir, HRDir, TempInpDir, TempInpFile1 As String, TempInpFile2, _
            TempInpFile3, TempInpFile4, TempInpFile5, TempInpFile6, TempInpFile7, TempInpFile8, TempInpFile9, TempOutDir, CSVDir As String, _
            BLFileLoc As String, IrDir, UvDir, BLDir As String, GeoInfoFileLoc, MODPRFileLoc, RadkFuncFileLoc, ReadOutputFileLoc As String, initprompt As Boolean, _
            desiredmode As String, SessionFileLoc As String, LicenseAgreed As Boolean, IncludeSINDA85, IncludeSINDAG, IncludeESATAN, IncludeTMG, IncludeTSS, IncludeTAK2000, IncludeMisc As Boolean, _
            SheetsEqFiles, ShowFullPath, RemoveAfterGroup, RemoveAfterTable, RemoveAfterPlot As Boolean, DoNotOutputGroups, PromoteSubGroupOnDelete As Boolean, RenOpticsFileLoc, ReplAssyFileLoc, _
            BatDir, TSSConvFileLoc, TSSFuncFileLoc As String
    End Structure
End Module

Partial Public Class tarpDataSet

    ' Define Source Data
    Public SourceFile As String
    Public SourceFormat As String
    Public SourceParameter As String
    Public SheetName As String

    ' Data Conversion Parameters
    Public UseFormulaForConversion As Boolean
    Public ConvertTimeFrom As Short
    Public ConvertParam1From As Short
    Public ConvertParam2From As Short

    Public ConvertTimeTo As Short
    Public ConvertParam1To As Short
    Public ConvertParam2To As Short


    ' Data Filtering Parameters

    ' ByNode
    Public ReferencedNodesOnly As Boolean
    Public FilterOutput As Boolean
    Public FilterCriteria As String

    ' By Time
    Public TransposeOutput As Boolean

    ' Data Processing Parameters
    Public IncludeMin As Boolean
    Public IncludeMax As Boolean
    Public IncludeAvg As Boolean
    Public IncludeTimeMin As Boolean
    Public IncludeTimeMax As Boolean
    Public IncludeDelta As Boolean

    ' Data storage arrays

    Public CSVData() As String
    Public MatrixData(,) As String = New String(0, 0) {}
    Public TimeSteps() As String
    Public NodeList() As String
    Public NodeTypeList() As String
    Public GroupList() As String
    Public ParameterList() As String

    Public OutputTimeStepsBool() As Boolean
    Public OutputTimeSteps() As String

    Public NodeNosI() As Integer
    Public NodeNosJ() As Integer
    Public NodeSubmodelsI() As Short
    Public NodeSubmodelsJ() As Short
    Public NodeTypes() As Byte
    Public SubmodelList() As String

    Public Data(,) As Double = New Double(0, 0) {}

    ' Dated Stored by Time  | NODE ===then===> (Time, Data)
    ' Data Stored by Node   | TIME ===then===> (Node, Data)

    Public NoTimesteps As Integer
    Public NoNodes As Integer
    Public NoOutputTimeSteps As Integer
    Public NoOutputNodes As Integer

    Public SSIndex As Integer
    Public LastCycleStart As Integer
    Public LastCycleEnd As Integer

    Public SSIndexFiltered As Integer
    Public LastCycleStartFiltered As Integer
    Public LastCycleEndFiltered As Integer

    ' Debuging

    Public DebugDataset As Boolean = False

    ' Units Conversion
    ' First Integer Time: (Unconverted, Point, Hour, Day, Month, Year)
    ' Second Integer Parameter: Unconverted, Independent, One, Two, Three, Four, Five, Six, Seven, Eight, Nine, Ten
    Public ConversionArray(,,,) As Single = New Single(0, 0, 0, 0) {}
    Public ConversionUnits(,) As String = New String(0, 0) {}

    Public Sub New()

        ' ReDim (0) leaves one-element arrays rather than Nothing, so UBound returns 0 before any
        ' data is loaded.
        ReDim CSVData(0)
        ReDim MatrixData(0, 0)

        ReDim NodeList(0)

        ReDim TimeSteps(0)

        ReDim OutputTimeStepsBool(0)
        ReDim OutputTimeSteps(0)

        ' Field initialisers run before this body, so DebugDataset is False here unless its
        ' initialiser changes.
        If DebugDataset = True Then MsgBox("Creating TARP DataSet")

        SourceFile = ""
        SourceFormat = ""
        SourceParameter = ""
        SheetName = ""

        ConvertTimeFrom = 0
        ConvertParam1From = 0
        ConvertParam2From = 0
        ConvertTimeTo = 0
        ConvertParam1To = 0
        ConvertParam2To = 0

        IncludeMin = True
        IncludeMax = True
        IncludeAvg = True
        IncludeTimeMin = True
        IncludeTimeMax = True
        IncludeDelta = False

        ReferencedNodesOnly = False
        FilterOutput = False
        FilterCriteria = ""

        TransposeOutput = False

        ' -1 marks counts not yet known; NoNodes and NoOutputNodes keep the Integer default 0.
        NoOutputTimeSteps = -1
        NoTimesteps = -1

        ' -1 marks that no steady-state index or last cycle has been found.
        SSIndex = -1
        LastCycleStart = -1
        LastCycleEnd = -1

        SSIndexFiltered = -1
        LastCycleStartFiltered = -1
        LastCycleEndFiltered = -1

        ' Upper bounds are inclusive, giving 7 tables (0 time, 1 T, 2 Q, 3 R and area, 4 L, 6 C),
        ' 11 by 11 from/to unit slots, and 2 entries per pair (ratio, increment).
        ReDim ConversionArray(6, 10, 10, 1)
        ReDim ConversionUnits(6, 10)
        Dim i, j As Integer

        ' Set Conversions to Unity
        For i = 0 To 6
            ' Only the diagonal is filled, so converting a unit to itself is the identity;
            ' off-diagonal pairs stay 0 until set.
            For j = 0 To 10
                ' Set Conversion ratio to 1
                ConversionArray(i, j, j, 0) = 1
                ' Set Increments to 0
                ConversionArray(i, j, j, 1) = 0
            Next j
        Next i

        ConvertTimeFrom = 0
        ConvertTimeTo = 0
        ConvertParam1From = 0
        ConvertParam1To = 0
        ' These override the values set above; -1 for the second parameter lies outside
        ' ConversionArray's bounds, unlike the 0 used for time and the first parameter.
        ConvertParam2From = -1
        ConvertParam2To = -1

        If DebugDataset = True Then MsgBox("TARP DataSet Created")

    End Sub

End Class

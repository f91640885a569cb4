' tarpDataSet.GetCSVData on each format: those ToCSV.exe detects, with SourceFormat and
' SourceParameter set as its Main sets them, then those only a caller of the class picks. Rows
' renders what was read as ToCSV.exe writes it, joined by "|": the time steps, then
' "node,values" per node.
Public Class FormatTests

    ''' <summary>
    ''' Loads FileName from the data folder beside the test binary through GetCSVData and returns
    ''' the set, so tests can read NodeList, CSVData and TimeSteps directly. Path.Combine returns
    ''' FileName unchanged when it is already a full path, which lets ManyNodesAndTimesteps pass a
    ''' temp file.
    ''' </summary>
    Private Shared Function Read(ByVal FileName As String, ByVal Format As String, ByVal Parameter As String) As tarpDataSet
        Dim Data As New tarpDataSet
        Data.SourceFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", FileName)
        Data.SourceFormat = Format
        Data.SourceParameter = Parameter
        Data.SheetName = "Temp"
        Data.GetCSVData()
        Return Data
    End Function

    Private Shared Function Rows(ByVal Data As tarpDataSet) As String
        Dim Result As New List(Of String)
        ' Only the first NoTimesteps entries of TimeSteps are joined, because the array can hold
        ' more slots than that count. Each CSVData entry is already the node's values joined by
        ' commas.
        Result.Add(String.Join(",", Data.TimeSteps, 0, Data.NoTimesteps))
        For N As Integer = 0 To Data.NoNodes - 1
            Result.Add(Data.NodeList(N) & "," & Data.CSVData(N))
        Next
        Return String.Join("|", Result)
    End Function

    <Theory>
    <InlineData("S85TR.OUT", "SINDA85", "T", "SS,0.00000,500.000,1000.00|PANEL.1,2.00000E+01,2.10000E+01,2.20000E+01,2.30000E+01|PANEL.2,2.50000E+01,2.60000E+01,2.70000E+01,2.80000E+01|PANEL.10,-1.50000E+01,-1.40000E+01,-1.30000E+01,-1.20000E+01|PANEL.100,3.00000E+01,3.10000E+01,3.20000E+01,3.30000E+01|PANEL.9999,-2.73150E+02,-2.73150E+02,-2.73150E+02,-2.73150E+02|BOX.1,4.00000E+01,4.20000E+01,4.40000E+01,4.60000E+01|BOX.2,4.10000E+01,4.30000E+01,4.50000E+01,4.70000E+01")>
    <InlineData("S85REALD.OUT", "SINDA85", "T", "SS,0.00000|WALL5.1,101.0000,101.2500|WALL5.2,102.0000,102.2500|WALL5.10,110.0000,110.2500|WALL6.1,201.0000,201.2500|WALL6.2,202.0000,202.2500|WALL6.99,299.0000,299.2500")>
    <InlineData("SGTR.OUT", "SINDA/G", "T", "SS,SS,0.00000E+00,5.00000E+02,1.00000E+03|1,-49.9900,-39.9900,-29.9900,-19.9900,-9.9900|2,-49.9800,-39.9800,-29.9800,-19.9800,-9.9800|10,-49.9000,-39.9000,-29.9000,-19.9000,-9.9000|100,-49.0000,-39.0000,-29.0000,-19.0000,-9.0000|2000,-30.0000,-20.0000,-10.0000,0.0000,10.0000|3701,-12.9900,-2.9900,7.0100,17.0100,27.0100|12,-49.8800,-39.8800,-29.8800,-19.8800,-9.8800|13,-49.8700,-39.8700,-29.8700,-19.8700,-9.8700")>
    <InlineData("BLK_T.OUT", "ESABLK", "T", "SS,0.00000E+00,1.00000E+02|1,2.00000E+01,2.20000E+01,2.40000E+01|2,2.10000E+01,2.30000E+01,2.50000E+01|3,-1.50000E+01,-1.40000E+01,-1.30000E+01|12,3.00000E+01,3.10000E+01,3.20000E+01")>
    <InlineData("BLK_Q.OUT", "ESABLK", "Q", "SS,0.00000E+00,6.00000E+01|1,11.75,12.5,15|2,22.5,23.125,27|1,35,32,30|2,35,43,42")>
    <InlineData("BLK_GZ1.OUT", "ESABLK", "G", "SS,0.00000E+00|(SAT.PANEL:1;SAT.PANEL:2),2.00000E+00,2.50000E+00|(SAT.PANEL:2;SAT.PANEL:3),1.00000E+00,1.50000E+00")>
    <InlineData("TMG1.OUT", "TMG", "T", "0.0,100.0|101,20.0,25.0|102,30.0,35.0")>
    <InlineData("TAK1.OUT", "TAK", "T", "SS,1.000E+02,2.000E+02|1,2.000E+01,2.100E+01,2.200E+01|2,3.000E+01,3.100E+01,3.200E+01|10,4.000E+01,4.100E+01,4.200E+01|200,5.000E+01,5.100E+01,5.200E+01")>
    <InlineData("TSS1.OUT", "TSS", "Q", "SS,0.0,1000.0,2000.0|10,1.0,1.5,2.5,3.5|20,2.0,4.0,5.0,6.0")>
    <InlineData("TBL_T.OUT", "ESATBL", "T", "0.00000E+00,1.00000E+02|1,2.00000E+01,2.20000E+01|2,2.10000E+01,2.30000E+01")>
    <InlineData("TBL_2SM.OUT", "ESATBL", "T", "SS,0.00000E+00|1,2.00000E+01,2.20000E+01|2,2.10000E+01,2.30000E+01|1,-5.00000E+01,-5.20000E+01|2,-5.10000E+01,-5.30000E+01")>
    <InlineData("TBL_TS.OUT", "ESATBL", "T", "0.00000E+00,1.00000E+02|1,2.00000E+01,2.20000E+01|2,2.10000E+01,2.30000E+01")>
    <InlineData("GFF1.GFF", "GFF", "T", "0.0,60.0|WALL.1,20.0,25.0|WALL.2,21.0,26.0|ROOF.5,22.0,27.0")>
    <InlineData("GFF1.GFF", "GFF", "G", "0.0,60.0|L(1,2),0.75,0.80|R(2,5),0.001,0.002")>
    <InlineData("CSV1.CSV", "CSV", "T", "0,10,20|SUB.1,1.5,2.5,3.5|SUB.2,4.0,5.0,6.0|SUB.3,7,8,9")>
    <InlineData("CSV1TS.CSV", "CSV", "T", "100|SUB.1,1.5|SUB.2,4.0|SUB.3,7.0")>
    Public Sub ReadsNodesTimestepsAndValues(ByVal FileName As String, ByVal Format As String, ByVal Parameter As String, ByVal Expected As String)
        ' Each expected row shows the text as it was read, not reformatted: numbers keep the
        ' file's own notation, and SS may lead the steps, twice in SGTR.OUT. A node number that
        ' recurs, such as 1 and 2 in BLK_Q.OUT and TBL_2SM.OUT, is listed again rather than
        ' merged. With parameter G the names are conductors, such as L(1,2) from GFF1.GFF.
        Assert.Equal(Expected, Rows(Read(FileName, Format, Parameter)))
    End Sub

    ' The LABEL column, first, last or in the middle, may hold spaces; the node number and the
    ' other columns are still found.
    <Theory>
    <InlineData("TBL_LF.OUT")>
    <InlineData("TBL_LL.OUT")>
    <InlineData("TBL_LM.OUT")>
    Public Sub TableWithLabelColumn(ByVal FileName As String)
        ' The same rows are read under both parameters: T gives 20 and QS gives 3 for node 1, and
        ' the single step is named Initial.
        Assert.Equal("Initial|1,2.00000E+01|2,2.10000E+01", Rows(Read(FileName, "ESATBL", "T")))
        Assert.Equal("Initial|1,3.00000E+00|2,4.00000E+00", Rows(Read(FileName, "ESATBL", "QS")))
    End Sub

    ' Past the first sizes of the arrays (10001 node rows, 1001 timesteps) they grow.
    <Fact>
    Public Sub ManyNodesAndTimesteps()
        ' 10050 node rows pass the first size of 10001, so the node arrays must grow during
        ' reading; the last node lands at index 10049.
        Dim Lines As New List(Of String) From {"Node#,0,10"}
        For N As Integer = 1 To 10050
            Lines.Add("SUB." & N & ",1,2")
        Next
        Dim FileName As String = Path.GetTempFileName()
        File.WriteAllLines(FileName, Lines)
        Dim Data As tarpDataSet = Read(FileName, "CSV", "T")
        Assert.Equal(10050, Data.NoNodes)
        Assert.Equal("SUB.10050", Data.NodeList(10049))

        ' As the assertions show, each -99999 line opens a time step named by its second field,
        ' and the 101 line after it gives node 101 that same number as its value. So 1050 pairs
        ' give 1050 steps, past the first size of 1001.
        Lines.Clear()
        For N As Integer = 0 To 1049
            Lines.Add("-99999 " & N)
            Lines.Add("101 " & N)
        Next
        File.WriteAllLines(FileName, Lines)
        Data = Read(FileName, "TMG", "T")
        File.Delete(FileName)
        Assert.Equal(1050, Data.NoTimesteps)
        Assert.Equal("1049", Data.TimeSteps(1049))
        Assert.EndsWith(",1048,1049", Data.CSVData(0))
    End Sub

    ' The transient series from the .hrl beside the deck: factor x (solar + albedo + planetshine).
    <Fact>
    Public Sub DesktopWithHeatRateLogic()
        Dim Data As tarpDataSet = Read("DESK1.DAT", "Desktop", "Q")
        ' EndsWith checks only the values for steps 0.0, 100.0 and 200.0, so each node's SS value
        ' is never compared.
        Assert.Equal("SS,0.0,100.0,200.0", String.Join(",", Data.TimeSteps, 0, Data.NoTimesteps))
        Assert.Equal(2, Data.NoNodes)
        Assert.Equal("WALL.1", Data.NodeList(0))
        Assert.EndsWith(",23,27.2,31.4", Data.CSVData(0))
        Assert.Equal("WALL.2", Data.NodeList(1))
        Assert.EndsWith(",24.1,26.2,28.3", Data.CSVData(1))
    End Sub

End Class

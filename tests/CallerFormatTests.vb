' tarpDataSet.GetCSVData on the formats that only a caller of the class picks.
Public Class CallerFormatTests

    <Theory>
    <InlineData("TBL_T.OUT", "ESATBL", "T", "0.00000E+00,1.00000E+02|1,2.00000E+01,2.20000E+01|2,2.10000E+01,2.30000E+01")>
    <InlineData("TBL_2SM.OUT", "ESATBL", "T", "SS,0.00000E+00|1,2.00000E+01,2.20000E+01|2,2.10000E+01,2.30000E+01|1,-5.00000E+01,-5.20000E+01|2,-5.10000E+01,-5.30000E+01")>
    <InlineData("TBL_TS.OUT", "ESATBL", "T", "0.00000E+00,1.00000E+02|1,2.00000E+01,2.20000E+01|2,2.10000E+01,2.30000E+01")>
    <InlineData("GFF1.GFF", "GFF", "T", "0.0,60.0|WALL.1,20.0,25.0|WALL.2,21.0,26.0|ROOF.5,22.0,27.0")>
    <InlineData("GFF1.GFF", "GFF", "G", "0.0,60.0|L(1,2),0.75,0.80|R(2,5),0.001,0.002")>
    <InlineData("CSV1.CSV", "CSV", "T", "0,10,20|SUB.1,1.5,2.5,3.5|SUB.2,4.0,5.0,6.0|SUB.3,7,8,9")>
    <InlineData("CSV1TS.CSV", "CSV", "T", "100|SUB.1,1.5|SUB.2,4.0|SUB.3,7.0")>
    Public Sub ReadsNodesTimestepsAndValues(ByVal FileName As String, ByVal Format As String, ByVal Parameter As String, ByVal Expected As String)
        Assert.Equal(Expected, Reading.Rows(Reading.Read(FileName, Format, Parameter)))
    End Sub

    ' The LABEL column, first, last or in the middle, may hold spaces; the node number and the
    ' other columns are still found.
    <Theory>
    <InlineData("TBL_LF.OUT")>
    <InlineData("TBL_LL.OUT")>
    <InlineData("TBL_LM.OUT")>
    Public Sub TableWithLabelColumn(ByVal FileName As String)
        Assert.Equal("Initial|1,2.00000E+01|2,2.10000E+01", Reading.Rows(Reading.Read(FileName, "ESATBL", "T")))
        Assert.Equal("Initial|1,3.00000E+00|2,4.00000E+00", Reading.Rows(Reading.Read(FileName, "ESATBL", "QS")))
    End Sub

    ' The transient series from the .hrl beside the deck: factor x (solar + albedo + planetshine).
    <Fact>
    Public Sub DesktopWithHeatRateLogic()
        Dim Data As ToCSV.tarpDataSet = Reading.Read("DESK1.DAT", "Desktop", "Q")
        Assert.Equal("SS,0.0,100.0,200.0", String.Join(",", Data.TimeSteps, 0, Data.NoTimesteps))
        Assert.Equal(2, Data.NoNodes)
        Assert.Equal("WALL.1", Data.NodeList(0))
        Assert.EndsWith(",23,27.2,31.4", Data.CSVData(0))
        Assert.Equal("WALL.2", Data.NodeList(1))
        Assert.EndsWith(",24.1,26.2,28.3", Data.CSVData(1))
    End Sub

End Class

' tarpDataSet.WriteDataToCSVFile called first on a fresh data set, as its comment says, and the
' file read back.
Public Class ExportTests

    ''' <summary>
    ''' Reads data/CSV1.CSV beside the test binary as a CSV temperature set and lets Setup change
    ''' its settings. It then writes the set through WriteDataToCSVFile to a temp file and returns
    ''' that text with each line break turned into "|", so every expected string ends in "|". The
    ''' temp file is deleted before the text is returned.
    ''' </summary>
    Private Shared Function Export(ByVal Setup As Action(Of tarpDataSet)) As String
        Dim Data As New tarpDataSet
        Data.SourceFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "CSV1.CSV")
        Data.SourceFormat = "CSV"
        Data.SourceParameter = "T"
        Data.SheetName = "Temp"
        Setup(Data)
        Dim Filename As String = Path.GetTempFileName()
        Data.WriteDataToCSVFile(Filename)
        Dim Written As String = File.ReadAllText(Filename).Replace(Environment.NewLine, "|")
        File.Delete(Filename)
        Return Written
    End Function

    <Fact>
    Public Sub WritesOneRowPerNode()
        ' With nothing changed, the header row is Node# followed by the three time steps. Each
        ' value keeps the text it had in the source, so 4.0 stays 4.0 and 7 stays 7.
        Assert.Equal("Node#,0,10,20|SUB.1,1.5,2.5,3.5|SUB.2,4.0,5.0,6.0|SUB.3,7,8,9|", Export(Sub(Data) Return))
    End Sub

    <Fact>
    Public Sub TransposedWritesOneRowPerTimestep()
        Assert.Equal("Node#,SUB.1,SUB.2,SUB.3|0,1.5,4.0,7|10,2.5,5.0,8|20,3.5,6.0,9|", Export(Sub(Data) Data.TransposeOutput = True))
    End Sub

    ' A unit conversion is written as a formula, value * factor (/ area factor for Q"), in both
    ' layouts. Unit slot 10 converted to itself keeps the value.
    <Theory>
    <InlineData("Q""", False, 1, 2, "|SUB.1,=1.5 * 3 / 4,=2.5 * 3 / 4,=3.5 * 3 / 4|")>
    <InlineData("Q""", True, 1, 2, "|0,=1.5 * 3 / 4,=4.0 * 3 / 4,=7 * 3 / 4|")>
    <InlineData("C", True, 1, 2, "|0,=1.5 * 5,=4.0 * 5,=7 * 5|")>
    <InlineData("T", False, 10, 10, "|SUB.1,=1.5 * 1 + 0,=2.5 * 1 + 0,=3.5 * 1 + 0|")>
    Public Sub ConversionIsWrittenAsFormula(ByVal Parameter As String, ByVal Transpose As Boolean, ByVal FromUnit As Integer, ByVal ToUnit As Integer, ByVal Expected As String)
        ' The three numbers placed in ConversionArray appear in the written formulas. For Q" the
        ' value at first index 2 is the factor and the value at 3 is the divisor; for C the value
        ' at 6 is the factor. So SUB.1's first value, 1.5, converted from unit 1 to 2, is written
        ' as =1.5 * 3 / 4 for Q".
        Assert.Contains(Expected, Export(Sub(Data)
                                             Data.SourceParameter = Parameter
                                             Data.TransposeOutput = Transpose
                                             Data.ConversionArray(2, 1, 2, 0) = 3
                                             Data.ConversionArray(3, 1, 2, 0) = 4
                                             Data.ConversionArray(6, 1, 2, 0) = 5
                                             Data.ConvertParam1From = FromUnit
                                             Data.ConvertParam1To = ToUnit
                                             Data.ConvertParam2To = 0
                                         End Sub))
    End Sub

    ' The node filter is a Common.NodeRange: a number range, one SUB.node, or a whole submodel.
    <Theory>
    <InlineData("1-2", "Node#,0,10,20|SUB.1,1.5,2.5,3.5|SUB.2,4.0,5.0,6.0|")>
    <InlineData("SUB.1", "Node#,0,10,20|SUB.1,1.5,2.5,3.5|")>
    <InlineData("SUB.*", "Node#,0,10,20|SUB.1,1.5,2.5,3.5|SUB.2,4.0,5.0,6.0|SUB.3,7,8,9|")>
    Public Sub FilterKeepsNodesInRange(ByVal Criteria As String, ByVal Expected As String)
        ' "1-2" keeps SUB.1 and SUB.2 and drops SUB.3, and the header row is written whichever
        ' nodes the filter keeps.
        Assert.Equal(Expected, Export(Sub(Data)
                                          Data.FilterOutput = True
                                          Data.FilterCriteria = Criteria
                                      End Sub))
    End Sub

End Class

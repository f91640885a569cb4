' tarpDataSet.WriteDataToCSVFile called first on a fresh data set, as its comment says, and the
' file read back.
Public Class ExportTests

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
        Assert.Equal("Node#,0,10,20|SUB.1,1.5,2.5,3.5|SUB.2,4.0,5.0,6.0|SUB.3,7,8,9|", Export(Sub(Data) Return))
    End Sub

    <Fact>
    Public Sub TransposedWritesOneRowPerTimestep()
        Assert.Equal("Node#,SUB.1,SUB.2,SUB.3|0,1.5,4.0,7|10,2.5,5.0,8|20,3.5,6.0,9|", Export(Sub(Data) Data.TransposeOutput = True))
    End Sub

    ' The node filter is a Common.NodeRange: a number range, one SUB.node, or a whole submodel.
    <Theory>
    <InlineData("1-2", "Node#,0,10,20|SUB.1,1.5,2.5,3.5|SUB.2,4.0,5.0,6.0|")>
    <InlineData("SUB.1", "Node#,0,10,20|SUB.1,1.5,2.5,3.5|")>
    <InlineData("SUB.*", "Node#,0,10,20|SUB.1,1.5,2.5,3.5|SUB.2,4.0,5.0,6.0|SUB.3,7,8,9|")>
    Public Sub FilterKeepsNodesInRange(ByVal Criteria As String, ByVal Expected As String)
        Assert.Equal(Expected, Export(Sub(Data)
                                          Data.FilterOutput = True
                                          Data.FilterCriteria = Criteria
                                      End Sub))
    End Sub

End Class

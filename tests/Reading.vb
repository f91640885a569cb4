Imports ToCSV

' Reads a file under data/ through tarpDataSet as a caller does, and renders what was read as
' ToCSV.exe writes it, rows joined by "|": the time steps, then "node,values" per node.
Module Reading

    Function Read(ByVal FileName As String, ByVal Format As String, ByVal Parameter As String) As tarpDataSet
        Dim Data As New tarpDataSet
        Data.SourceFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", FileName)
        Data.SourceFormat = Format
        Data.SourceParameter = Parameter
        Data.SheetName = "Temp"
        Data.GetCSVData()
        Return Data
    End Function

    Function Rows(ByVal Data As tarpDataSet) As String
        Dim Result As New List(Of String)
        Result.Add(String.Join(",", Data.TimeSteps, 0, Data.NoTimesteps))
        For N As Integer = 0 To Data.NoNodes - 1
            Result.Add(Data.NodeList(N) & "," & Data.CSVData(N))
        Next
        Return String.Join("|", Result)
    End Function

End Module

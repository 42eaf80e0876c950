''' <summary>
''' Reads the sample files copied beside the test assembly, with the dataset set up as Module1 sets
''' it up, and checks the results against the rows they must give.
''' </summary>
Friend Module SampleData
    Function Load(ByVal FileName As String, ByVal Format As String, ByVal Parameter As String) As tarpDataSet
        Dim Data As New tarpDataSet
        Data.SourceFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Samples", FileName)
        Data.SheetName = "Temp"
        Data.SourceFormat = Format
        Data.SourceParameter = Parameter
        Data.GetCSVData()
        Return Data
    End Function

    ' Writes Lines to a new temporary file and returns its path, which Load takes as it is.
    Function WriteLines(ByVal Lines As IEnumerable(Of String)) As String
        Dim FileName As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(FileName, Lines)
        Return FileName
    End Function

    ''' <summary>
    ''' TimeSteps joined by commas; Cycle is "SSIndex,LastCycleStart,LastCycleEnd"; each row is
    ''' "NodeList -> CSVData".
    ''' </summary>
    Sub AssertRows(ByVal Data As tarpDataSet, ByVal TimeSteps As String, ByVal Cycle As String, ByVal ParamArray Rows() As String)
        Assert.Equal(TimeSteps, Join(Data.TimeSteps, ","))
        Assert.Equal(Data.TimeSteps.Length, Data.NoTimesteps)
        Assert.Equal(Cycle, Data.SSIndex & "," & Data.LastCycleStart & "," & Data.LastCycleEnd)
        Dim Actual(Data.NoNodes - 1) As String
        For i As Integer = 0 To Data.NoNodes - 1
            Actual(i) = Data.NodeList(i) & " -> " & Data.CSVData(i)
        Next
        Assert.Equal(Rows, Actual)
    End Sub
End Module

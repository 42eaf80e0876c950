''' <summary>
''' Builds small datasets by hand with NewDataSet, writes them through WriteDataToCSVFile to a
''' temporary file with Write, and compares the lines read back. Conversions come out as spreadsheet
''' formulas built from the ConversionArray factors rather than computed numbers, and the tests
''' cover filtering, transposing, matrix text against numeric Data, and per-parameter factors.
''' </summary>
Public Class WriteDataToCSVFileTests
    ' Nodes over timesteps 100 and 200, all output, T converted from unit 0 to unit 1 as
    ' x * 1.8 + 32.
    Private Function NewDataSet(ByVal ParamArray Nodes() As String) As tarpDataSet
        Dim Output As New tarpDataSet
        Output.NodeList = Nodes
        Output.NoNodes = Nodes.Length
        Output.TimeSteps = {"100", "200"}
        Output.NoTimesteps = 2
        Output.OutputTimeStepsBool = {True, True}
        Output.SourceParameter = "T"
        Output.ConvertParam1From = 0
        Output.ConvertParam1To = 1
        ' For T the factors at index 1 are applied as value * [..,0] + [..,1], so 10 is written as
        ' "=10 * 1.8 + 32".
        Output.ConversionArray(1, 0, 1, 0) = 1.8F
        Output.ConversionArray(1, 0, 1, 1) = 32
        Return Output
    End Function

    Private Function Write(ByVal Output As tarpDataSet, ByVal UseMatrixData As Boolean) As String()
        Dim FileName As String = IO.Path.GetTempFileName()
        ' The file is read back and deleted before returning, so only the lines remain.
        Output.WriteDataToCSVFile(FileName, UseMatrixData)
        Dim Lines() As String = IO.File.ReadAllLines(FileName)
        IO.File.Delete(FileName)
        Return Lines
    End Function

    <Fact>
    Public Sub WritesFilteredNodesWithConvertedValues()
        Dim Output As tarpDataSet = NewDataSet("1", "2", "5")
        Output.MatrixData = New String(,) {{"10", "20"}, {"11", "21"}, {"15", "25"}}
        Output.FilterOutput = True
        ' "1-3" keeps nodes 1 and 2 and drops node 5, which lies outside the range.
        Output.FilterCriteria = "1-3"
        Assert.Equal({"Node#,100,200", "1,=10 * 1.8 + 32,=20 * 1.8 + 32", "2,=11 * 1.8 + 32,=21 * 1.8 + 32"},
                     Write(Output, True))

        ' Heat flux is divided by the area factor; capacitance takes its own factor.
        Output = NewDataSet("1")
        Output.MatrixData = New String(,) {{"10", "20"}}
        Output.SourceParameter = "Q"""
        Output.ConversionArray(2, 0, 1, 0) = 2
        Output.ConversionArray(3, 0, 1, 0) = 4
        ' The index-2 factor multiplies and the index-3 factor divides: 10 gives "=10 * 2 / 4".
        Assert.Equal({"Node#,100,200", "1,=10 * 2 / 4,=20 * 2 / 4"}, Write(Output, True))
        Output.SourceParameter = "C"
        Output.ConversionArray(6, 0, 1, 0) = 3
        ' Only the index-6 factor appears for C, though the Q factors are still set.
        Assert.Equal({"Node#,100,200", "1,=10 * 3,=20 * 3"}, Write(Output, True))
    End Sub

    <Fact>
    Public Sub TransposedOutputConvertsEachNodeInItsColumn()
        Dim Expected() As String = {"Node#,1,2", "100,=10 * 1.8 + 32,=11 * 1.8 + 32", "200,=20 * 1.8 + 32,=21 * 1.8 + 32"}
        Dim Output As tarpDataSet = NewDataSet("1", "2")
        ' Transposed, nodes become columns and timesteps rows.
        Output.TransposeOutput = True
        Output.MatrixData = New String(,) {{"10", "20"}, {"11", "21"}}
        Assert.Equal(Expected, Write(Output, True))

        Output = NewDataSet("1", "2")
        Output.TransposeOutput = True
        Output.Data = New Double(,) {{10, 20}, {11, 21}}
        ' Numeric Data, with UseMatrixData False, must give the same text as MatrixData.
        Assert.Equal(Expected, Write(Output, False))

        ' For G the multiplier follows each conductor's own type: linear x 2, radiative x 3.
        Output = NewDataSet("1", "2")
        Output.TransposeOutput = True
        Output.MatrixData = New String(,) {{"10", "20"}, {"11", "21"}}
        Output.SourceParameter = "G"
        Output.NodeTypeList = {"L", "R"}
        Output.ConversionArray(4, 0, 1, 0) = 2
        Output.ConvertParam2From = 0
        Output.ConvertParam2To = 1
        Output.ConversionArray(3, 0, 1, 0) = 3
        ' The header switches to "Cond#" for G; the L conductor takes the index-4 factor under
        ' ConvertParam1, the R conductor the index-3 factor under ConvertParam2.
        Assert.Equal({"Cond#,1,2", "100,=10 * 2,=11 * 3", "200,=20 * 2,=21 * 3"}, Write(Output, True))
    End Sub

    <Fact>
    Public Sub ConvertsZeroValues()
        Dim Output As tarpDataSet = NewDataSet("1")
        Output.Data = New Double(,) {{0, 20}}
        ' A zero value still gets its formula rather than being left as 0.
        Assert.Equal({"Node#,100,200", "1,=0 * 1.8 + 32,=20 * 1.8 + 32"}, Write(Output, False))
    End Sub
End Class

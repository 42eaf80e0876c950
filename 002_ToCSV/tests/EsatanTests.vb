Public Class EsatanTests
    <Fact>
    Public Sub EsablkReadsTemperaturesSummedHeatAndConductors()
        AssertRows(Load("ESABLK_T.OUT", "ESABLK", "T"), "SS,100.000,200.000", "0,1,2",
                   "1 -> 20.000,30.000,40.000", "2 -> 21.000,31.000,41.000",
                   "3 -> 22.000,32.000,42.000", "4 -> 23.000,33.000,43.000")

        AssertRows(Load("ESABLK_Q.OUT", "ESABLK", "Q"), "SS,100.000,200.000", "0,1,2",
                   "1 -> 11.1,44.4,77.7", "2 -> 22.2,55.5,88.8", "3 -> 33.3,66.6,99.9")

        Dim Data As tarpDataSet = Load("ESABLK_G.OUT", "ESABLK", "G")
        AssertRows(Data, "SS,100.000,200.000", "0,1,2",
                   "(1;2) -> 0.500,0.600,0.700", "(2;3) -> 0.250,0.350,0.450", "(1;3) -> 0.010,0.020,0.030")
        Assert.Equal("LLR", Join(Data.NodeTypeList, ""))
    End Sub

    <Fact>
    Public Sub EsatblReadsLabelledTableOverThreeTimesteps()
        AssertRows(Load("ESATBL_LABEL.OUT", "ESATBL", "T"), "SS,100.000,200.000", "0,1,2",
                   "1 -> 20.000,30.000,40.000", "2 -> 21.000,31.000,41.000", "3 -> 22.000,32.000,42.000")
    End Sub

    <Fact>
    Public Sub EsatanTablesAndConductorLabelsKeepTheirRows()
        Dim ThreeSteps() As String = {"1 -> 20.000,30.000,40.000", "2 -> 21.000,31.000,41.000", "3 -> 22.000,32.000,42.000"}
        AssertRows(Load("ESATBL_NOLABEL.OUT", "ESATBL", "T"), "SS,100.000,200.000", "0,1,2", ThreeSteps)
        ' A row wrapped over a page break and a second column table.
        AssertRows(Load("ESATBL_WRAPPED.OUT", "ESATBL", "T"), "SS,100.000,200.000", "0,1,2", ThreeSteps)
        AssertRows(Load("ESATBL_WRAPPED.OUT", "ESATBL", "Q"), "SS,100.000,200.000", "0,1,2",
                   "1 -> 1.61,5.24,8.87", "2 -> 2.82,6.45,10.08", "3 -> 4.03,7.66,11.29")

        ' A "+block" line starts the next block's rows after the last.
        AssertRows(Load("ESATBL_BLOCKS.OUT", "ESATBL", "T"), "SS", "0,-1,-1",
                   "1 -> 20.000", "2 -> 21.000", "10 -> 25.000", "20 -> 26.000")

        ' A LABEL column in the middle or at the end, its text holding spaces.
        Dim OneStep() As String = {"1 -> 20.000", "2 -> 21.000", "3 -> 22.000"}
        AssertRows(Load("ESATBL_LABEL_MIDDLE.OUT", "ESATBL", "T"), "SS", "0,-1,-1", OneStep)
        AssertRows(Load("ESATBL_LABEL_MIDDLE.OUT", "ESATBL", "Q"), "SS", "0,-1,-1", "1 -> 1.5", "2 -> 2.6", "3 -> 3.7")
        AssertRows(Load("ESATBL_LABEL_LAST.OUT", "ESATBL", "T"), "SS", "0,-1,-1", OneStep)

        ' A table before any solution header, then SOLVIT.
        AssertRows(Load("ESATBL_INITIAL.OUT", "ESATBL", "T"), "Initial,SS", "1,-1,-1",
                   "1 -> 20.000,30.000", "2 -> 21.000,31.000", "3 -> 22.000,32.000")

        ' TIMEN on the SLFWBK line, with text after the time.
        AssertRows(Load("ESATBL_SLFWBK.OUT", "ESATBL", "T"), "0.000,50.000", "-1,0,1",
                   "1 -> 20.000,30.000", "2 -> 21.000,31.000")

        ' Conductor labels qualified by Z codes: each pair once, lower node first.
        AssertRows(Load("ESABLK_G_ZCODES.OUT", "ESABLK", "G"), "SS,100.000", "0,1,1",
                   "(12;34) -> 0.500,0.600", "(12;15) -> 0.250,0.350")
    End Sub
End Class

''' <summary>
''' Loads each sample output through Load and checks, per reader format, the timestep headers, the
''' steady-state and last-cycle indexes and every node row with AssertRows, plus NodeTypeList where
''' a format marks node or conductor types. Two tests build large inputs with WriteLines so that the
''' readers must grow NodeList and TimeSteps past their starting sizes.
''' </summary>
Public Class FormatTests
    <Fact>
    Public Sub Sinda85ReadsNodesAndConductorsWithTheirTypes()
        Dim Data As tarpDataSet = Load("SINDA85_T_TRANSIENT.OUT", "SINDA85", "T")
        ' "-1,0,2" means no steady-state column (SSIndex -1) and a last cycle from timestep 0 to
        ' 2; rows keep their submodel prefixes and the order of the file, so SUB.10 follows SUB.3.
        AssertRows(Data, "0.00,100.00,200.00", "-1,0,2",
                   "SUB.1 -> 20.00,23.00,26.00", "SUB.2 -> 21.00,24.00,27.00", "SUB.3 -> 22.00,25.00,28.00",
                   "SUB.10 -> 30.00,31.00,32.00", "SUB.9999 -> -270.00,-270.00,-270.00")
        ' One letter per row, in NodeList order.
        Assert.Equal("DDDAB", Join(Data.NodeTypeList, ""))

        Data = Load("SINDA85_G.OUT", "SINDA85", "G")
        AssertRows(Data, "0.00,100.00", "-1,0,1",
                   "MAIN.1 -> 1.0000E+00,1.1000E+00", "MAIN.2 -> 2.0000E+00,2.1000E+00", "MAIN.15 -> 1.5000E+01,1.5100E+01",
                   "MAIN.101 -> 1.0000E-10,1.1000E-10", "MAIN.1002 -> 2.0000E-10,2.1000E-10",
                   "PANEL.1 -> 3.0000E+00,3.1000E+00", "PANEL.201 -> 3.0000E-10,3.1000E-10")
        ' Rows and letters pair up by position: the conductors with values near 1E-10 are the R
        ' ones.
        Assert.Equal("LLLRRLR", Join(Data.NodeTypeList, ""))
    End Sub

    <Fact>
    Public Sub SindaGReadsSteadyThenTransientAndSignedConductors()
        Dim Data As tarpDataSet = Load("SINDAG_T_MIX.OUT", "SINDA/G", "T")
        ' Two steady-state columns come before the transient ones; SSIndex is 1, the second of
        ' them, and the last cycle runs from 2 to 4. Names of up to eight digits are read whole.
        AssertRows(Data, "SS,SS,0.00000E+00,1.00000E+02,2.00000E+02", "1,2,4",
                   "1 -> 2.00000E+01,3.00000E+01,4.00000E+01,5.00000E+01,6.00000E+01",
                   "2 -> 2.10000E+01,3.10000E+01,4.10000E+01,5.10000E+01,6.10000E+01",
                   "30 -> 2.20000E+01,3.20000E+01,4.20000E+01,5.20000E+01,6.20000E+01",
                   "4000 -> 2.30000E+01,3.30000E+01,4.30000E+01,5.30000E+01,6.30000E+01",
                   "1234567 -> 2.40000E+01,3.40000E+01,4.40000E+01,5.40000E+01,6.40000E+01",
                   "12345678 -> 2.50000E+01,3.50000E+01,4.50000E+01,5.50000E+01,6.50000E+01")

        ' A minus sign marks a radiative conductor and is dropped from the name.
        Data = Load("SINDAG_G.OUT", "SINDA/G", "G")
        ' Conductor 1234567 appears twice, once plain and once with the minus sign, and both rows
        ' stay.
        AssertRows(Data, "0.00000E+00,1.00000E+01,2.00000E+01", "-1,0,2",
                   "1 -> 1.00000E+00,1.10000E+00,1.20000E+00", "2 -> 2.00000E+00,2.10000E+00,2.20000E+00",
                   "5 -> 5.00000E-10,5.10000E-10,5.20000E-10", "12 -> 1.20000E-09,1.21000E-09,1.22000E-09",
                   "1234567 -> 3.00000E+00,3.10000E+00,3.20000E+00", "1234567 -> 4.00000E-10,4.10000E-10,4.20000E-10")
        ' The second 1234567 row is the R one, matching the sign in the file.
        Assert.Equal("LLRRLR", Join(Data.NodeTypeList, ""))
    End Sub

    <Fact>
    Public Sub TakReadsTemperaturesAndMarksSmallConductorsRadiative()
        Dim Data As tarpDataSet = Load("TAK_T.OUT", "TAK", "T")
        ' Here SS sits at index 0 and the cycle covers indexes 1 to 3.
        AssertRows(Data, "SS,0.0,100.0,200.0", "0,1,3",
                   "1 -> 20.500,20.500,25.500,30.500", "2 -> 21.000,21.000,26.000,31.000",
                   "3 -> 22.500,22.500,27.500,32.500", "10 -> -15.250,-15.250,-10.250,-5.250")

        Data = Load("TAK_G.OUT", "TAK", "G")
        AssertRows(Data, "SS,0.0,50.0", "0,1,2",
                   "1 -> 1.5000E-01,1.5000E-01,1.6000E-01", "2 -> 2.0000E+00,2.0000E+00,2.1000E+00",
                   "3 -> 4.2000E-12,4.2000E-12,4.3000E-12", "4 -> 3.1000E-11,3.1000E-11,3.2000E-11")
        ' Values of order 1E-12 and 1E-11 are marked R, the larger ones L.
        Assert.Equal("LLRR", Join(Data.NodeTypeList, ""))
    End Sub

    <Fact>
    Public Sub TssPutsSteadyHeatFirstAndAppliesAreaMultiplier()
        ' The steady value fills column 0, ahead of the three transient times.
        AssertRows(Load("TSS_Q.OUT", "TSS", "Q"), "SS,0.0,100.0,200.0", "0,1,3",
                   "SUB1.101 -> 5.0,1.0,2.0,3.0", "SUB1.102 -> 14,8,10,12", "SUB1.103 -> 0.4,0.5,0.6,0.7")

        ' More HEAT arrays than the 10001 rows NodeList starts with.
        Dim Lines As New List(Of String) From {"1000 = $ TIMEARRAY", "0.0"}
        ' 10100 nodes, each a HEAT header line followed by one value line, after a single time of
        ' 0.0.
        For i As Integer = 1 To 10100
            Lines.Add("1001 = $ HEAT : SUB1." & i)
            Lines.Add("1.0")
        Next
        Dim Data As tarpDataSet = Load(WriteLines(Lines), "TSS", "Q")
        Assert.Equal(10100, Data.NoNodes)
        ' The last node lands at index 10099, so the grown list keeps its order.
        Assert.Equal("SUB1.10100", Data.NodeList(10099))
    End Sub

    <Fact>
    Public Sub DesktopTakesSteadyHeatFromAverageHeatingOrHeatLoadFile()
        ' The node with no average heating is dropped.
        AssertRows(Load("DESKTOP_AVG.INP", "Desktop", "Q"), "SS,0.0,600.0,1200.0", "0,1,3",
                   "MAIN.1 -> 5,4.0, 5.0,6.0", "MAIN.3 -> 21,7.0, 8.0,9.0")

        ' The same file read with Q and with QS gives different values, so the parameter chooses
        ' what is read.
        AssertRows(Load("DESKTOP_HRL.INP", "Desktop", "Q"), "SS,0.0,600.0,1200.0", "0,1,3",
                   "MAIN.1 -> 3,111,222,333", "MAIN.2 -> 30,888,1110,1332")
        AssertRows(Load("DESKTOP_HRL.INP", "Desktop", "QS"), "SS,0.0,600.0,1200.0", "0,1,3",
                   "MAIN.1 -> 0.5,1,2,3", "MAIN.2 -> 8,8,10,12")
    End Sub

    <Fact>
    Public Sub GffReadsRecordsByTheirHeaderAttributes()
        AssertRows(Load("GFF_NODES.GFF", "GFF", "T"), "0.0,100.0,200.0", "-1,0,2",
                   "MAIN.10 -> 20.5,22.5,24.5", "MAIN.20 -> 21.5,23.5,25.5", "PANEL.5 -> -10.0,-10.0,-10.0")
    End Sub

    <Fact>
    Public Sub TmgReadsOneTimestepPerBlock()
        AssertRows(Load("TMG_T.OUT", "TMG", "T"), "0.0,100.0,200.0", "-1,0,2",
                   "101 -> 20.5,25.5,30.5", "102 -> 21.0,26.0,31.0", "103 -> 22.5,27.5,32.5")

        ' More timesteps than the 1001 places TimeSteps starts with.
        Dim Lines As New List(Of String)
        ' Each "-99999" line opens a block whose time follows it; the "101" line gives that
        ' block's one value.
        For i As Integer = 0 To 1100
            Lines.Add("-99999  " & i)
            Lines.Add("101 " & i)
        Next
        Dim Data As tarpDataSet = Load(WriteLines(Lines), "TMG", "T")
        Assert.Equal(1101, Data.NoTimesteps)
        ' The time is stored as the text written, "1100".
        Assert.Equal("1100", Data.TimeSteps(1100))
    End Sub

    <Fact>
    Public Sub CsvReadsTimestepsFromTheHeader()
        AssertRows(Load("CSV_3STEPS.CSV", "CSV", "T"), "0,100,200", "-1,0,2",
                   "MAIN.1 -> 20.5,21.0,22.0", "MAIN.2 -> 30.5,31.0,32.0", "MAIN.3 -> 40.5,41.0,42.0")
    End Sub

    <Fact>
    Public Sub SpaceTabAndSingleTimestepHeadersKeepEveryNode()
        ' Space- and tab-separated files with the same content must give the same rows.
        For Each Sample As String() In {New String() {"SPACE.TXT", "Space"}, New String() {"TAB.TXT", "Tab"}}
            AssertRows(Load(Sample(0), Sample(1), "T"), "0,100,200", "-1,0,2",
                       "MAIN.1 -> 20.5,21.0,22.0", "MAIN.2 -> 30.5,31.0,32.0")
        Next
        ' A CSV with a single value column gives "SS" with SSIndex 0 and no last cycle.
        AssertRows(Load("CSV_1STEP.CSV", "CSV", "T"), "SS", "0,-1,-1",
                   "MAIN.1 -> 20.5", "MAIN.2 -> 30.5", "MAIN.3 -> 40.5")
    End Sub
End Class

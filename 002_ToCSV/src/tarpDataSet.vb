''' <summary>
''' Loads one thermal-analysis output or table file into per-node comma-separated value strings,
''' then writes a value grid out as a CSV sheet that can be transposed, filtered and wrapped in
''' unit-conversion formulas. GetCSVData reads SourceFile line by line and picks a parser branch by
''' SourceFormat. It fills NodeList, NodeTypeList, CSVData and TimeSteps as parallel arrays, trims
''' them, and then finds the steady-state entry and the last transient cycle. WriteDataToCSVFile
''' takes its values from Data, or from MatrixData while Data is still its 1x1 default, and pairs
''' them with NodeList, TimeSteps, OutputTimeStepsBool and the Convert* indexes into
''' ConversionArray. GetCSVData never fills Data or MatrixData, so those grids must be populated
''' between the two calls before the writer has values to emit.
''' </summary>
Public Class tarpDataSet

#Region " Class Variables "

    'Dataset name information
    'Filename for this dataset
    Public SourceFile As String
    'SourceFormat for the dataset ("SINDA85", "SINDA/G", "ESABLK", "ESATBL", "TMG", "TAK", "TSS", "Desktop", "GFF", "CSV", "Space", "Tab")
    Public SourceFormat As String
    'List of variable names for this dataset
    Public SourceParameter As String
    'Corresponding worksheet for this dataset
    Public SheetName As String

    'Unit conversion parameters
    Public UseFormulaForConversion As Boolean
    ''' <summary>
    ''' These are indexes into the second (source unit) and third (target unit) dimensions of
    ''' ConversionArray. The writer uses the time pair with parameter set 0. Param1 selects units
    ''' for temperature (set 1), heat rate (set 2), the heat-flux area divisor (set 3), linear
    ''' conductance (set 4) and capacitance (set 6). Param2 is only used for radiative conductors
    ''' (set 3). When From equals To, the writer emits plain values instead of conversion formulas.
    ''' </summary>
    Public ConvertTimeFrom As Short
    Public ConvertParam1From As Short
    Public ConvertParam2From As Short
    Public ConvertTimeTo As Short
    Public ConvertParam1To As Short
    Public ConvertParam2To As Short

    'Filtering Information
    Public ReferencedNodesOnly As Boolean 'If false, all data found in the worksheet will be output, if True, only data referenced in the Filter columns will be included
    ''' <summary>
    ''' When True, the writer emits only rows (or columns when transposed) whose NodeList name
    ''' passes Common.NodeRange.CheckRange for FilterCriteria. If FilterCriteria is all blank at
    ''' write time, FilterOutput is switched back to False with a message.
    ''' </summary>
    Public FilterOutput As Boolean
    Public FilterCriteria As String 'A string containing semicolon delimited comma delimited ranges of nodes to be output

    'Do we want to put timesteps in the columns?
    Public TransposeOutput As Boolean

    ''' <summary>
    ''' Each True flag costs the writer one slot of its output budget: MaxRow drops by one from 252
    ''' in normal output, and MaxColP drops by one from 65532 in transposed output. These flags only
    ''' shape those limits here.
    ''' </summary>
    Public IncludeMin As Boolean
    Public IncludeMax As Boolean
    Public IncludeAvg As Boolean
    Public IncludeTimeMin As Boolean
    Public IncludeTimeMax As Boolean
    Public IncludeDelta As Boolean

    ''' <summary>
    ''' Holds one string per row, index-aligned with NodeList and NodeTypeList. GetCSVData stores
    ''' the first timestep's value and then appends ',value' for each later timestep, so entry k
    ''' holds a node's history in TimeSteps order, e.g. '70.0,71.2,72.5' after three timesteps.
    ''' </summary>
    Public CSVData() As String
    ''' <summary>
    ''' Fallback value grid for the writer, indexed (node, timestep). It is read only while Data
    ''' still has a single element.
    ''' </summary>
    Public MatrixData(0, 0) As String

    'These are set up by main module
    Public TimeSteps() As String
    ''' <summary>
    ''' NodeList and NodeTypeList are oversized during loading (10000 entries, grown in steps of
    ''' 10000) and trimmed to NoNodes at the end of GetCSVData. NodeTypeList holds one-letter codes,
    ''' such as D, A, B or H for node kinds and L or R for linear and radiative conductors. The
    ''' writer only looks at L and R, to choose a conductance factor.
    ''' </summary>
    Public NodeList() As String
    Public NodeTypeList() As String
    Public GroupList() As String
    Public ParameterList() As String

    'Output data modifiers
    Public OutputTimeStepsBool() As Boolean
    ''' <summary>
    ''' OutputTimeStepsBool masks TimeSteps for output. GetCSVData sets every entry to True when it
    ''' rebuilds the mask. WriteDataToCSVFile skips False entries and switches off the tail when the
    ''' column limit is reached. OutputTimeSteps mirrors the timestep labels at the same indexes.
    ''' </summary>
    Public OutputTimeSteps() As String

    'Node information
    'Reference Node Submodel and cross reference number
    Public NodeNosI() As Integer
    Public NodeNosJ() As Integer
    Public NodeSubmodelsI() As Short
    Public NodeSubmodelsJ() As Short
    Public NodeTypes() As Byte
    Public SubmodelList() As String
    ''' <summary>
    ''' Numeric grid indexed (node, timestep). Its 1x1 default acts as a marker: while Data.Length
    ''' is 1, the writer takes every value from MatrixData instead.
    ''' </summary>
    Public Data(0, 0) As Double

    'Number of Timesteps checked for this dataset
    Public NoTimesteps As Integer
    'Number of Nodes checked for this dataset
    Public NoNodes As Integer
    ''' <summary>
    ''' These are the numbers of timesteps and nodes actually written by the last WriteDataToCSVFile
    ''' call, after filtering and limits. GetCSVData also sets NoOutputTimeSteps to the full
    ''' timestep count when it enables every timestep.
    ''' </summary>
    Public NoOutputTimeSteps As Integer
    Public NoOutputNodes As Integer

    'Location of last SS in TimeSteps array (-1 if no SS # was found)
    Public SSIndex As Integer
    'Index of last full cycle start
    Public LastCycleStart As Integer
    'Index of last full cycle end
    Public LastCycleEnd As Integer

    'Location of last SS in Filtered TimeSteps array (-1 if no SS # was found)
    Public SSIndexFiltered As Integer
    'Index of last full cycle start in the filtered array
    Public LastCycleStartFiltered As Integer
    'Index of last full cycle end in the filtered array
    Public LastCycleEndFiltered As Integer

    'Do we want to debug this dataset as it loads and converts...
    Public DebugDataset As Boolean = False

    'Conversion array holds data relevant to converting factors between different time, temp, heat rates, heat loads, areas, conductances
    'This array is 4 dimensional
    'Dim 1 holds different parameter sets (time, temperature, heat rate, ...)
    'Dim 2 holds the initial units
    'Dim 3 holds the final units
    'Dim 4 holds the Multiplication factor and the Offset factor
    '     Temp(C) = Temp(F) * Mult + Offset

    Public ConversionArray(0, 0, 0, 0) As Single

    ''' <summary>
    ''' Sized (6, 10) by the constructor, matching the parameter-set and unit dimensions of
    ''' ConversionArray.
    ''' </summary>
    Public ConversionUnits(0, 0) As String

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Gives every working array a single element, sets the statistic flags to their defaults and
    ''' marks the cycle indexes with -1, meaning not found. It then builds identity entries in the
    ''' unit conversion table, so a same-unit conversion leaves values unchanged.
    ''' </summary>
    Public Sub New()

        Dim i As Integer
        Dim j As Integer

        'Creating Arrays
        ReDim CSVData(0)
        ReDim MatrixData(0, 0)
        ReDim NodeList(0)
        ReDim TimeSteps(0)
        ReDim OutputTimeStepsBool(0)
        ReDim OutputTimeSteps(0)

        If DebugDataset = True Then
            MsgBox("Creating TARP DataSet", MsgBoxStyle.OkOnly, Nothing)
        End If

        'Initializing key variables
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

        ' Min, Max, Avg and the two time-of-extreme columns are on by default and Delta is off.
        ' With these defaults the non-transposed writer allows 252 - 5 = 247 timestep columns.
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
        ' -1 marks counts and indexes as not yet computed. GetCSVData only runs its cycle search
        ' when SSIndex is -1 and the cycle start/end pair is not both set, so a fresh object
        ' always gets a search.
        NoOutputTimeSteps = -1

        NoTimesteps = -1
        SSIndex = -1
        LastCycleStart = -1
        LastCycleEnd = -1

        SSIndexFiltered = -1
        LastCycleStartFiltered = -1
        LastCycleEndFiltered = -1

        'Setting up unit conversion array
        ReDim ConversionArray(6, 10, 10, 1)
        ReDim ConversionUnits(6, 10)

        'Initialize the main loop diagonals to 1.0
        For i = 0 To 6
            For j = 0 To 9
                ConversionArray(i, j, j, 0) = 1.0F
                ConversionArray(i, j, j, 1) = 0.0F
            Next
        Next

        ' These assignments override the zero values set above. The radiative-conductor pair ends
        ' at -1 on both sides, so it compares equal and never triggers a conversion formula on its
        ' own.
        ConvertTimeFrom = 0
        ConvertTimeTo = 0
        ConvertParam1From = 0
        ConvertParam1To = 0
        ConvertParam2From = -1
        ConvertParam2To = -1

        If DebugDataset = True Then
            MsgBox("TARP DataSet Created", MsgBoxStyle.OkOnly, Nothing)
        End If
    End Sub

#End Region

#Region " GetCSVData Function "
    ''' <summary>
    ''' Reads SourceFile once from top to bottom and hands each trimmed line to the branch for
    ''' SourceFormat. That branch recognises header lines (solution kind, time, iteration count,
    ''' submodel) and data lines for SourceParameter. While NoTimesteps is 1, each value creates a
    ''' row: the name goes to NodeList and the value starts CSVData. Later timesteps append to the
    ''' row at the same Count, so node order must repeat in each timestep. Count is reset to 0 at
    ''' every new timestep, and NoNodes is captured when the second timestep opens.
    ''' </summary>
    Public Sub GetCSVData()

        Dim DataFound As Boolean
        Dim DataMode As Boolean
        Dim AverageHeatingFound As Boolean
        Dim CArrayFound As Boolean
        Dim ScaleFactorsFound As Boolean
        Dim IsArrayHeader As Boolean
        Dim QFound As Boolean
        Dim TimeArrayFound As Boolean
        Dim MCFound As Boolean
        Dim HrlMCFound As Boolean
        Dim ProblemTimeFound As Boolean
        Dim OnceOnly As Boolean
        Dim CombinedDataFound As Boolean
        ' RequestedData is set to AllData below and never changed, so every data-line branch
        ' parses its values. The NodesOnly and TimestepsOnly paths stop after the node list or
        ' skip parsing altogether.
        Dim RequestedData As ValidData

        Dim SearchChar As String
        Dim FileStatusCount As Byte 'The count through which we want to report progress
        Dim NextReportCheckpoint As Byte
        Dim FileLength As Single
        Dim FilePercent As Single
        Dim ErrStatus As String = ""
        Dim Dname As String
        Dim iMax As Integer
        Dim i As Long
        Dim j As Long
        Dim Count As Long
        Dim TempString As String
        Dim OutputStr As String
        Dim temp As String
        Dim temp2 As String
        Dim TempStr As String
        Dim TempStr2 As String
        Dim TempStr3 As String
        Dim TempVar As String
        Dim SaveValue As String
        Dim DataArray() As String
        Dim DataArray2() As String
        Dim DataArray4() As String
        Dim Labels() As String
        Dim VarArray() As String
        Dim VarArray2() As String
        Dim ZentCount As Integer

        'Solution tracking
        Dim Solution As String
        Dim PrevSolution As String
        Dim LoopTime As String
        Dim PrevLoopTime As String
        Dim LoopCt As String
        Dim PrevLoopCt As String
        Dim Submodel As String
        Dim NodeTyp As String

        'ESATAN variables
        Dim qRaiseSum As Integer
        Dim NoLabels As Integer
        Dim Key() As String
        Dim KeyCount As Integer
        Dim HeaderLine As String
        Dim PrevHeader As String
        Dim HeaderLabels() As String
        Dim VarNo As Integer
        Dim LabelIndex As Integer
        Dim LabelStart As Integer
        Dim LabelEnd As Integer
        Dim HeadLabels As String
        Dim TailLabels As String
        Dim NodeNo As String
        Dim ZRef As String

        'TSS variables
        Dim AreaMultiplier As String

        'Desktop variables
        Dim IsVCD As Byte
        Dim IsDesktop As Byte
        Dim AreaUnits As String
        Dim VCD3 As String = ""
        Dim VCD2 As String = ""
        Dim VCD1 As String = ""
        Dim TimeArray As String = ""
        Dim Var1Array() As String
        Dim ScaleArray() As String
        Dim HeatArray() As String
        Dim LoadQCount As Integer
        Dim ZeroCount As Long
        Dim DesktopSubmodel As String
        Dim Multiplier As Double
        Dim LoadQ As String
        Dim SaveDesktopParameter As String
        Dim NodeName As String
        Dim SolarQ As Double
        Dim AlbedoQ As Double
        Dim PlanetQ As Double
        Dim DesktopIndex As Integer
        Dim VCDArray() As String
        Dim VCD1Array() As String
        Dim DesktopLabels() As String

        'GFF variables
        Dim RecordNo As Integer
        Dim RecordLabels() As String
        Dim NodeNumber As String
        Dim ValueStr As String
        Dim NodeType As String
        Dim FromNode As String
        Dim ToNode As String
        Dim FromSubmodel As String
        Dim ToSubmodel As String

        Dim [in] As System.IO.StreamReader
        Dim fso As New Scripting.FileSystemObject
        Dim LogFile As Object

        IsDesktop = 0
        CombinedDataFound = False
        AreaUnits = ""
        RequestedData = ValidData.AllData
        ' LogFile starts as Nothing, so each IsNothing(LogFile) guard below skips its log line,
        ' and the closing warning message is skipped too.
        LogFile = Nothing

        'Redimming the arrays NODELIST and CSVDATA
        ReDim CSVData(10000)
        ReDim NodeList(10000)
        ReDim NodeTypeList(10000)
        ReDim TimeSteps(1000)
        ReDim VarArray2(1)
        ReDim Key(100)
        KeyCount = -1
        ReDim DataArray4(0)

        ' From here on, any runtime error jumps to ErrVector, which reports the last Dname
        ' checkpoint and the last input line and then closes the reader. Dname is updated before
        ' each stage so that this report points at the right place.
        On Error GoTo ErrVector

        Dname = "Reading Data and storing for " & SheetName
        If Not IsNothing(LogFile) Then
            LogFile.WriteLine(Dname)
        End If
        If DebugDataset = True Then
            MsgBox(Dname)
        End If

        Dim Timecheck As New DateTime

        Timecheck = Now()
        ' NoTimesteps and NoNodes start at 0 here, although the constructor set -1. A file with no
        ' recognised timestep header therefore ends with NoTimesteps still 0.
        NoTimesteps = 0
        NoNodes = 0
        Count = 0
        FileStatusCount = 5
        Solution = ""
        LoopTime = ""
        LoopCt = ""
        TempVar = ""
        OnceOnly = False

        Dname = "Verifying source file exists"
        If Not IsNothing(LogFile) Then
            LogFile.WriteLine(Dname)
        End If
        If DebugDataset = True Then
            MsgBox(Dname)
        End If
        ' A missing file, format or parameter ends the load with a message. The node arrays are
        ' then left at the sizes set just above, without any data.
        If fso.FileExists(SourceFile) = False Then
            MsgBox("Dataset File " & SourceFile & " not found for " & SheetName)
            Exit Sub
        End If
        If SourceFormat = "" Then
            MsgBox("No SourceFormat defined for " & SheetName)
            Exit Sub
        End If
        If SourceParameter = "" Then
            MsgBox("No SourceParameter defined for " & SheetName)
            Exit Sub
        End If

        Dname = "Opening TextStream"
        If Not IsNothing(LogFile) Then
            LogFile.WriteLine(Dname)
        End If
        If DebugDataset = True Then
            MsgBox(Dname)
        End If

        ' FileLength and FilePercent drive the progress checkpoint. Each line read adds its length
        ' plus 2 for the line terminator, so FilePercent tracks roughly how many bytes have been
        ' consumed.
        FileLength = CSng(fso.GetFile(SourceFile).Size)

        'Open the StreamReader
        [in] = New System.IO.StreamReader(SourceFile)

        FilePercent = 0.0F
        NextReportCheckpoint = 5

        Dname = "TextStream Opened"
        If Not IsNothing(LogFile) Then
            LogFile.WriteLine(Dname)
        End If
        If DebugDataset = True Then
            MsgBox(Dname)
        End If

        Dname = "Defining Search Character"
        If Not IsNothing(LogFile) Then
            LogFile.WriteLine(Dname)
        End If
        If DebugDataset = True Then
            MsgBox(Dname)
        End If

        ' SearchChar is used as a prefix in VB Like patterns. For ESATAN, Q widens to Q[RAISE], a
        ' character class that matches the two-letter entities QR, QA, QI, QS and QE. G widens to
        ' G[LR] for GL and GR conductors. For example, 'QS12 = 4.0' matches Q[RAISE] & '#* = *'.
        SearchChar = SourceParameter
        If (SourceFormat = "ESABLK" Or SourceFormat = "ESATBL") And SearchChar = "Q" Then SearchChar = "Q[RAISE]"
        If SourceFormat = "ESABLK" And SearchChar = "G" Then SearchChar = "G[LR]"
        VarArray2(0) = SourceParameter
        VarArray2(1) = "="

        Dname = "Entering Main Loop"
        If Not IsNothing(LogFile) Then
            LogFile.WriteLine(Dname)
        End If
        If DebugDataset = True Then
            MsgBox(Dname)
        End If

        'LOOP QUERY
        While 1 = 1
            'STEP 1: Get a line of text from the input file
            TempString = [in].ReadLine
            OutputStr = TempString
            If IsNothing(TempString) Then Exit While
            ' The length is added before trimming, so the progress count includes indentation.
            FilePercent = FilePercent + TempString.Length + 2
            TempString = TempString.Trim

            'STEP 2: Check to see if it matches any so far defined criteria.  If so, capture that information
            '-----------------------------------------------------------------------
            'STEP 2a: Checking header information
            If TempString = "" Then
                DataFound = False
            ElseIf SourceFormat = "SINDA85" Then
                If TempString Like "SUBMODEL NAME =*" Then
                    'Saving the name of the current submodel
                    Dname = "Found Submodel Name"
                    If DebugDataset = True Then MsgBox(Dname)
                    ' Submodel is the trimmed text after the first '='. It prefixes every node
                    ' name until the next SUBMODEL NAME line, e.g. 'SUBMODEL NAME = PANEL' turns
                    ' node 12 into 'PANEL.12'.
                    Submodel = TempString.Substring(TempString.IndexOf("=") + 1).Trim
                ElseIf TempString = "STDSTL" Or TempString = "FASTIC" Then 'This is a Steady state solution
                    Dname = "Found Steady Solution"
                    If DebugDataset = True Then MsgBox(Dname)
                    PrevSolution = Solution
                    Solution = "SS"
                ElseIf TempString = "FWDBCK" Then 'This is a transient solution
                    Dname = "Found Transient Solution"
                    If DebugDataset = True Then MsgBox(Dname)
                    PrevSolution = Solution
                    Solution = "TR"
                ElseIf TempString Like "DIFFUSION NODES*" Then
                    NodeTyp = "D"
                ElseIf TempString Like "ARITHMETIC NODES*" Then
                    NodeTyp = "A"
                ElseIf TempString Like "BOUNDARY NODES*" Then
                    NodeTyp = "B"
                ElseIf TempString Like "HEATER NODES*" Then
                    NodeTyp = "H"
                ElseIf TempString Like "LINEAR CONDUCTORS*" Then
                    NodeTyp = "L"
                ElseIf TempString Like "RADIATIVE CONDUCTORS*" Then
                    NodeTyp = "R"
                ElseIf TempString Like "RADIATION CONDUCTORS*" Then
                    NodeTyp = "R"
                ElseIf TempString Like "PROBLEM TIME*" Then
                    Dname = "Found Problem Time"
                    ' The first PROBLEM TIME that appears before any solution keyword is labelled
                    ' 'Initial'.
                    If IsNothing(Solution) Then Solution = "Initial"
                    If Solution = "" Then Solution = "Initial"
                    If DebugDataset = True Then MsgBox(Dname)

                    If Solution = "TR" Then
                        PrevLoopTime = LoopTime
                        ' Only transient output carries a time. LoopTime is the text between the
                        ' first '=' and 'VS.', minus the one character just before 'VS.'. For
                        ' 'PROBLEM TIME = 100.0 VS. ...' it yields '100.0'.
                        LoopTime = TempString.Substring(TempString.IndexOf("=") + 1)
                        LoopTime = LoopTime.Substring(0, LoopTime.IndexOf("VS.") - 1).Trim
                    End If

                    'Increment the iteration count
                    If Solution <> PrevSolution Then
                        If Count = 0 And NoTimesteps > 0 Then
                            NoTimesteps -= 1
                        End If
                        If Solution = "SS" Then
                            TimeSteps(NoTimesteps) = Solution
                        ElseIf Solution = "Initial" Then
                            TimeSteps(NoTimesteps) = "Initial"
                            ' Setting PrevSolution to 'Initial' keeps repeated PROBLEM TIME lines,
                            ' seen before any solution keyword, from opening more 'Initial'
                            ' timesteps.
                            PrevSolution = "Initial"
                        Else
                            TimeSteps(NoTimesteps) = LoopTime
                        End If
                        NoTimesteps += 1
                        ' NoNodes is the row count of the first timestep, taken at the moment the
                        ' second one opens. It is the row total used for the final trimming.
                        If NoTimesteps = 2 Then NoNodes = Count
                        'Reset the counter if we are processing the data
                        If RequestedData <> ValidData.NodesOnly Then Count = 0
                    ElseIf Solution = "SS" Then
                        ' Within a steady solution, a change of LoopCt since the previous
                        ' iteration line counts as another steady solve and so as another 'SS'
                        ' timestep.
                        If LoopCt <> PrevLoopCt Then
                            If Count = 0 And NoTimesteps > 0 Then
                                NoTimesteps -= 1
                            End If
                            TimeSteps(NoTimesteps) = Solution
                            NoTimesteps += 1
                            If NoTimesteps = 2 Then NoNodes = Count
                            'Reset the counter if we are processing the data
                            If RequestedData <> ValidData.NodesOnly Then Count = 0
                        End If
                    ElseIf Solution = "TR" Then
                        ' For transient output, only a time different from the previous PROBLEM
                        ' TIME opens a timestep, so a repeated time adds rows to the open timestep
                        ' instead.
                        If LoopTime <> PrevLoopTime Then
                            If Count = 0 And NoTimesteps > 0 Then
                                NoTimesteps -= 1
                            End If
                            TimeSteps(NoTimesteps) = LoopTime
                            NoTimesteps += 1
                            If NoTimesteps = 2 Then NoNodes = Count
                            'Reset the counter if we are processing the data
                            If RequestedData <> ValidData.NodesOnly Then Count = 0
                        End If
                    End If
                ElseIf TempString Like "NUMBER OF ITERATIONS*" Then
                    Dname = "Found Iteration Count"
                    If DebugDataset = True Then MsgBox(Dname)
                    PrevLoopCt = LoopCt
                    ' LoopCt is cut the same way as LoopTime: from the text after '=' up to one
                    ' character before 'VS.'. TempStr takes the text starting 7 characters after
                    ' 'NLOOP' as the iteration limit. When both are numeric and equal, the solve
                    ' used every allowed iteration, and a non-convergence warning is added to
                    ' ErrStatus for the end-of-load report.
                    LoopCt = TempString.Substring(TempString.IndexOf("=") + 1)
                    LoopCt = LoopCt.Substring(0, LoopCt.IndexOf("VS.") - 1).Trim
                    TempStr = TempString.Substring(TempString.IndexOf("NLOOP") + 7).Trim
                    If IsNumeric(TempStr) AndAlso IsNumeric(LoopCt) Then
                        If CLng(LoopCt) = CLng(TempStr) Then
                            ErrStatus = ErrStatus & vbNewLine & "Solution did not converge at " & LoopTime & " for Submodel " & Submodel
                        End If
                    End If
                ElseIf TempString Like SearchChar & "######=[- ]*" OrElse TempString Like SearchChar & " #####=[- ]*" _
                        OrElse TempString Like SearchChar & "  ####=[- ]*" OrElse TempString Like SearchChar & "   ###=[- ]*" OrElse TempString Like SearchChar & "    ##=[- ]*" _
                        OrElse TempString Like SearchChar & "     #=[- ]*" Then
                    'STEP 3: Checking "Data" values to see if found
                    If DebugDataset = True And Dname <> "Found Data Line" Then
                        MsgBox("Found Data Line")
                    End If
                    Dname = "Found Data Line"
                    ' Common.ParseString splits the line on SearchChar and returns the piece count
                    ' in iMax. The loop below starts at 1, so the text before the first SearchChar
                    ' is ignored and each remaining piece is read as 'node=value'.
                    If RequestedData <> ValidData.TimestepsOnly AndAlso RequestedData <> ValidData.NodesOnly Then
                        DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps = 1 Then
                        DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps > 1 Then
                        ' In node-list-only mode, the first data line of the second timestep means
                        ' the names are complete, so NodeList is trimmed to NoNodes and reading
                        ' stops.
                        ReDim Preserve NodeList(NoNodes - 1)
                        Exit While
                    Else
                        iMax = 0
                    End If

                    ' In the first timestep, row Count is created with name Submodel.node, the
                    ' current NodeTyp and the value. In later timesteps, the value is appended
                    ' when the name at Count matches; otherwise the code falls back to a search by
                    ' name.
                    For i = 1 To iMax - 1
                        If NoTimesteps = 1 Then
                            NodeList(Count) = IIf(NodeTyp = "R", "", "") & Submodel & "." & DataArray(i).Substring(0, DataArray(i).IndexOf("=")).Trim
                            NodeTypeList(Count) = NodeTyp
                            CSVData(Count) = DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                            Count += 1
                        ElseIf NodeList(Count) = IIf(NodeTyp = "R", "", "") & Submodel & "." & DataArray(i).Substring(0, DataArray(i).IndexOf("=")).Trim Then
                            CSVData(Count) = CSVData(Count) & "," & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                            Count += 1
                        Else
                            ' This branch handles a change in node order: it warns once, then
                            ' searches NodeList from the start up to the first blank name. On a
                            ' hit, the value is appended to that row and Count moves to the row
                            ' after it, so the following pieces carry on in order from there.
                            ' Count stays -1 when the name never appeared in the first timestep.
                            If OnceOnly = False Then
                                MsgBox("Non Uniform output detected (i.e. the order of nodes/submodels has" & vbNewLine & "changed from previous timesteps.  Attempting to correlate...")
                                OnceOnly = True
                            End If
                            Count = -1
                            For j = 0 To NodeList.GetUpperBound(0)
                                If NodeList(j) = IIf(NodeTyp = "R", "", "") & Submodel & "." & DataArray(i).Substring(0, DataArray(i).IndexOf("=")).Trim Then
                                    CSVData(j) = CSVData(j) & "," & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                                    Count = j + 1
                                    Exit For
                                End If
                                If NodeList(j).Trim = "" Then
                                    Exit For
                                End If
                            Next
                            If Count = -1 Then
                                MsgBox("Error: Node " & Submodel & "." & DataArray(i).Substring(0, DataArray(i).IndexOf("=")).Trim & " has not been found in previous output timesteps")
                                Stop
                            End If
                        End If
                    Next
                End If
                '-----------------------------------------------------------------------
                'STEP 2b: Checking header information
            ElseIf SourceFormat = "SINDA/G" Then
                ' In SINDA/G output, a line naming a steady solution routine together with
                ' 'REQUIRES' sets Solution to SS, and a transient routine name sets TR. Both raise
                ' ProblemTimeFound, so the next data line opens a timestep.
                If TempString Like "*SCROUT*REQUIRES*" Or TempString Like "*SNDSNR*REQUIRES*" Or _
                        TempString Like "*STDSTL*REQUIRES*" Or TempString Like "*STDSTS*REQUIRES*" Or _
                        TempString Like "*SNHOSS*REQUIRES*" Or TempString Like "*SNHOSD*REQUIRES*" Or _
                        TempString Like "*SHSOSS*REQUIRES*" Or TempString Like "*SSSPM*REQUIRES*" Or _
                        TempString Like "*SNSOR*REQUIRES*" Or TempString Like "*SNSOR1*REQUIRES*" Then
                    Dname = "Found Steady Solution"
                    If DebugDataset = True Then MsgBox(Dname)
                    PrevSolution = Solution
                    Solution = "SS"
                    ProblemTimeFound = True
                ElseIf TempString Like "*SNFRDL*REQUIRES*" Or TempString Like "*SNFRDS*REQUIRES*" Or _
                        TempString Like "*FWDBKL*REQUIRES*" Or TempString Like "*FWDBKS*REQUIRES*" Or _
                        TempString Like "*FWDBCK*REQUIRES*" Or TempString Like "*FWBKCD*REQUIRES*" Or _
                        TempString Like "*ATSFBK*REQUIRES*" Or TempString Like "*SNDUFR*REQUIRES*" Or _
                        TempString Like "*ATSDUF*REQUIRES*" Or TempString Like "*SNADE*REQUIRES*" Or _
                        TempString Like "*SNTSM*REQUIRES*" Or TempString Like "*SNTSM3*REQUIRES*" Or _
                        TempString Like "*SNTSM1*REQUIRES*" Or TempString Like "*SNTSM4*REQUIRES*" Or _
                        TempString Like "*TRSPM*REQUIRES*" Then
                    Dname = "Found Transient Solution"
                    If DebugDataset = True Then MsgBox(Dname)
                    PrevSolution = Solution
                    Solution = "TR"
                    ProblemTimeFound = True
                ElseIf TempString Like "TIME=*" Or TempString Like "TIME =*" Then 'Checking for new timestep
                    Dname = "Found Problem Time"
                    If DebugDataset = True Then MsgBox(Dname)
                    If Solution = "TR" Then
                        SaveValue = PrevLoopTime
                        PrevLoopTime = LoopTime
                        ' LoopTime is the text between '=' and the first comma, skipping the one
                        ' character right after '='; 'TIME= 1.5, ...' gives '1.5'. SaveValue keeps
                        ' the older PrevLoopTime. If the time repeats right after a solution
                        ' header, restoring that older value lets the repeated time still register
                        ' as new.
                        LoopTime = TempString.Substring(TempString.IndexOf("=") + 1)
                        LoopTime = LoopTime.Substring(1, LoopTime.IndexOf(",") - 1).Trim

                        'Catching the situation where SSITER was performed, but no timestep was defined (i.e. TIME = 0.0,)
                        If ProblemTimeFound And LoopTime = PrevLoopTime Then
                            PrevLoopTime = SaveValue
                        End If
                    End If
                    ProblemTimeFound = True
                ElseIf TempString Like "*NLOOP =*" Then
                    Dname = "Found Iteration Max"
                    If DebugDataset = True Then MsgBox(Dname)
                    ' TempStr holds the iteration limit after 'NLOOP ='. The next LOOPCT line
                    ' compares against it to detect non-convergence.
                    TempStr = TempString.Substring(TempString.IndexOf("=") + 1).Trim
                ElseIf TempString Like "LOOPCT=*" Then
                    Dname = "Found Iteration Count"
                    If DebugDataset = True Then MsgBox(Dname)
                    SaveValue = PrevLoopCt
                    PrevLoopCt = LoopCt
                    LoopCt = TempString.Substring(TempString.IndexOf("=") + 1)
                    ' LoopCt is the text after '=' up to the comma, skipping one character as for
                    ' TIME. The SaveValue restore mirrors the TIME case. A LoopCt equal to the
                    ' NLOOP limit is reported as non-convergence at the current LoopTime.
                    LoopCt = LoopCt.Substring(1, LoopCt.IndexOf(",") - 1).Trim
                    'Catching the situation where SSITER was performed, but no iteration was defined (i.e. LOOPCT = 0,)
                    If ProblemTimeFound And LoopCt = PrevLoopCt Then
                        PrevLoopCt = SaveValue
                    End If
                    ProblemTimeFound = True
                    If IsNumeric(TempStr) AndAlso IsNumeric(LoopCt) Then
                        If CLng(LoopCt) = CLng(TempStr) Then
                            ErrStatus = ErrStatus & vbNewLine & "Solution did not converge at " & LoopTime
                        End If
                    End If
                ElseIf TempString Like SearchChar & "####### =*" OrElse TempString Like SearchChar & " ###### =*" _
                  OrElse TempString Like SearchChar & "  ##### =*" OrElse TempString Like SearchChar & "   #### =*" OrElse TempString Like SearchChar & "    ### =*" _
                  OrElse TempString Like SearchChar & "     ## =*" OrElse TempString Like SearchChar & "      # =*" _
                  OrElse TempString Like SearchChar & "#######=*" OrElse TempString Like SearchChar & " ######=*" _
                  OrElse TempString Like SearchChar & "  #####=*" OrElse TempString Like SearchChar & "   ####=*" OrElse TempString Like SearchChar & "    ###=*" _
                  OrElse TempString Like SearchChar & "     ##=*" OrElse TempString Like SearchChar & "      #=*" _
                  OrElse TempString Like SearchChar & "########=*" _
                  OrElse TempString Like SearchChar & "[ -]#######=*" OrElse TempString Like SearchChar & " [ -]######=*" _
                  OrElse TempString Like SearchChar & "  [ -]#####=*" OrElse TempString Like SearchChar & "   [ -]####=*" OrElse TempString Like SearchChar & "    [ -]###=*" _
                  OrElse TempString Like SearchChar & "     [ -]##=*" OrElse TempString Like SearchChar & "      [ -]#=*" Then
                    'STEP 3: Checking "Data" values to see if found
                    If DebugDataset = True And Dname <> "Found Data Line" Then
                        MsgBox("Found Data Line")
                    End If
                    Dname = "Found Data Line"

                    'Outputting the last time step into the CSV format
                    If ProblemTimeFound = True Then
                        If Solution <> PrevSolution Then
                            PrevSolution = Solution
                            PrevLoopCt = LoopCt
                            PrevLoopTime = LoopTime
                            If Solution = "SS" Then
                                TimeSteps(NoTimesteps) = Solution
                            Else
                                TimeSteps(NoTimesteps) = LoopTime
                            End If
                            NoTimesteps += 1
                            If NoTimesteps = 2 Then NoNodes = Count
                            'Reset the counter if we are processing the data
                            If RequestedData <> ValidData.NodesOnly Then Count = 0
                            ProblemTimeFound = False
                        ElseIf Solution = "SS" Then
                            If LoopCt <> PrevLoopCt Then
                                PrevLoopCt = LoopCt
                                TimeSteps(NoTimesteps) = Solution
                                NoTimesteps += 1
                                If NoTimesteps = 2 Then NoNodes = Count
                                'Reset the counter if we are processing the data
                                If RequestedData <> ValidData.NodesOnly Then Count = 0
                            End If
                            ProblemTimeFound = False
                        ElseIf Solution = "TR" Then
                            If LoopTime <> PrevLoopTime Then
                                PrevLoopTime = LoopTime
                                TimeSteps(NoTimesteps) = LoopTime
                                NoTimesteps += 1
                                If NoTimesteps = 2 Then NoNodes = Count
                                'Reset the counter if we are processing the data
                                If RequestedData <> ValidData.NodesOnly Then Count = 0
                            End If
                            ProblemTimeFound = False
                        End If
                    End If
                    If RequestedData <> ValidData.TimestepsOnly AndAlso RequestedData <> ValidData.NodesOnly Then
                        DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps = 1 Then
                        DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps > 1 Then
                        ReDim Preserve NodeList(NoNodes - 1)
                        Exit While
                    Else
                        iMax = 0
                    End If
                    ' SINDA/G names carry no submodel prefix. For conductance output, a leading
                    ' '-' marks a radiative conductor (R) and anything else is linear (L); the
                    ' sign is then stripped from the name, so '-105' becomes row '105' of type R.
                    ' Later timesteps append by position without checking names.
                    For i = 1 To iMax - 1
                        If NoTimesteps = 1 Then
                            NodeList(Count) = DataArray(i).Substring(0, DataArray(i).IndexOf("=")).Trim
                            If SourceParameter = "G" Then
                                If NodeList(Count) Like "[-]*" Then
                                    NodeTypeList(Count) = "R"
                                Else
                                    NodeTypeList(Count) = "L"
                                End If
                            End If
                            If NodeList(Count).Substring(0, 1) = "-" Then
                                NodeList(Count) = NodeList(Count).Substring(1)
                            End If
                            CSVData(Count) = DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                            Count += 1
                        Else
                            CSVData(Count) = CSVData(Count) & "," & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                            Count += 1
                        End If
                    Next
                End If
                '-----------------------------------------------------------------------
                'STEP 2c: Checking header information
            ElseIf SourceFormat = "ESABLK" Then
                ' In ESABLK output, SOLVIT and SLFWBK set steady or transient mode, TIMEN lines
                ' give the time, '+NAME' starts a submodel block, and Z lines record submodel
                ' codes. qRaiseSum counts the rows written in the current Q entity pass and is
                ' folded into Count at time boundaries.
                If TempString Like "*SOLVIT*" Then
                    PrevSolution = Solution
                    Solution = "SS"
                    ProblemTimeFound = True
                ElseIf TempString Like "*SLFWBK*" Then
                    PrevSolution = Solution
                    Solution = "TR"
                    ProblemTimeFound = True
                    ' A TIMEN value on the SLFWBK line itself is taken directly. When the text
                    ' after '=' is not numeric, only the part before its first space is kept.
                    If TempString Like "TIMEN =*" Then
                        If Solution = "TR" Then
                            PrevLoopTime = LoopTime
                            LoopTime = TempString.Substring(TempString.IndexOf("=") + 1).Trim
                            If IsNumeric(LoopTime) = False Then LoopTime = LoopTime.Substring(0, LoopTime.IndexOf(" "))
                            Count += qRaiseSum
                            qRaiseSum = 0
                        End If
                    End If
                    'STEP 2c2:  Checking timestep, but for a transient block of data
                ElseIf TempString Like "TIMEN =*" Then
                    If Solution = "TR" Then
                        PrevLoopTime = LoopTime
                        LoopTime = TempString.Substring(TempString.IndexOf("=") + 1).Trim
                        Count += qRaiseSum
                        qRaiseSum = 0
                    End If
                    ProblemTimeFound = True
                    If Solution = "" Then
                        Solution = "TR"
                        PrevSolution = ""
                    End If
                ElseIf TempString.ToUpper Like "+[A-Z]*" Then
                    'New block reference
                    Submodel = TempString.Substring(1)
                    ' For heat-source output, the rows of the finished block are added to Count
                    ' before the next block begins. TempVar is cleared so the new block records
                    ' its own first Q entity.
                    If SearchChar = "Q[RAISE]" Then
                        Count += qRaiseSum
                    End If
                    TempVar = ""
                ElseIf TempString Like "BLOCK OUTPUT WITH ZENTS*" Then
                    'Get all of the incoming variables extracted
                    TempStr3 = TempString.Substring(TempString.IndexOf("'"))
                    TempStr3 = TempStr3.Substring(0, TempStr3.Length - 2)
                ElseIf TempString Like "VALUES FOR ENTITY Q*" Then
                    ' Each VALUES FOR ENTITY Q section restarts qRaiseSum, so its rows land in the
                    ' same Count-based slots as the previous entity. TempVar holds the two-letter
                    ' name of the block's first Q entity, e.g. 'QS'.
                    If SearchChar = "Q[RAISE]" Then qRaiseSum = 0
                    If TempVar = "" Then
                        TempVar = TempString.Trim.Substring(TempString.Trim.IndexOf("Q"), 2)
                    End If
                ElseIf TempString Like SearchChar & "#* = *" OrElse TempString Like SearchChar & " #* = *" _
                 OrElse TempString Like SearchChar & "  #* = *" OrElse TempString Like SearchChar & "   #* = *" OrElse TempString Like SearchChar & "    #* = *" _
                 OrElse TempString Like SearchChar & "     #* = *" OrElse TempString Like SearchChar & "      #* = *" OrElse TempString Like SearchChar & "       #* = *" Then
                    'STEP 3: Checking "Data" values to see if found
                    If RequestedData <> ValidData.TimestepsOnly AndAlso RequestedData <> ValidData.NodesOnly Then
                        ' ParseString is given this line's literal two-letter prefix, such as
                        ' 'QS', because the Q[RAISE] pattern only has meaning to Like. The pattern
                        ' is restored right after the call.
                        If SearchChar = "Q[RAISE]" Then
                            SearchChar = TempString.Trim.Substring(0, 2)
                            DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                            SearchChar = "Q[RAISE]"
                        Else
                            DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                        End If
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps = 1 Then
                        If SearchChar = "Q[RAISE]" Then
                            SearchChar = TempString.Trim.Substring(0, 2)
                            DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                            SearchChar = "Q[RAISE]"
                        Else
                            DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                        End If
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps > 1 Then
                        ReDim Preserve NodeList(NoNodes - 1)
                        Exit While
                    Else
                        iMax = 0
                    End If

                    'Outputting the last time step into the CSV format
                    If ProblemTimeFound = True Then
                        If Solution <> PrevSolution Then
                            PrevSolution = Solution
                            PrevLoopCt = LoopCt
                            PrevLoopTime = LoopTime
                            If Solution = "SS" Then
                                TimeSteps(NoTimesteps) = Solution
                            Else
                                TimeSteps(NoTimesteps) = LoopTime
                            End If
                            NoTimesteps += 1
                            If NoTimesteps = 2 Then NoNodes = Count
                            'Reset the counter if we are processing the data
                            If RequestedData <> ValidData.NodesOnly Then Count = 0
                            ProblemTimeFound = False
                        ElseIf Solution = "SS" Then
                            If LoopCt <> PrevLoopCt Then
                                PrevLoopCt = LoopCt
                                TimeSteps(NoTimesteps) = Solution
                                NoTimesteps += 1
                                If NoTimesteps = 2 Then NoNodes = Count
                                'Reset the counter if we are processing the data
                                If RequestedData <> ValidData.NodesOnly Then Count = 0
                            End If
                            ProblemTimeFound = False
                        ElseIf Solution = "TR" Then
                            PrevLoopTime = LoopTime
                            TimeSteps(NoTimesteps) = LoopTime
                            NoTimesteps += 1
                            If NoTimesteps = 2 Then NoNodes = Count
                            'Reset the counter if we are processing the data
                            If RequestedData <> ValidData.NodesOnly Then Count = 0
                            ProblemTimeFound = False
                        End If
                    End If

                    ' For Q output, the entities of one node are summed into a single row at Count
                    ' + qRaiseSum. In the first timestep, an empty slot takes the value and a
                    ' filled slot gets the numeric sum. Example: QS writes 2.0 to slot 5; the QA
                    ' header resets qRaiseSum, and QA then adds 0.5 to the same slot, giving 2.5.
                    For i = 1 To iMax - 1
                        If NoTimesteps = 1 Then
                            NodeList(Count + qRaiseSum) = DataArray(i).Substring(0, DataArray(i).IndexOf("=") - 1).Trim
                            If SearchChar = "Q[RAISE]" Then
                                If CSVData(Count + qRaiseSum) = "" Then
                                    CSVData(Count + qRaiseSum) = DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                                    qRaiseSum += 1
                                ElseIf IsNumeric(DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim) = False Then
                                    MsgBox("Non Numeric value detected in Output..." & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim)
                                Else
                                    temp2 = CSVData(Count + qRaiseSum)
                                    CSVData(Count + qRaiseSum) = (CSng(temp2) + CSng(DataArray(i).Substring(DataArray(i).IndexOf("=") + 1))).ToString
                                    qRaiseSum += 1
                                End If
                            Else
                                CSVData(Count) = DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                                Count += 1
                            End If
                        ElseIf SearchChar = "Q[RAISE]" Then
                            If TempString.Trim.Substring(0, 2) = TempVar Then
                                CSVData(Count + qRaiseSum) = CSVData(Count + qRaiseSum) & "," & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                                qRaiseSum += 1
                            ElseIf IsNumeric(DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim) = False Then
                                MsgBox("Non Numeric value detected in Output..." & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim)
                            Else
                                temp2 = CSVData(Count + qRaiseSum)
                                temp2 = temp2.Substring(InStrRev(temp2, ","))
                                CSVData(Count + qRaiseSum) = CSVData(Count + qRaiseSum).Substring(0, CSVData(Count + qRaiseSum).Length - temp2.Length)
                                CSVData(Count + qRaiseSum) = CSVData(Count + qRaiseSum) & (CSng(temp2) + CSng(DataArray(i).Substring(DataArray(i).IndexOf("=") + 1))).ToString
                                qRaiseSum += 1
                            End If
                        Else
                            CSVData(Count) = CSVData(Count) & "," & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                            Count += 1
                        End If
                    Next
                ElseIf TempString.Trim Like SearchChar & "(*,*)* = *" OrElse TempString.Trim Like SearchChar & "(*,*,*)* = *" Then
                    'This is data for an array of variables.  Substitute values in to make each into another row
                    If RequestedData <> ValidData.TimestepsOnly AndAlso RequestedData <> ValidData.NodesOnly Then
                        If SearchChar = "Q[RAISE]" Then
                            SearchChar = TempString.Trim.Substring(0, 2)
                            DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                            SearchChar = "Q[RAISE]"
                        ElseIf SearchChar = "G[LR]" Then
                            SearchChar = TempString.Trim.Substring(0, 2)
                            DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                            SearchChar = "G[LR]"
                        Else
                            DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                        End If
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps = 1 Then
                        If SearchChar = "Q[RAISE]" Then
                            SearchChar = TempString.Trim.Substring(0, 2)
                            DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                            SearchChar = "Q[RAISE]"
                        ElseIf SearchChar = "G[LR]" Then
                            SearchChar = TempString.Trim.Substring(0, 2)
                            DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                            SearchChar = "G[LR]"
                        Else
                            DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                        End If
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps > 1 Then
                        ReDim Preserve NodeList(NoNodes - 1)
                        Exit While
                    Else
                        iMax = 0
                    End If

                    'Outputting the last time step into the CSV format
                    If ProblemTimeFound = True Then
                        If Solution <> PrevSolution Then
                            PrevSolution = Solution
                            PrevLoopCt = LoopCt
                            PrevLoopTime = LoopTime
                            If Solution = "SS" Then
                                TimeSteps(NoTimesteps) = Solution
                            Else
                                TimeSteps(NoTimesteps) = LoopTime
                            End If
                            NoTimesteps += 1
                            If NoTimesteps = 2 Then NoNodes = Count
                            'Reset the counter if we are processing the data
                            If RequestedData <> ValidData.NodesOnly Then Count = 0
                            ProblemTimeFound = False
                        ElseIf Solution = "SS" Then
                            If LoopCt <> PrevLoopCt Then
                                PrevLoopCt = LoopCt
                                TimeSteps(NoTimesteps) = Solution
                                NoTimesteps += 1
                                If NoTimesteps = 2 Then NoNodes = Count
                                'Reset the counter if we are processing the data
                                If RequestedData <> ValidData.NodesOnly Then Count = 0
                            End If
                            ProblemTimeFound = False
                        ElseIf Solution = "TR" Then
                            PrevLoopTime = LoopTime
                            TimeSteps(NoTimesteps) = LoopTime
                            NoTimesteps += 1
                            If NoTimesteps = 2 Then NoNodes = Count
                            'Reset the counter if we are processing the data
                            If RequestedData <> ValidData.NodesOnly Then Count = 0
                            ProblemTimeFound = False
                        End If
                    End If

                    ' GL entries are linear (L) conductors; everything else reaching this point,
                    ' including GR, is radiative (R).
                    If TempString.Trim Like "GL*" Then
                        NodeTyp = "L"
                    Else
                        NodeTyp = "R"
                    End If

                    For i = 1 To iMax - 1
                        ' The labels come from the text before ' =', split on commas. The first
                        ' label loses its leading character (the bracket), and any 'Zn:' prefix is
                        ' cut at the last colon. With two labels, the closing bracket is removed.
                        ' So a name '(Z2:12,30)' gives 12 and 30: InStrRev's 1-based colon
                        ' position, used as a 0-based start, skips the colon itself.
                        temp = DataArray(i).Substring(0, DataArray(i).IndexOf("=") - 1).Trim
                        Labels = Common.ParseString(temp, ",", NoLabels, True)
                        Labels(0) = Labels(0).Substring(1)
                        If Labels(0).IndexOf(":") <> -1 Then Labels(0) = Labels(0).Substring(InStrRev(Labels(0), ":"))
                        If Labels(1).IndexOf(":") <> -1 Then Labels(1) = Labels(1).Substring(InStrRev(Labels(1), ":"))
                        If NoLabels = 2 Then Labels(1) = Labels(1).Substring(0, Labels(1).Length - 1)
                        If IsNumeric(Labels(0)) = False Or IsNumeric(Labels(1)) = False Then
                            Stop
                        End If
                        ' Only pairs whose first index is smaller are stored. A conductor listed
                        ' both as (3,5) and as (5,3) therefore gets one row.
                        If CInt(Labels(0)) < CInt(Labels(1)) Then
                            If NoTimesteps = 1 Then
                                NodeList(Count + qRaiseSum) = DataArray(i).Substring(0, DataArray(i).IndexOf("=") - 1).Trim
                                NodeTypeList(Count + qRaiseSum) = NodeTyp
                                If SearchChar = "Q[RAISE]" Then
                                    If CSVData(Count + qRaiseSum) = "" Then
                                        CSVData(Count + qRaiseSum) = DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                                        qRaiseSum += 1
                                    ElseIf IsNumeric(DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim) = False Then
                                        MsgBox("Non Numeric value detected in Output..." & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim)
                                    Else
                                        temp2 = CSVData(Count + qRaiseSum)
                                        CSVData(Count + qRaiseSum) = (CSng(temp2) + CSng(DataArray(i).Substring(DataArray(i).IndexOf("=") + 1))).ToString
                                        qRaiseSum += 1
                                    End If
                                Else
                                    CSVData(Count) = DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                                    Count += 1
                                End If
                            ElseIf SearchChar = "Q[RAISE]" Then
                                If TempString.Trim.Substring(0, 2) = TempVar Then
                                    CSVData(Count + qRaiseSum) = CSVData(Count + qRaiseSum) & "," & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                                    qRaiseSum += 1
                                ElseIf IsNumeric(DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim) = False Then
                                    MsgBox("Non Numeric value detected in Output..." & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim)
                                Else
                                    temp2 = CSVData(Count + qRaiseSum)
                                    temp2 = temp2.Substring(InStrRev(temp2, ","))
                                    CSVData(Count + qRaiseSum) = CSVData(Count + qRaiseSum).Substring(0, CSVData(Count + qRaiseSum).Length - temp2.Length)
                                    CSVData(Count + qRaiseSum) = CSVData(Count + qRaiseSum) & (CSng(temp2) + CSng(DataArray(i).Substring(DataArray(i).IndexOf("=") + 1))).ToString
                                    qRaiseSum += 1
                                End If
                            Else
                                CSVData(Count) = CSVData(Count) & "," & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                                Count += 1
                            End If
                        End If
                    Next
                ElseIf TempString Like "Z# =*" Or TempString Like "Z## =*" Or TempString Like "Z### =*" Or TempString Like "Z#### =*" Then
                    If NoTimesteps = 1 Then
                        KeyCount += 1
                        If KeyCount > Key.GetUpperBound(0) Then
                            ReDim Preserve Key(KeyCount + 20)
                        End If
                        Key(KeyCount) = TempString.Substring(0, TempString.Trim.Length - 1).Trim
                    End If
                    TempString = [in].ReadLine
                    If IsNothing(TempString) Then Exit While
                    FilePercent = FilePercent + TempString.Length + 2
                    TempString = TempString.Trim
                    If NoTimesteps = 1 Then
                        KeyCount += 1
                        If KeyCount > Key.GetUpperBound(0) Then
                            ReDim Preserve Key(KeyCount + 20)
                        End If
                        Key(KeyCount) = TempString.Substring(2).Trim
                    End If
                End If
                '-----------------------------------------------------------------------
                'STEP 2d: Checking header information
            ElseIf SourceFormat = "ESATBL" Then
                If TempString Like "*SOLVIT*" Then
                    PrevSolution = Solution
                    Solution = "SS"
                    ProblemTimeFound = True
                    ' Any open Q rows are folded into Count before the steady block starts.
                    Count += qRaiseSum
                    qRaiseSum = 0
                ElseIf TempString Like "*SLFWBK*" Then
                    PrevSolution = Solution
                    Solution = "TR"
                    ProblemTimeFound = True
                    If TempString Like "TIMEN =*" Then
                        If Solution = "TR" Then
                            PrevLoopTime = LoopTime
                            LoopTime = TempString.Substring(TempString.IndexOf("=") + 1).Trim
                            If IsNumeric(LoopTime) = False Then LoopTime = LoopTime.Substring(0, LoopTime.IndexOf(" "))
                            Count += qRaiseSum
                            qRaiseSum = 0
                        End If
                    End If
                    'STEP 2d2:  Checking timestep, but for a transient block of data
                ElseIf TempString Like "TIMEN =*" Then
                    If Solution = "TR" Then
                        PrevLoopTime = LoopTime
                        LoopTime = TempString.Substring(TempString.IndexOf("=") + 1).Trim
                        Count += qRaiseSum
                        qRaiseSum = 0
                    End If
                    ProblemTimeFound = True
                    If Solution = "" Then
                        Solution = "TR"
                        PrevSolution = ""
                    End If
                ElseIf TempString.ToUpper Like "+[A-Z]*" Then
                    'New block reference
                    Submodel = TempString.Substring(1)
                    Count += qRaiseSum
                    qRaiseSum = 0
                    TempVar = ""
                ElseIf TempString Like "TABLE OUTPUT WITH ZENTS*" Then
                    'First we want to capture ZEN and column names for the table
                    TempStr3 = TempString.Substring(TempString.IndexOf("'"))
                    TempStr3 = TempStr3.Substring(1, TempStr3.Length - 2)
                    VarArray = Common.ParseString(TempStr3, ",", ZentCount, True)
                    If Solution = "" Then
                        'If we find table usage with steady states, then we are not writing out a time array or loop
                        PrevSolution = Solution
                        Solution = "Initial"
                        ProblemTimeFound = True
                    End If
                ElseIf TempString.Substring(0, 1) = "1" And TempString.Trim = "1" Then
                    'We have a new page of data.  The page header can be ignored
                    For i = 1 To 2
                        TempString = [in].ReadLine
                        If IsNothing(TempString) Then Exit While
                        FilePercent = FilePercent + TempString.Length + 2
                    Next
                ElseIf OutputStr Like "       NODE*" Then
                    ' The header test uses OutputStr with its leading spaces, so only a NODE line
                    ' indented exactly seven spaces counts. Runs of spaces collapse into single
                    ' commas, so 'NODE    T     QS' becomes 'NODE,T,QS', which gives HeaderLabels
                    ' and VarNo. A changed header restarts qRaiseSum so its rows go back to the
                    ' table's first slots. Rows are accepted only when the line after the header
                    ' is blank.
                    PrevHeader = HeaderLine
                    HeaderLine = ""
                    For i = 0 To TempString.Length - 1
                        If TempString.Substring(i, 1) = " " Then
                            If HeaderLine.Substring(HeaderLine.Length - 1) <> "," Then HeaderLine = HeaderLine & ","
                        Else
                            HeaderLine = HeaderLine & TempString.Substring(i, 1)
                        End If
                    Next
                    HeaderLabels = Common.ParseString(HeaderLine, ",", VarNo, True)
                    If HeaderLine <> PrevHeader Then qRaiseSum = 0
                    DataFound = True
                    TempString = [in].ReadLine
                    If IsNothing(TempString) Then Exit While
                    FilePercent = FilePercent + TempString.Length + 2
                    TempString = TempString.Trim
                    If TempString <> "" Then DataFound = False
                ElseIf TempString Like "VALUES FOR ENTITY Q*" Then
                    If SearchChar = "Q[RAISE]" Then qRaiseSum = 0
                    If TempVar = "" Then
                        TempVar = TempString.Trim.Substring(TempString.Trim.IndexOf("Q"), 2)
                    End If
                ElseIf TempString = "" Then
                ElseIf TempStr3 <> "" AndAlso TempString.IndexOf(" ") <> -1 AndAlso IsNumeric(TempString.Substring(0, TempString.IndexOf(" "))) Then
                    If DataFound Then
                        If (RequestedData <> ValidData.TimestepsOnly AndAlso RequestedData <> ValidData.NodesOnly) _
                                OrElse (RequestedData = ValidData.NodesOnly And NoTimesteps = 1) Then

                        ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps > 1 Then
                            ReDim Preserve NodeList(NoNodes - 1)
                            Exit While
                        Else
                            iMax = 0
                        End If

                        'FOUND the Data line.
                        'First get the node number.  This will be a number, so search the string until
                        'a space is encountered.
                        For i = 0 To TempString.Length - 1
                            If TempString.Substring(i, 1) = " " Then
                                NodeNo = TempString.Substring(0, i)
                                Exit For
                            End If
                        Next
                        If NodeNo <> "" Then
                            TempString = TempString.Substring(NodeNo.Length).Trim
                        Else
                            Stop
                        End If

                        ' When the ZENT list has an L column and the header has a LABEL column,
                        ' the label text may contain spaces. The row is rebuilt as '|'-separated
                        ' fields with the label kept whole. If L is first in the ZENT list, the
                        ' label is found by walking back from the end counting fields; if L is
                        ' last, by walking forward; otherwise from both ends.
                        If TempStr3 Like "*L*" And HeaderLine Like "*LABEL*" Then
                            SaveValue = ""
                            If TempStr3 Like "L*" Then
                                TailLabels = ""
                                LabelIndex = VarNo - 1
                                ' Each run of spaces adds one '|' and moves LabelIndex one header
                                ' column to the left. When that column is LABEL, everything before
                                ' position i is the label. Example: with header NODE,LABEL,T and
                                ' row text 'hot side 70.0', the walk collects '70.0', the space
                                ' moves to LABEL, and temp2 becomes 'hot side|70.0'.
                                For i = TempString.Length - 1 To 0 Step -1
                                    If TempString.Substring(i, 1) = " " Then
                                        If TailLabels.Substring(0, 1) <> "|" Then
                                            TailLabels = "|" & TailLabels
                                            LabelIndex = LabelIndex - 1
                                        End If
                                        If HeaderLabels(LabelIndex) = "LABEL" Then
                                            LabelStart = 0
                                            LabelEnd = i
                                            Exit For
                                        End If
                                    Else
                                        TailLabels = TempString.Substring(i, 1) & TailLabels
                                    End If
                                Next
                                temp2 = TempString.Substring(0, LabelEnd).Trim & TailLabels
                            ElseIf TempStr3 Like "*L" Then
                                HeadLabels = ""
                                ' In the forward walk, LabelIndex starts at 1, the first header
                                ' column after NODE, and each run of spaces moves it one column
                                ' right. The label runs from that space to the end of the line.
                                LabelIndex = 1
                                For i = 0 To TempString.Length - 1
                                    If TempString.Substring(i, 1) = " " Then
                                        If Not HeadLabels.EndsWith("|") Then
                                            HeadLabels = HeadLabels & "|"
                                            LabelIndex = LabelIndex + 1
                                        End If
                                        If HeaderLabels(LabelIndex) = "LABEL" Then
                                            LabelStart = i
                                            LabelEnd = TempString.Length - 1
                                            Exit For
                                        End If
                                    Else
                                        HeadLabels = HeadLabels & TempString.Substring(i, 1)
                                    End If
                                Next
                                temp2 = HeadLabels & TempString.Substring(LabelStart).Trim
                            Else
                                ' When the label is neither first nor last, the fields before it
                                ' are collected forward and the fields after it backward. The
                                ' middle stretch becomes the label.
                                HeadLabels = ""
                                LabelIndex = 1
                                For i = 0 To TempString.Length - 1
                                    If TempString.Substring(i, 1) = " " Then
                                        If Not HeadLabels.EndsWith("|") Then
                                            HeadLabels = HeadLabels & "|"
                                            LabelIndex = LabelIndex + 1
                                        End If
                                        If HeaderLabels(LabelIndex) = "LABEL" Then
                                            LabelStart = i
                                            LabelEnd = TempString.Length - 1
                                            Exit For
                                        End If
                                    Else
                                        HeadLabels = HeadLabels & TempString.Substring(i, 1)
                                    End If
                                Next
                                TailLabels = ""
                                LabelIndex = VarNo - 1
                                For i = TempString.Length - 1 To 0 Step -1
                                    If TempString.Substring(i, 1) = " " Then
                                        If TailLabels.Substring(0, 1) <> "|" Then
                                            TailLabels = "|" & TailLabels
                                            LabelIndex = LabelIndex - 1
                                        End If
                                        If HeaderLabels(LabelIndex) = "LABEL" Then
                                            LabelStart = 0
                                            LabelEnd = i
                                            Exit For
                                        End If
                                    Else
                                        TailLabels = TempString.Substring(i, 1) & TailLabels
                                    End If
                                Next
                                temp2 = HeadLabels & TempString.Substring(LabelStart, LabelEnd - LabelStart).Trim & TailLabels
                            End If
                        Else
                            ' Without a label column, every run of spaces becomes one '|', so
                            ' '70.0   1.5' gives '70.0|1.5'.
                            temp2 = ""
                            For i = 0 To TempString.Length - 1
                                If TempString.Substring(i, 1) = " " Then
                                    If Not temp2.EndsWith("|") Then
                                        temp2 = temp2 & "|"
                                        LabelIndex = LabelIndex - 1
                                    End If
                                Else
                                    temp2 = temp2 & TempString.Substring(i, 1)
                                End If
                            Next
                        End If

                        ' Timesteps are recorded before the row is stored, so the first row of a
                        ' new timestep is stored from the reset Count.
                        If ProblemTimeFound = True Then
                            'Storing timesteps
                            If Solution <> PrevSolution Then
                                PrevSolution = Solution
                                PrevLoopCt = LoopCt
                                PrevLoopTime = LoopTime
                                If Solution = "SS" Or Solution = "Initial" Then
                                    TimeSteps(NoTimesteps) = Solution
                                Else
                                    TimeSteps(NoTimesteps) = LoopTime
                                End If
                                NoTimesteps += 1
                                If NoTimesteps = 2 Then NoNodes = Count
                                'Reset the counter if we are processing the data
                                If RequestedData <> ValidData.NodesOnly Then Count = 0
                                ProblemTimeFound = False
                            ElseIf Solution = "SS" Then
                                If LoopCt <> PrevLoopCt Then
                                    PrevLoopCt = LoopCt
                                    TimeSteps(NoTimesteps) = Solution
                                    NoTimesteps += 1
                                    If NoTimesteps = 2 Then NoNodes = Count
                                    'Reset the counter if we are processing the data
                                    If RequestedData <> ValidData.NodesOnly Then Count = 0
                                End If
                                ProblemTimeFound = False
                            ElseIf Solution = "TR" Then
                                PrevLoopTime = LoopTime
                                TimeSteps(NoTimesteps) = LoopTime
                                NoTimesteps += 1
                                If NoTimesteps = 2 Then NoNodes = Count
                                'Reset the counter if we are processing the data
                                If RequestedData <> ValidData.NodesOnly Then Count = 0
                                ProblemTimeFound = False
                            End If
                        End If

                        ' This row's fields are appended with '|' to slot Count + qRaiseSum. Once
                        ' the header's last column is the last ZENT (or LABEL for L), the row is
                        ' complete. The text before the first '|' is the values from earlier
                        ' timesteps, and the rest splits into DataArray, aligned with VarArray.
                        ' The requested column is then appended, with no leading comma in the
                        ' first timestep. For Q, each ZENT matching Q[RAISE] is summed, so QS 2.0
                        ' and QA 0.5 give 2.5.
                        If VarNo > 0 And ZentCount > 0 Then
                            CSVData(Count + qRaiseSum) = CSVData(Count + qRaiseSum) & "|" & temp2
                            If HeaderLabels(VarNo - 1) = VarArray(ZentCount - 1) OrElse HeaderLabels(VarNo - 1) = "LABEL" And VarArray(ZentCount - 1) = "L" Then
                                'There is the need to correlate a stream of incoming variables with
                                'the ESATAN outgoing variables.
                                temp2 = CSVData(Count + qRaiseSum)
                                CSVData(Count + qRaiseSum) = temp2.Substring(0, temp2.IndexOf("|"))
                                NodeList(Count + qRaiseSum) = NodeNo
                                temp2 = temp2.Substring(temp2.IndexOf("|") + 1)
                                DataArray = Common.ParseString(temp2, "|", iMax, True)
                                'Value to add to outgoing variables in sum
                                temp2 = "0.00"
                                If SearchChar = "Q[RAISE]" Then
                                    For i = 0 To ZentCount - 1
                                        If VarArray(i) Like SearchChar Then
                                            If IsNumeric(DataArray(i)) Then
                                                temp2 = (CSng(temp2) + CSng(DataArray(i))).ToString.Trim
                                            Else
                                                MsgBox("Non numeric data detected in output.  InputStr = " & vbNewLine & TempString)
                                            End If
                                        End If
                                    Next
                                    CSVData(Count + qRaiseSum) = CSVData(Count + qRaiseSum) & IIf(NoTimesteps = 1, "", ",") & temp2
                                Else
                                    For i = 0 To ZentCount - 1
                                        If VarArray(i) = SearchChar Then
                                            CSVData(Count + qRaiseSum) = CSVData(Count + qRaiseSum) & IIf(NoTimesteps = 1, "", ",") & DataArray(i)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                            ' qRaiseSum moves to the next slot for every table row, whether
                            ' complete or not. Each column group of a split table therefore
                            ' revisits the same slots after its header resets qRaiseSum.
                            qRaiseSum += 1
                        End If

                    End If
                End If

            ElseIf SourceFormat = "TMG" Then
                ' In TMG output, a line starting with -99999 opens a new timestep labelled with
                ' the rest of the line after six characters. Every other line holds 'node value'
                ' pairs split on SearchChar, with the name before the first space. The loop here
                ' starts at piece 0.
                If TempString Like "-99999*" Then
                    LoopTime = TempString.Substring(6).Trim
                    TimeSteps(NoTimesteps) = LoopTime
                    NoTimesteps += 1
                    If NoTimesteps = 2 Then NoNodes = Count
                    Count = 0
                Else
                    If RequestedData <> ValidData.TimestepsOnly AndAlso RequestedData <> ValidData.NodesOnly Then
                        DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps = 1 Then
                        DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps > 1 Then
                        ReDim Preserve NodeList(NoNodes - 1)
                        Exit While
                    Else
                        iMax = 0
                    End If
                    For i = 0 To iMax - 1
                        If NoTimesteps = 1 Then
                            NodeList(Count) = DataArray(i).Substring(0, DataArray(i).IndexOf(" ")).Trim
                            CSVData(Count) = DataArray(i).Substring(DataArray(i).IndexOf(" ") + 1).Trim
                            Count += 1
                        Else
                            CSVData(Count) = CSVData(Count) & "," & DataArray(i).Substring(DataArray(i).IndexOf(" ") + 1).Trim
                            Count += 1
                        End If
                    Next
                End If

                '-----------------------------------------------------------------------
                'STEP 2e: Checking header information
            ElseIf SourceFormat = "TAK" Then
                'STEP 2e1: Check for specific output from TAK Steady State Solutions.
                If TempString Like "Begin Solution: Routine SSITER*" Then
                    Dname = "Found Steady Solution"
                    If DebugDataset = True Then MsgBox(Dname)
                    PrevSolution = Solution
                    Solution = "SS"
                    LoopCt = 0
                    ProblemTimeFound = True
                    'STEP 2e2: Check for specific output from TAK Transient Solutions.
                ElseIf TempString Like "Begin Solution: Routine FWDBCK*" Or TempString Like "Begin Solution: Routine FWDWRD*" _
                        Or TempString Like "Begin Solution: Routine BCKWRD*" Then
                    Dname = "Found Transient Solution"
                    If DebugDataset = True Then MsgBox(Dname)
                    PrevSolution = Solution
                    Solution = "TR"
                    ProblemTimeFound = True
                    'STEP 2e3: Check for specific output from TAK Steady State Solutions called by a data request file
                ElseIf TempString.Trim Like "Solution has converged after*" Then
                    Dname = "Found Steady Solution"
                    If DebugDataset = True Then MsgBox(Dname)
                    PrevSolution = Solution
                    Solution = "SS"
                    LoopCt = 1
                    ProblemTimeFound = True
                ElseIf TempString.Trim Like "Solution has NOT converged after*" Then
                    Dname = "Found Steady Solution"
                    If DebugDataset = True Then MsgBox(Dname)
                    PrevSolution = Solution
                    Solution = "SS"
                    LoopCt = 2
                    ProblemTimeFound = True
                ElseIf TempString Like "Time =*" Then 'This is a TAK transient file.  This is a new timestep
                    Dname = "Found Problem Time"
                    If DebugDataset = True Then MsgBox(Dname)
                    If Solution = "TR" Then
                        PrevLoopTime = LoopTime
                        ' The time is the text between '=' and ':', skipping one character, so
                        ' 'Time = 12.0: ...' yields '12.0'.
                        LoopTime = TempString.Substring(TempString.IndexOf("=") + 1)
                        LoopTime = LoopTime.Substring(1, LoopTime.IndexOf(":") - 1).Trim
                    End If
                    ProblemTimeFound = True
                    'STEP 3: Check for Nodal Information
                ElseIf TempString Like SearchChar & "######=*" OrElse TempString Like SearchChar & " #####=*" _
                    OrElse TempString Like SearchChar & "  ####=*" OrElse TempString Like SearchChar & "   ###=*" OrElse TempString Like SearchChar & "    ##=*" _
                    OrElse TempString Like SearchChar & "     #=*" Then
                    If DebugDataset = True And Dname <> "Found Data Line" Then
                        MsgBox("Found Data Line")
                    End If

                    Dname = "Found Data Line"
                    ' TAK opens a new timestep at the first data line after every header, without
                    ' comparing times or iteration counts.
                    If ProblemTimeFound = True Then
                        'Incrementing the Timestep variables
                        If Solution = "SS" Then
                            TimeSteps(NoTimesteps) = Solution
                        Else
                            TimeSteps(NoTimesteps) = LoopTime
                        End If
                        NoTimesteps += 1
                        If NoTimesteps = 2 Then NoNodes = Count
                        'Reset the counter if we are processing the data
                        If RequestedData <> ValidData.NodesOnly Then Count = 0
                        ProblemTimeFound = False
                    End If
                    If RequestedData <> ValidData.TimestepsOnly AndAlso RequestedData <> ValidData.NodesOnly Then
                        DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps = 1 Then
                        DataArray = Common.ParseString(TempString, SearchChar, iMax, True)
                    ElseIf RequestedData = ValidData.NodesOnly And NoTimesteps > 1 Then
                        ReDim Preserve NodeList(NoNodes - 1)
                        Exit While
                    Else
                        iMax = 0
                    End If
                    For i = 1 To iMax - 1
                        ' While the first timestep is read for conductance output, each timestep
                        ' starts its rows as linear. From the first value below 1e-8 onward,
                        ' NodeTyp stays R for the remaining rows. Values 5.0, 2.0, 0.0, 4.0 give
                        ' L, L, R, R.
                        If Count = 0 And SourceParameter = "G" Then NodeTyp = "L"
                        If NoTimesteps = 1 Then
                            NodeList(Count) = DataArray(i).Substring(0, DataArray(i).IndexOf("=")).Trim
                            CSVData(Count) = DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                            If CSng(CSVData(Count)) < 0.00000001 Then NodeTyp = "R"
                            NodeTypeList(Count) = NodeTyp
                            Count += 1
                        Else
                            CSVData(Count) = CSVData(Count) & "," & DataArray(i).Substring(DataArray(i).IndexOf("=") + 1).Trim
                            Count += 1
                        End If
                    Next
                End If
                '-----------------------------------------------------------------------
                'STEP 2f: Checking header information
            ElseIf SourceFormat = "TSS" Then
                ' TSS lines are statement-style: a leading C marks a comment, and all spaces are
                ' removed before matching, so 'Q 12 = 5.0' is tested as 'Q12=5.0'.
                If TempString.Substring(0, 1) = "C" Then
                    'STEP 2f1: Pure comment line.  Skip to next line
                Else
                    TempString = TempString.Replace(" ", "")

                    If TempString Like "HEADERARRAY*" Then
                        IsArrayHeader = True
                    ElseIf TempString Like "HEADER*" Then
                        IsArrayHeader = False
                    ElseIf TempString Like "MQ*" Or TempString Like "Q*" Then
                        ' A heat-load line gives the steady value of row Count. The value after
                        ' '=' is placed in front of whatever $HEAT data the row already holds, so
                        ' it lines up with the 'SS' label added after the loop. With a '*' and
                        ' SearchChar Q, the part after '*' is an area multiplier applied to every
                        ' value in the row, e.g. 5.0 with '2.' gives 10.
                        If MCFound = False Then QFound = True
                        AreaMultiplier = "1."
                        If (TempString.IndexOf("*") <> -1) And SearchChar = "Q" Then
                            AreaMultiplier = TempString.Substring(TempString.IndexOf("*") + 1)
                            If IsNumeric(AreaMultiplier) = False Then
                                MsgBox("Area Multiplier " & AreaMultiplier & " is not a numeric.  Setting to 1.0")
                                AreaMultiplier = "1."
                            End If
                            TempString = TempString.Substring(1, TempString.IndexOf("*") - 1)
                        ElseIf TempString.IndexOf("*") <> -1 Then
                            TempString = TempString.Substring(1, TempString.IndexOf("*") - 1)
                        End If
                        CSVData(Count) = TempString.Substring(TempString.IndexOf("=") + 1) & CSVData(Count)
                        If AreaMultiplier <> "1." Then
                            Labels = Common.ParseString(CSVData(Count), ",", iMax, True)
                            CSVData(Count) = (CSng(Labels(0)) * CSng(AreaMultiplier)).ToString
                            For j = 1 To iMax - 1
                                CSVData(Count) = CSVData(Count) & "," & (CSng(Labels(j)) * CSng(AreaMultiplier)).ToString
                            Next
                        End If
                        Count += 1
                    ElseIf TempString Like "MCALLDA11MC*" Or TempString Like "CALLDA11MC*" Then
                        MCFound = True
                    ElseIf TempString Like "MIF(*" Or TempString Like "IF(*" Then
                        'Main if statements are skipped
                    ElseIf TempString Like "MELSE" Or TempString Like "ELSE" Then
                    ElseIf TempString Like "MENDIF" Or TempString Like "ENDIF" Then
                    ElseIf TempString = "END" Then
                        '"END" statements are skipped
                    ElseIf TempString Like "*#$TIMEARRAY" Or TempString Like "*#=$TIMEARRAY" Then
                        TimeArrayFound = True
                        ReDim TimeSteps(0)
                    ElseIf TempString Like "*#$HEAT*" Or TempString Like "*#=$HEAT*" Then
                        'Next node found
                        TimeArrayFound = False
                        NoNodes += 1
                        NodeList(NoNodes - 1) = TempString.Substring(TempString.IndexOf(":") + 1)
                    ElseIf TimeArrayFound = False Then
                        CSVData(NoNodes - 1) = CSVData(NoNodes - 1) & "," & TempString
                    Else
                        TimeSteps(0) = TimeSteps(0) & "," & TempString
                    End If
                End If
                '-----------------------------------------------------------------------
                'STEP 2g: Checking header information
            ElseIf SourceFormat = "Desktop" Then
                ' For Desktop input, comment headers switch the section mode (scale factors,
                ' average heating, character arrays, time array or node arrays) through the
                ' boolean flags. IsVCD records which heating components a node-array header names,
                ' and IsDesktop counts the arrays read since that header.
                If TempString.Length >= 23 AndAlso TempString.Substring(0, 23).ToUpper = "C RELATIVE NODE STORAGE" Then
                    CArrayFound = False
                    DataMode = True
                    AverageHeatingFound = False
                    ScaleFactorsFound = False
                    DataMode = False
                ElseIf TempString.Length >= 13 AndAlso TempString.Substring(0, 13).ToUpper = "C DUMMY ARRAY" Then
                ElseIf TempString.Length >= 23 AndAlso TempString.Substring(0, 23).ToUpper = "C SCALE FACTORS USED BY" Then
                    ScaleFactorsFound = True
                    AverageHeatingFound = False
                    CArrayFound = False
                    DataMode = True
                ElseIf TempString.IndexOf("for node") <> -1 Or TempString.IndexOf("Area =") <> -1 Then
                    'STEP 2g1: Checking which heating components the following arrays hold
                    If IsDesktop = 1 And IsVCD < 5 And IsVCD > 0 And CombinedDataFound = False Then
                        CombinedDataFound = True
                    End If
                    ' Combined names are tested before single ones because 'solar' also occurs
                    ' inside 'solar albedo'. Codes 1 to 4 are combinations; 5 to 7 are single
                    ' components.
                    If TempString.IndexOf("solar albedo planetshine") <> -1 Then
                        IsVCD = 1
                    ElseIf TempString.IndexOf("solar albedo") <> -1 Then
                        IsVCD = 2
                    ElseIf TempString.IndexOf("solar planetshine") <> -1 Then
                        IsVCD = 3
                    ElseIf TempString.IndexOf("albedo planetshine") <> -1 Then
                        IsVCD = 4
                    ElseIf TempString.IndexOf("solar") <> -1 Then
                        IsVCD = 5
                    ElseIf TempString.IndexOf("albedo") <> -1 Then
                        IsVCD = 6
                    ElseIf TempString.IndexOf("planetshine") <> -1 Then
                        IsVCD = 7
                    End If
                    IsDesktop = 0
                ElseIf TempString.Length >= 16 AndAlso TempString.Substring(0, 16).ToUpper = "C     AREA UNITS" Then
                    AreaUnits = TempString.Substring(18).Trim
                ElseIf TempString.Length >= 22 AndAlso TempString.Substring(0, 22).ToUpper = "C     DATA ARRAY UNITS" Then
                    'STEP 2g2: Check to see if HeatFlux units were correct
                    If SourceParameter Like "*""" Then
                        If Not (TempString.Substring(24).Trim Like "*/" & AreaUnits) Then
                            'Data isn't heat flux
                            MsgBox("Heat Flux requested, but only Heat Rate data found in " & SourceFile & vbNewLine & "Changing Parameter to Heat Rate.")
                            SourceParameter = SourceParameter.Substring(0, SourceParameter.Length - 1)
                        End If
                    End If
                ElseIf TempString.Length >= 12 AndAlso TempString.Substring(0, 12).ToUpper = "C TIME ARRAY" Then
                    IsVCD = 0
                    AverageHeatingFound = False
                    DataMode = True
                    ScaleFactorsFound = False
                ElseIf TempString.Length >= 17 AndAlso TempString.Substring(0, 17).ToUpper = "C AVERAGE HEATING" Then
                    'STEP 2g3: 1/hr weighted average heating rates
                    AverageHeatingFound = True
                    ScaleFactorsFound = False
                ElseIf TempString.Length >= 1 AndAlso TempString.Substring(0, 1).ToUpper = "C" Then
                    'Header comment line
                ElseIf TempString.Length >= 6 AndAlso (TempString.Substring(0, 5).ToUpper = "PSTOP" Or TempString.Substring(0, 6).ToUpper = "PSTART") Then
                    'External radiation lines.  We don't need this data.
                ElseIf TempString.Length >= 17 AndAlso TempString.Substring(0, 17).ToUpper = "HEADER ARRAY DATA" Then
                    DataMode = True
                    CArrayFound = False
                    AverageHeatingFound = False
                    ScaleFactorsFound = False
                    DataMode = False
                ElseIf TempString.Length >= 18 AndAlso TempString.Substring(0, 18).ToUpper = "HEADER CARRAY DATA" Then
                    'STEP 2g4: Character based arrays
                    CArrayFound = True
                    DataMode = False
                    AverageHeatingFound = False
                    ScaleFactorsFound = False
                ElseIf TempString.IndexOf("=") <> -1 And ScaleFactorsFound Then
                    VCD1 = TempString.Substring(TempString.IndexOf("=") + 1).Trim
                ElseIf ScaleFactorsFound Then
                    VCD1 = VCD1 & "," & TempString.Trim
                ElseIf TempString.IndexOf("=") <> -1 And AverageHeatingFound Then
                    VCD2 = TempString.Substring(TempString.IndexOf("=") + 1).Trim
                ElseIf AverageHeatingFound Then
                    VCD2 = VCD2 & "," & TempString.Trim
                ElseIf TempString.IndexOf("=") <> -1 And CArrayFound Then
                    VCD3 = VCD3 & IIf(VCD3 = "", "", ",") & TempString.Substring(TempString.IndexOf("=") + 1).Trim
                ElseIf TempString.IndexOf("=") <> -1 And IsVCD = 0 And DataMode Then
                    'STEP 2g5: Start of the time array
                    TimeArray = TempString.Substring(TempString.IndexOf("=") + 1).Trim
                    IsDesktop += 1
                ElseIf IsVCD = 0 And DataMode Then
                    'Continuation of the time array
                    TimeArray = TimeArray & "," & TempString.Substring(TempString.IndexOf("=") + 1).Trim
                ElseIf TempString.IndexOf("=") <> -1 And IsVCD <> 0 And DataMode Then
                    'STEP 2g6: A new node array
                    IsDesktop += 1
                    Count += 1
                    NodeList(Count - 1) = TempString.Substring(0, TempString.IndexOf("=")).Trim
                    CSVData(Count - 1) = TempString.Substring(TempString.IndexOf("=") + 1).Trim
                    If IsVCD <= 3 And IsDesktop = 1 Then
                        TempString = "SOLAR."
                    ElseIf IsVCD <= 2 And IsDesktop = 2 Then
                        TempString = "ALBEDO."
                    ElseIf IsVCD = 1 And IsDesktop = 3 Then
                        TempString = "EARTH."
                    ElseIf IsVCD = 3 And IsDesktop = 2 Then
                        TempString = "EARTH."
                    ElseIf IsVCD = 4 And IsDesktop = 1 Then
                        TempString = "ALBEDO."
                    ElseIf IsVCD = 4 And IsDesktop = 2 Then
                        TempString = "EARTH."
                    ElseIf IsVCD = 5 And IsDesktop = 1 Then
                        TempString = "SOLAR."
                    ElseIf IsVCD = 6 And IsDesktop = 1 Then
                        TempString = "ALBEDO."
                    ElseIf IsVCD = 7 And IsDesktop = 1 Then
                        TempString = "EARTH."
                    End If
                    NodeList(Count - 1) = TempString & NodeList(Count - 1)
                ElseIf DataMode Then
                    CSVData(Count - 1) = CSVData(Count - 1) & "," & TempString.Trim
                End If

            ElseIf SourceFormat = "GFF" Then
                '-----------------------------------------------------------------------
                If TempString Like "Description*" Then
                ElseIf TempString Like "Format*" Then
                ElseIf TempString Like "Record*" Then
                    ' Each Record line adds one slot to DataArray4. Its Attribute names are joined
                    ' with '|', and any Map text is appended after '~' to the latest attribute, so
                    ' slot n describes the columns of record type n.
                    ReDim Preserve DataArray4(DataArray4.GetUpperBound(0) + 1)
                ElseIf TempString Like "Comment*" Then
                ElseIf TempString Like "Attribute*" Then
                    ' The attribute name is the first word after ':'.
                    TempString = TempString.Substring(TempString.IndexOf(":") + 1).Trim
                    TempString = TempString.Substring(0, TempString.IndexOf(" ")).Trim
                    If DataArray4(DataArray4.GetUpperBound(0)) = "" Then
                        DataArray4(DataArray4.GetUpperBound(0)) = TempString
                    Else
                        DataArray4(DataArray4.GetUpperBound(0)) = DataArray4(DataArray4.GetUpperBound(0)) & "|" & TempString
                    End If
                ElseIf TempString Like "Map*" Then
                    ' The Map text is what follows ':' and its first word, with quotes removed.
                    TempString = TempString.Substring(TempString.IndexOf(":") + 1).Trim
                    TempString = TempString.Substring(TempString.IndexOf(" ") + 1).Trim.Replace("""", "")
                    DataArray4(DataArray4.GetUpperBound(0)) = DataArray4(DataArray4.GetUpperBound(0)) & "~" & TempString
                ElseIf TempString Like "End_Header*" Then
                Else
                    ' A data line starts with its record number, and RecordLabels is reloaded only
                    ' when that number changes. Record n uses DataArray4(n) because slot 0 is the
                    ' initial empty entry.
                    If IsNumeric(TempString.Substring(0, TempString.IndexOf(" "))) Then
                        If Int(TempString.Substring(0, TempString.IndexOf(" "))) <> RecordNo Then
                            RecordNo = CInt(Int(TempString.Substring(0, TempString.IndexOf(" "))))
                            RecordLabels = Common.ParseString(DataArray4(RecordNo), "|", iMax, True)
                        End If
                    End If
                    ReDim DataArray2(RecordLabels.GetUpperBound(0))
                    TempString = TempString.Substring(TempString.IndexOf(" ")).Trim
                    i = 0
                    ' This splits the rest of the line into DataArray2. A field starting with a
                    ' quote runs to the next quote; any other field runs to the next space. The
                    ' last field ends the loop. For example, 'MAIN' in quotes followed by 12 and
                    ' 70.5 gives MAIN, 12, 70.5.
                    Do
                        If TempString Like """*" Then
                            If TempString.IndexOf("""", 1) = -1 Then
                                TempStr2 = TempString
                                DataArray2(i) = TempStr2
                                Exit Do
                            Else
                                TempStr2 = TempString.Substring(1, TempString.IndexOf("""", 1) - 1).Replace("""", "").Trim
                                DataArray2(i) = TempStr2
                                TempString = TempString.Substring(TempString.IndexOf("""", 1) + 1).Trim
                            End If
                        Else
                            If TempString.IndexOf(" ") = -1 Then
                                TempStr2 = TempString
                                DataArray2(i) = TempStr2
                                Exit Do
                            Else
                                TempStr2 = TempString.Substring(0, TempString.IndexOf(" ")).Trim.Replace("""", "")
                                DataArray2(i) = TempStr2
                                TempString = TempString.Substring(TempString.IndexOf(" ")).Trim
                            End If
                        End If
                        i += 1
                    Loop

                    ValueStr = ""
                    NodeNumber = ""
                    Submodel = ""
                    For i = 0 To DataArray2.GetUpperBound(0)
                        ' Labels(0) is the attribute name and the '~' entries follow it, so an
                        ' enumerated field with value n selects Labels(n).
                        Labels = Common.ParseString(RecordLabels(i), "~", iMax, True)

                        Select Case Labels(0)
                            Case "Time"
                                LoopTime = DataArray2(i)
                                ' A change in the Time column opens a new timestep and resets
                                ' Count. GFF rows must therefore be grouped by time, with the same
                                ' node order in each group.
                                If PrevLoopTime <> LoopTime Or IsNothing(PrevLoopTime) Then
                                    If IsNothing(PrevLoopTime) Then
                                        PrevLoopTime = DataArray2(i)
                                    Else
                                        PrevLoopTime = LoopTime
                                    End If
                                    TimeSteps(NoTimesteps) = LoopTime
                                    NoTimesteps += 1
                                    'Reset the counter if we are processing the data
                                    Count = 0
                                End If
                            Case "Model_Name"
                                If IsNumeric(DataArray2(i)) Then
                                    Submodel = Labels(CInt(DataArray2(i)))
                                Else
                                    MsgBox("Non-numeric value detected where enumeration expected for " & Labels(0))
                                End If
                            Case "Type"
                                If IsNumeric(DataArray2(i)) Then
                                    NodeType = Labels(CInt(DataArray2(i)))
                                Else
                                    MsgBox("Non-numeric value detected where enumeration expected for " & Labels(0))
                                End If
                            Case "Node_Number"
                                NodeNumber = DataArray2(i)
                            Case "Capacitance"
                                If SourceParameter = "C" Then ValueStr = DataArray2(i)
                            Case "Temperature"
                                If SourceParameter = "T" Then ValueStr = DataArray2(i)
                            ' For SourceParameter Q, the four heat-source components are summed
                            ' into ValueStr. Str adds a leading space to positive numbers, which
                            ' Trim removes. QA, QE, QS and QI each take their single component.
                            Case "Total_Albedo_Heat_Source"
                                If SourceParameter = "QA" Then ValueStr = DataArray2(i)
                                If SourceParameter = "Q" And ValueStr = "" Then
                                    ValueStr = DataArray2(i)
                                ElseIf SourceParameter = "Q" And IsNumeric(DataArray2(i)) Then
                                    ValueStr = Trim(Str(CDbl(ValueStr) + CDbl(DataArray2(i))))
                                ElseIf SourceParameter = "Q" Then
                                    MsgBox("Non Numeric value detected for " & RecordLabels(i))
                                End If
                            Case "Total_Earth_Heat_Source"
                                If SourceParameter = "QE" Then ValueStr = DataArray2(i)
                                If SourceParameter = "Q" And ValueStr = "" Then
                                    ValueStr = DataArray2(i)
                                ElseIf SourceParameter = "Q" And IsNumeric(DataArray2(i)) Then
                                    ValueStr = Trim(Str(CDbl(ValueStr) + CDbl(DataArray2(i))))
                                ElseIf SourceParameter = "Q" Then
                                    MsgBox("Non Numeric value detected for " & RecordLabels(i))
                                End If
                            Case "Total_Solar_Heat_Source"
                                If SourceParameter = "QS" Then ValueStr = DataArray2(i)
                                If SourceParameter = "Q" And ValueStr = "" Then
                                    ValueStr = DataArray2(i)
                                ElseIf SourceParameter = "Q" And IsNumeric(DataArray2(i)) Then
                                    ValueStr = Trim(Str(CDbl(ValueStr) + CDbl(DataArray2(i))))
                                ElseIf SourceParameter = "Q" Then
                                    MsgBox("Non Numeric value detected for " & RecordLabels(i))
                                End If
                            Case "Total_Internal_Heat_Source"
                                If SourceParameter = "QI" Then ValueStr = DataArray2(i)
                                If SourceParameter = "Q" And ValueStr = "" Then
                                    ValueStr = DataArray2(i)
                                ElseIf SourceParameter = "Q" And IsNumeric(DataArray2(i)) Then
                                    ValueStr = Trim(Str(CDbl(ValueStr) + CDbl(DataArray2(i))))
                                ElseIf SourceParameter = "Q" Then
                                    MsgBox("Non Numeric value detected for " & RecordLabels(i))
                                End If
                            Case "Model_Name_For_Conductors"
                                If IsNumeric(DataArray2(i)) Then
                                    Submodel = Labels(CInt(DataArray2(i)))
                                Else
                                    MsgBox("Non-numeric value detected where enumeration expected for " & Labels(0))
                                End If
                            Case "Model_Name_From_Node"
                                If IsNumeric(DataArray2(i)) Then
                                    FromSubmodel = Labels(CInt(DataArray2(i)))
                                Else
                                    MsgBox("Non-numeric value detected where enumeration expected for " & Labels(0))
                                End If
                            Case "Model_Name_To_Node"
                                If IsNumeric(DataArray2(i)) Then
                                    ToSubmodel = Labels(CInt(DataArray2(i)))
                                Else
                                    MsgBox("Non-numeric value detected where enumeration expected for " & Labels(0))
                                End If
                            Case "From_Node"
                                FromNode = DataArray2(i)
                            Case "To_Node"
                                ToNode = DataArray2(i)
                            Case "Value"
                                ValueStr = DataArray2(i)
                        End Select
                    Next
                    ' Rows are matched by position. The first timestep creates 'Submodel.Node'
                    ' rows, or 'Type(From,To)' rows for conductance, and keeps NoNodes equal to
                    ' Count. Later timesteps append only when the name at Count is the same.
                    If ValueStr <> "" Then
                        If NoTimesteps = 1 And Not (SourceParameter.Substring(0, 1) = "G") Then
                            NodeList(Count) = Submodel & "." & NodeNumber
                            CSVData(Count) = ValueStr
                            Count += 1
                            NoNodes = Count
                        ElseIf NoTimesteps = 1 And SourceParameter.Substring(0, 1) = "G" Then
                            NodeList(Count) = NodeType & "(" & FromNode & "," & ToNode & ")"
                            CSVData(Count) = ValueStr
                            Count += 1
                            NoNodes = Count
                        ElseIf NodeList(Count) = Submodel & "." & NodeNumber And Not (SourceParameter.Substring(0, 1) = "G") Then
                            CSVData(Count) = CSVData(Count) & "," & ValueStr
                            Count += 1
                        Else
                            If NodeList(Count) = NodeType & "(" & FromNode & "," & ToNode & ")" And SourceParameter.Substring(0, 1) = "G" Then
                                CSVData(Count) = CSVData(Count) & "," & ValueStr
                                Count += 1
                            Else
                                Stop
                            End If
                        End If
                    End If
                End If
            ElseIf SourceFormat = "CSV" Or SourceFormat = "Space" Or SourceFormat = "Tab" Then
                ' Space input collapses runs of spaces into single commas and Tab input turns tabs
                ' into commas, so all three variants reach the same comma parser.
                If SourceFormat = "Space" Then
                    While TempString.IndexOf("  ") <> -1
                        TempString = Common.ReplaceString(TempString, "  ", " ")
                    End While
                    TempString = TempString.Replace(" ", ",")
                ElseIf SourceFormat = "Tab" Then
                    TempString = TempString.Replace(vbTab, ",")
                End If
                If TempString.IndexOf(",") <> -1 Then
                    ' The first comma line is the header. The cells after the first become
                    ' TimeSteps ('Node,0,10,20' gives 0, 10, 20 and NoTimesteps 3), and Count is
                    ' set to 1 to mark the header as read. Each later line is a row: its first
                    ' cell is the name, and the rest is stored unchanged in CSVData.
                    Labels = Common.ParseString(TempString, ",", iMax, True)
                    If Count = 0 Then
                        ReDim TimeSteps(iMax - 1)
                        NoTimesteps = iMax - 1
                        For i = 1 To iMax - 1
                            TimeSteps(i - 1) = Labels(i)
                        Next
                        Count = 1
                    ElseIf TempString.IndexOf(",") <> -1 Then
                        NodeList(NoNodes) = TempString.Substring(0, TempString.IndexOf(","))
                        CSVData(NoNodes) = TempString.Substring(TempString.IndexOf(",") + 1)
                        NoNodes += 1
                        Count = NoNodes
                    End If
                End If
            End If

            'STEP 3: Check to make sure that our array is large enough to handle new data
            'If the warning threshold is breached, then redim the arrays by increments of 10000
            'TSS rows are indexed by NoNodes, the others by Count; timesteps grow by 1000
            If Math.Max(Count, NoNodes) + qRaiseSum + 100 > NodeList.GetUpperBound(0) Then
                ' Growth keeps NodeTypeList and CSVData the same length as NodeList. The 100-entry
                ' margin leaves room for the rows a single line can add before the next check.
                ReDim Preserve NodeList(NodeList.GetUpperBound(0) + 10000)
                ReDim Preserve NodeTypeList(NodeList.GetUpperBound(0))
                ReDim Preserve CSVData(NodeList.GetUpperBound(0))
            End If
            If NoTimesteps + 100 > TimeSteps.GetUpperBound(0) Then ReDim Preserve TimeSteps(TimeSteps.GetUpperBound(0) + 1000)

            'STEP 4:  Tracking progress
            If CByte((FilePercent / FileLength) * 100) >= NextReportCheckpoint + FileStatusCount Then
                NextReportCheckpoint = NextReportCheckpoint + FileStatusCount
            End If

        End While

        Dname = "Done reading File"
        If Not IsNothing(LogFile) Then
            LogFile.WriteLine(Dname)
        End If
        If DebugDataset = True Then
            MsgBox(Dname)
        End If

        'Special condition for TSS Output due to ability to run SS/TR
        If SourceFormat = "TSS" Then

            Dname = "Adding Steady State Values for TSS"
            If Not IsNothing(LogFile) Then
                LogFile.WriteLine(Dname)
            End If
            If DebugDataset = True Then
                MsgBox(Dname)
            End If

            ' The TSS time labels were collected as ',t1,t2,...' in TimeSteps(0). Prefixing 'SS'
            ' and splitting gives SS,t1,t2 as TimeSteps, which matches rows whose first value came
            ' from a heat-load line.
            TimeSteps(0) = "SS" & TimeSteps(0)
            Labels = Common.ParseString(TimeSteps(0), ",", iMax, True)
            ReDim TimeSteps(iMax - 1)
            For i = 0 To iMax - 1
                TimeSteps(i) = Labels(i)
            Next
            NoTimesteps = iMax

        ElseIf SourceFormat = "Desktop" Then
            ' With combined data only, a QS, QA or QE request falls back to Q, keeping any flux
            ' quote. Every row name becomes 'TOTAL.' plus the text after its first dot.
            If CombinedDataFound = True Then
                If SourceParameter Like "Q[SAE]*" Then
                    MsgBox("A source parameter of " & SourceParameter & " was requested, but only combined data was found." & vbNewLine & _
                        "Please reoutput Desktop data as separate Solar, Albedo and Planet arrays if needed." & vbNewLine & _
                        "SourceParameter changed to Q" & IIf(SourceParameter.IndexOf("""") <> -1, """", ""))
                    SourceParameter = "Q" & IIf(SourceParameter.IndexOf("""") <> -1, """", "")
                End If
                For i = 0 To NodeList.GetUpperBound(0)
                    If Not (IsNothing(NodeList(i)) Or NodeList(i) = "") Then
                        NodeList(i) = "TOTAL." & NodeList(i).Substring(NodeList(i).IndexOf(".") + 1)
                    Else
                        Exit For
                    End If
                Next
            End If
            ' TimeSteps become SS followed by the time array, one label per comma entry.
            temp = "SS," & TimeArray
            Labels = Common.ParseString(temp, ",", NoTimesteps, True)
            ReDim TimeSteps(NoTimesteps - 1)
            For i = 0 To NoTimesteps - 1
                TimeSteps(i) = Labels(i)
            Next

            If VCD2 <> "" And VCD3 <> "" Then
                Dname = "Adding Steady State Values for Desktop - LoadQ"
                If Not IsNothing(LogFile) Then
                    LogFile.WriteLine(Dname)
                End If
                If DebugDataset = True Then
                    MsgBox(Dname)
                End If

                ' VCD3 mixes submodel names and node numbers. A non-numeric entry sets
                ' DesktopSubmodel, and each number after it becomes 'Submodel.number', packed to
                ' the front of Var1Array; 'PANEL,1,2' gives PANEL.1 and PANEL.2.
                Var1Array = Common.ParseString(VCD3, ",", LoadQCount, True)
                Count = 0
                For i = 0 To LoadQCount - 1
                    If IsNumeric(Var1Array(i)) Then
                        Var1Array(Count) = DesktopSubmodel & "." & Var1Array(i)
                        Count += 1
                    Else
                        DesktopSubmodel = Var1Array(i)
                    End If
                Next
                ReDim Preserve Var1Array(Count - 1)
                ScaleArray = Common.ParseString(VCD1, ",", LoadQCount, True)
                HeatArray = Common.ParseString(VCD2, ",", LoadQCount, True)
                ZeroCount = 0
                ' Nodes with zero average heating are dropped, and later rows shift down by the
                ' number of zeros seen. The steady value is heat times the scale factor when the
                ' scale list matches the heat list in length, otherwise the raw heat. It is placed
                ' in front of the row's transient values.
                For i = 0 To LoadQCount - 1
                    If CSng(HeatArray(i)) = 0 Then
                        ZeroCount += 1
                    Else
                        NodeList(i - ZeroCount) = Var1Array(i)
                        If LoadQCount - 1 = ScaleArray.GetUpperBound(0) Then
                            CSVData(i - ZeroCount) = (CDbl(HeatArray(i)) * CDbl(ScaleArray(i))).ToString.Trim & "," & CSVData(i - ZeroCount)
                        Else
                            CSVData(i - ZeroCount) = HeatArray(i) & "," & CSVData(i - ZeroCount)
                        End If
                    End If
                Next
                NoNodes = LoadQCount - ZeroCount

            Else
                Dname = "Adding Steady State Values for Desktop - DA11MC"
                If Not IsNothing(LogFile) Then
                    LogFile.WriteLine(Dname)
                End If
                If DebugDataset = True Then
                    MsgBox(Dname)
                End If

                'LOAD information stored in a heatload file
                [in].Close()
                ' Otherwise, steady loads come from a .hrl file next to SourceFile with the same
                ' base name. The main reader is closed and reopened on that file.
                SaveDesktopParameter = fso.GetParentFolderName(SourceFile) & "\" & fso.GetBaseName(SourceFile) & ".hrl"
                If fso.FileExists(SaveDesktopParameter) = False Then
                    MsgBox("Dataset File " & SaveDesktopParameter & " not found for " & SheetName)
                    Exit Sub
                End If

                Dname = "Opening TextStream"
                If DebugDataset = True Then
                    MsgBox(Dname)
                End If
                FileLength = CSng(fso.GetFile(SaveDesktopParameter).Size)

                'Open the StreamReader
                [in] = New System.IO.StreamReader(SaveDesktopParameter)

                FilePercent = 0.0F
                NextReportCheckpoint = 5

                Dname = "TextStream Opened"
                If DebugDataset = True Then
                    MsgBox(Dname)
                End If

                LoadQ = ""
                Count = 0
                DesktopIndex = 0
                ' LoadQ is a one-line lookahead: each pass processes the statement read on the
                ' previous pass. Continuation lines (starting with M or a space, with a character
                ' other than blank or 0 in column 6) are appended from column 7. The loop ends
                ' when the statement is Nothing, after the last line.
                While 1 = 1
                    TempString = LoadQ

                    If IsNothing(TempString) Then Exit While

                    LoadQ = [in].ReadLine
                    If Not IsNothing(LoadQ) Then
                        'Appending continuation lines
                        Do While LoadQ.Length > 6 AndAlso ((LoadQ.Substring(0, 1).ToUpper = "M" Or LoadQ.Substring(0, 1).ToUpper = " ") And (LoadQ.Substring(5, 1) <> " " And LoadQ.Substring(5, 1) <> "0"))
                            TempString = TempString & LoadQ.Substring(6)
                            LoadQ = [in].ReadLine
                        Loop
                    End If
                    If IsNothing(TempString) Then Exit While
                    If TempString.Length > 1 Then
                        ' The first character, the column marker, is dropped before matching.
                        TempString = TempString.Substring(1).Trim

                        If TempString = "" Then
                        ElseIf TempString = "IF(NSOL .GT. 1) THEN" Then
                            HrlMCFound = True
                            DesktopIndex = 0
                            Count = 0
                            VCDArray = New String(0) {}
                            VCD1Array = New String(0) {}
                            DesktopLabels = New String(0) {}
                        ElseIf TempString = "ELSE" Then
                            HrlMCFound = False
                            DesktopIndex = 0
                            Count = 0
                        ElseIf TempString = "ENDIF" Then
                            ReDim Preserve NodeList(Count - 1)
                            ReDim Preserve CSVData(Count - 1)
                            NoNodes = Count
                        ElseIf TempString.Substring(0).Trim Like "CALL DA11MC*" And HrlMCFound = True Then
                            ' For CALL DA11MC, the fifth argument is a multiplier, forced to 1 for
                            ' heat flux. Row DesktopIndex is rescaled, with components other than
                            ' the requested one zeroed for QS, QA or QE. The result goes into the
                            ' first free slot among VCDArray, VCD1Array and DesktopLabels, so up
                            ' to three arrays are held per node.
                            Labels = Common.ParseString(TempString, ",", LoadQCount, True)
                            If Not IsNumeric(Labels(4)) Then
                                MsgBox("Illegal format found in CALL DA11MC..." & Labels(4))
                            Else
                                Multiplier = CDbl(Labels(4))
                                If SourceParameter.IndexOf("""") <> -1 Then Multiplier = 1.0
                                Labels = Common.ParseString(CSVData(DesktopIndex), ",", LoadQCount, True)
                                CSVData(DesktopIndex) = ""
                                For i = 0 To LoadQCount - 1
                                    If SourceParameter <> "Q" And SourceParameter <> "Q""" Then
                                        If SourceParameter Like "QS*" Then
                                            If NodeList(DesktopIndex) Like "SOLAR*" = False Then
                                                Labels(i) = "0.0"
                                            End If
                                        ElseIf SourceParameter Like "QA*" Then
                                            If NodeList(DesktopIndex) Like "ALBEDO*" = False Then
                                                Labels(i) = "0.0"
                                            End If
                                        ElseIf SourceParameter Like "QE*" Then
                                            If NodeList(DesktopIndex) Like "EARTH*" = False Then
                                                Labels(i) = "0.0"
                                            End If
                                        End If
                                    End If
                                    CSVData(DesktopIndex) = CSVData(DesktopIndex) & "," & (Multiplier * CDbl(Labels(i))).ToString
                                Next
                                CSVData(DesktopIndex) = CSVData(DesktopIndex).Substring(1)
                                If VCDArray(0) = "" Then
                                    VCDArray = Common.ParseString(CSVData(DesktopIndex), ",", LoadQCount, True)
                                ElseIf VCD1Array(0) = "" Then
                                    VCD1Array = Common.ParseString(CSVData(DesktopIndex), ",", LoadQCount, True)
                                ElseIf DesktopLabels(0) = "" Then
                                    DesktopLabels = Common.ParseString(CSVData(DesktopIndex), ",", LoadQCount, True)
                                End If
                            End If
                            DesktopIndex += 1
                        ElseIf TempString.IndexOf("=") <> -1 And HrlMCFound = True Then
                            ' An assignment line closes the node. The held arrays are added
                            ' element by element into VCDArray when their lengths match, written
                            ' as CSVData(Count), and the slots are cleared for the next node.
                            NodeName = TempString.Substring(1, TempString.IndexOf("=") - 1).Trim
                            If VCDArray.GetUpperBound(0) = 0 Then
                                MsgBox("No entries detected for transient...")
                            End If
                            If VCD1Array.GetUpperBound(0) <> 0 Then
                                If VCD1Array.GetUpperBound(0) = VCDArray.GetUpperBound(0) Then
                                    For i = 0 To VCDArray.GetUpperBound(0)
                                        If IsNumeric(VCDArray(i)) = False Then MsgBox("Non-numeric value detected..." & VCDArray(i))
                                        If IsNumeric(VCD1Array(i)) = False Then MsgBox("Non-numeric value detected..." & VCD1Array(i))
                                        VCDArray(i) = CStr(CDbl(VCDArray(i)) + CDbl(VCD1Array(i)))
                                    Next
                                Else
                                    MsgBox("Inconsistent array dimensions detected")
                                End If
                                If DesktopLabels.GetUpperBound(0) <> 0 Then
                                    If DesktopLabels.GetUpperBound(0) = VCDArray.GetUpperBound(0) Then
                                        For i = 0 To VCDArray.GetUpperBound(0)
                                            If IsNumeric(VCDArray(i)) = False Then MsgBox("Non-numeric value detected..." & VCDArray(i))
                                            If IsNumeric(DesktopLabels(i)) = False Then MsgBox("Non-numeric value detected..." & DesktopLabels(i))
                                            VCDArray(i) = CStr(CDbl(VCDArray(i)) + CDbl(DesktopLabels(i)))
                                        Next
                                    Else
                                        MsgBox("Inconsistent array dimensions detected")
                                    End If
                                End If
                            End If
                            CSVData(Count) = ""
                            For i = 0 To VCDArray.GetUpperBound(0)
                                CSVData(Count) = CSVData(Count) & IIf(CSVData(Count) = "", "", ",") & VCDArray(i).ToString
                            Next
                            Count += 1
                            VCDArray = New String(0) {}
                            VCD1Array = New String(0) {}
                            DesktopLabels = New String(0) {}
                        ElseIf TempString.IndexOf("=") <> -1 And TempString.IndexOf(".Q") <> -1 And HrlMCFound = False Then
                            SolarQ = 0.0#
                            AlbedoQ = 0.0#
                            PlanetQ = 0.0#
                            ' A steady statement's name turns '.Q' into '.', so 'PANEL.Q12'
                            ' becomes 'PANEL.12'. '=', '*' and ' +' become commas and brackets are
                            ' removed. Each number before STEST, ATEST or PTEST, times Multiplier,
                            ' is added to the solar, albedo or planetshine total. Multiplier is
                            ' the last token when the token count is odd and no flux is requested.
                            ' With exactly three tokens, the third is the solar value itself.
                            NodeName = TempString.Substring(0, TempString.IndexOf("=") - 1).Trim.Replace(".Q", ".")
                            TempString = TempString.Replace("=", ",").Replace("*", ",").Replace(" +", ",").Replace("(", "").Replace(")", "")
                            Labels = Common.ParseString(TempString, ",", LoadQCount, True)
                            If LoadQCount Mod 2 = 1 And SourceParameter.IndexOf("""") = -1 Then
                                Multiplier = CDbl(Labels(LoadQCount - 1))
                            Else
                                Multiplier = 1.0#
                            End If
                            If LoadQCount = 3 Then SolarQ = CDbl(Labels(2))
                            For i = 3 To LoadQCount - 1
                                If Labels(i) = "STEST" Then SolarQ += Multiplier * CDbl(Labels(i - 1))
                                If Labels(i) = "ATEST" Then AlbedoQ += Multiplier * CDbl(Labels(i - 1))
                                If Labels(i) = "PTEST" Then PlanetQ += Multiplier * CDbl(Labels(i - 1))
                            Next

                            ' The selected total is placed in front of row Count's transient
                            ' values as its SS value.
                            If SourceParameter = "Q" Or SourceParameter = "Q""" Then
                                CSVData(Count) = (SolarQ + AlbedoQ + PlanetQ).ToString & "," & CSVData(Count)
                            ElseIf SourceParameter = "QS" Or SourceParameter = "QS""" Then
                                CSVData(Count) = SolarQ.ToString & "," & CSVData(Count)
                            ElseIf SourceParameter = "QA" Or SourceParameter = "QA""" Then
                                CSVData(Count) = AlbedoQ.ToString & "," & CSVData(Count)
                            ElseIf SourceParameter = "QE" Or SourceParameter = "QE""" Then
                                CSVData(Count) = PlanetQ.ToString & "," & CSVData(Count)
                            End If
                            NodeList(Count) = NodeName
                            Count += 1
                        Else
                        End If
                    End If

                End While
                [in].Close()
            End If
        End If

        ' A single-timestep file never reaches the point where NoNodes is captured, so it is taken
        ' from Count here. For ESATBL or Q output the rows still open in qRaiseSum are added. An
        ' unlabelled single timestep is called SS.
        If NoTimesteps = 1 Then
            NoNodes = Count
            If SourceFormat = "ESATBL" Or SearchChar = "Q[RAISE]" Then
                NoNodes = Count + qRaiseSum
            End If
            If TimeSteps(0) = "" Then
                TimeSteps(0) = "SS"
            End If
        End If

        If SourceFormat = "ESABLK" And SourceParameter Like "G*" Then
            Dname = "Replacing ESATAN Z references with actual Submodel paths"
            If Not IsNothing(LogFile) Then
                LogFile.WriteLine(Dname)
            End If
            If DebugDataset = True Then
                MsgBox(Dname)
            End If

            'Check for Z designated nodes.  They should be replaced with the full name.
            For i = 0 To NoNodes - 1
                ' ESATAN block conductor names keep their index text. Commas become ';' so a name
                ' does not split CSV cells. Each 'Zn:' prefix that matches a stored key is
                ' removed. An unknown code is reported, and that name's remaining prefixes are
                ' left as they are.
                NodeList(i) = NodeList(i).Replace(",", ";")
                Do While NodeList(i).IndexOf("Z") <> -1
                    ZRef = NodeList(i).Substring(NodeList(i).IndexOf("Z"))
                    ZRef = ZRef.Substring(0, ZRef.IndexOf(":"))
                    For j = 0 To KeyCount
                        If ZRef = Key(j) Then
                            NodeList(i) = Common.ReplaceString(NodeList(i), ZRef & ":", "")
                            Exit For
                        End If
                    Next
                    If j > KeyCount Then
                        MsgBox(ZRef & " not found in Esatan Submodel Key Codes!")
                        Exit Do
                    End If
                Loop
            Next
        End If

        'Finalizing Arrays
        [in].Close()

        [in] = Nothing
        fso = Nothing

        Dname = "Redimensioning the Data Arrays"
        If Not IsNothing(LogFile) Then
            LogFile.WriteLine(Dname)
        End If
        If DebugDataset = True Then
            MsgBox(Dname)
        End If

        ' The arrays are cut to the real counts. A count of 0 gives ReDim Preserve to -1, which
        ' leaves an empty array.
        If RequestedData = ValidData.AllData Then ReDim Preserve CSVData(NoNodes - 1)
        If RequestedData <> ValidData.TimestepsOnly Then
            ReDim Preserve NodeList(NoNodes - 1)
            ReDim Preserve NodeTypeList(NoNodes - 1)
        End If
        If RequestedData <> ValidData.NodesOnly Then
            ReDim Preserve TimeSteps(NoTimesteps - 1)
        End If

        ' The cycle search is skipped when SearchChar is L. It also keeps indexes already set:
        ' SSIndex, or both LastCycleStart and LastCycleEnd, because And binds tighter than Or.
        If SearchChar <> "L" Then
            Dname = "Defining Last Cycle and Output TImesteps"
            If Not IsNothing(LogFile) Then
                LogFile.WriteLine(Dname)
            End If
            If DebugDataset = True Then
                MsgBox(Dname)
            End If

            If SSIndex <> -1 Or LastCycleStart <> -1 And LastCycleEnd <> -1 Then
            Else
                SSIndex = -1
                SSIndexFiltered = -1
                LastCycleStart = -1
                LastCycleStartFiltered = -1
                LastCycleEnd = -1
                LastCycleEndFiltered = -1
                'Populating the output enabled timesteps
                If RequestedData <> ValidData.TimestepsOnly Then
                    ' Every timestep is enabled for output before the search.
                    ReDim OutputTimeStepsBool(NoTimesteps - 1)
                    ReDim OutputTimeSteps(NoTimesteps - 1)
                    For i = NoTimesteps - 1 To 0 Step -1
                        OutputTimeStepsBool(i) = True
                        OutputTimeSteps(i) = TimeSteps(i)
                    Next
                    NoOutputTimeSteps = NoTimesteps

                    'Finding the last cycle
                    For i = NoTimesteps - 1 To 0 Step -1
                        If LastCycleEnd = -1 Then
                            If IsNumeric(TimeSteps(i)) Then
                                LastCycleEnd = i
                                LastCycleEndFiltered = i
                            Else
                                LastCycleEnd = -1 'Setting it back to default in case we have SS #s in a transient solution
                                LastCycleStart = -1
                                LastCycleEndFiltered = -1
                                LastCycleStartFiltered = -1
                                SSIndex = i
                                SSIndexFiltered = i
                                Exit For
                            End If
                        ElseIf LastCycleStart = -1 AndAlso IsNumeric(TimeSteps(i)) Then
                            If i > 0 AndAlso IsNumeric(TimeSteps(i - 1)) Then
                                If CSng(TimeSteps(i)) < CSng(TimeSteps(i - 1)) Then
                                    LastCycleStart = i
                                    LastCycleStartFiltered = i
                                End If
                            ElseIf i = 0 And IsNumeric(TimeSteps(i)) Then
                                LastCycleStart = i
                                LastCycleStartFiltered = i
                                SSIndex = -1
                                SSIndexFiltered = -1
                            End If
                        ElseIf TimeSteps(i).ToUpper = "SS" Then
                            ' With no restart found, the cycle starts right after the SS entry, so
                            ' SS,0,10,20 gives start 1. LastCycleStartFiltered is set to the first
                            ' output-enabled timestep after SS.
                            If LastCycleStart = -1 And LastCycleEnd <> -1 Then LastCycleStart = i + 1
                            For j = i + 1 To OutputTimeSteps.GetUpperBound(0)
                                If OutputTimeStepsBool(j) = True Then
                                    LastCycleStartFiltered = j
                                    Exit For
                                End If
                            Next

                            'To capture files that have SS case designations in transient solutions
                            SSIndex = i
                            SSIndexFiltered = i
                            Exit For
                        End If
                    Next
                End If

            End If
        End If

        'Closing the original Source file
        If Not IsNothing([in]) Then
            [in].Close()
        End If

        ' Collected non-convergence warnings set ErrorEncountered. The message and log entry
        ' appear only when a log file is open.
        If ErrStatus <> "" Then
            ErrorEncountered = True
            If Not IsNothing(LogFile) Then
                MsgBox("Warnings encountered during processing.  Please check log file")
                LogFile.WriteLine("Warnings encountered during processing:" & ErrStatus)
            End If
        End If

        Exit Sub

' The error handler reports the stage, the last input line and the error text, and logs the same
' when a log is open. It then closes the reader and sets ErrorEncountered. The arrays are left
' partly filled and untrimmed.
ErrVector:
        MsgBox("Error occurred in GetCSVData method on DataSet " & SheetName & vbNewLine & "Last known checkpoint was " & Dname _
            & vbNewLine & "Last InputStr was " & vbNewLine & TempString & vbNewLine & Err.Description _
            & vbNewLine & "at line number " & Err.Erl)
        If Not IsNothing(LogFile) Then
            LogFile.WriteLine("Error occurred in GetCSVData method on DataSet " & SheetName & vbNewLine & "Last known checkpoint was " & Dname _
                & vbNewLine & "Last InputStr was " & vbNewLine & TempString & vbNewLine & Err.Description _
                & vbNewLine & "at line number " & Err.Erl)
        End If
        If Not IsNothing([in]) Then [in].Close()
        ErrorEncountered = True
        Exit Sub
        Resume
    End Sub
#End Region

#Region " WriteDataToCSVFile "

    ''' <summary>
    ''' Writes the loaded grid as CSV text. By default each row is a node with one column per
    ''' enabled timestep; with TransposeOutput, each row is a timestep with one column per node.
    ''' Values come from Data, or from MatrixData while Data is the 1x1 default. When units differ,
    ''' cells become spreadsheet formulas that apply ConversionArray factors. Filename is ByRef, so
    ''' a default path chosen here is passed back.
    ''' </summary>
    Public Sub WriteDataToCSVFile(Optional ByRef Filename As String = "", Optional ByRef UseMatrixData As Boolean = False, Optional ByRef TruncateTimesteps As Boolean = True)

        Dim ReferencedNodes As Common.NodeRange
        Dim fso As New Scripting.FileSystemObject

        Dim FirstLine As String
        Dim i As Integer
        Dim j As Integer

        'Stream writer for outputting the data to CSV
        Dim SDFile As System.IO.StreamWriter

        Dim DataLine As String

        Dim SheetNo As Byte

        Dim Dname As String = "Defining file to write data"
        If DebugDataset = True Then
            MsgBox(Dname)
        End If
        ' An empty Filename falls back to SheetName plus '.CSV' in the source file's folder.
        If Filename = "" Then
            MsgBox("Filename " & Filename & " not specified...defaulting to directory for source file.")
            Filename = fso.GetParentFolderName(SourceFile) & "\" & SheetName & ".CSV"
        End If

        Dname = "Calling GetCSVData"
        If DebugDataset = True Then
            MsgBox(Dname)
        End If
        ' Loading is only triggered from here when CSVData is Nothing.
        If IsNothing(CSVData) And Not UseMatrixData Then GetCSVData()

        If IsNothing(CSVData) And Not UseMatrixData Then
            MsgBox("No data found to output")
            Exit Sub
        End If

        If IsNothing(MatrixData) And UseMatrixData Then
            MsgBox("No data found to output")
            Exit Sub
        End If

        Dname = "Storing Data Filtering Criteria"
        If DebugDataset = True Then
            MsgBox(Dname)
        End If
        ' The filter ranges are stored once here and checked against each NodeList name as rows or
        ' columns are written.
        ReferencedNodes = New Common.NodeRange
        'Checking for data in the FilterCriteria string
        If FilterOutput Then
            If FilterCriteria.Trim = "" Then
                MsgBox("No Filter Criteria specified for filtered output.  Resetting FilterOutput to False")
                FilterOutput = False
            Else
                ReferencedNodes.StoreRange(FilterCriteria)
            End If
        End If

        Dname = "Opening TextStream"
        If DebugDataset = True Then
            MsgBox(Dname)
        End If
        ' If the file cannot be created, for example because it is open elsewhere, the write ends
        ' with a message.
        Try
            SDFile = New System.IO.StreamWriter(Filename)
        Catch ex As Exception
            MsgBox("Filename " & Filename & " could not be accessed.  Please make sure it is not in use")
            Exit Sub
        End Try

        Dname = "TextStream Opened"
        If DebugDataset = True Then
            MsgBox(Dname)
        End If

        If TransposeOutput = True Then
            Dname = "Output is to be transposed"
            If DebugDataset = True Then
                MsgBox(Dname)
            End If
            ' In transposed output, node columns run from index 0 to MaxCol, so at most 256 nodes
            ' are considered, or all of them when there are fewer. Timestep rows stop at MaxColP,
            ' which starts at 65532 and loses one per enabled statistic; with the five default
            ' flags it is 65527.
            Dim MaxCol As Integer = 255
            Dim MaxColP As Integer = 65532
            If IncludeMin Then MaxColP -= 1
            If IncludeAvg Then MaxColP -= 1
            If IncludeMax Then MaxColP -= 1
            If IncludeTimeMin Then MaxColP -= 1
            If IncludeTimeMax Then MaxColP -= 1
            If IncludeDelta Then MaxColP -= 1

            ' The header cell reads Cond# for conductance output (SourceParameter starting with G)
            ' and Node# otherwise.
            If SourceParameter.Substring(0, 1) <> "G" Then
                FirstLine = "Node#"
            Else
                FirstLine = "Cond#"
            End If
            NoOutputNodes = 0
            For i = 0 To IIf(NoNodes > MaxCol, MaxCol, NoNodes - 1)
                If Not FilterOutput OrElse (FilterOutput And ReferencedNodes.CheckRange(NodeList(i))) Then
                    FirstLine = FirstLine & "," & NodeList(i)
                    NoOutputNodes += 1
                End If
            Next
            SDFile.WriteLine(FirstLine)
            Dname = "Outputting Data"
            If DebugDataset = True Then
                MsgBox(Dname)
            End If
            NoOutputTimeSteps = 0
            For i = 0 To NoTimesteps - 1
                If OutputTimeStepsBool(i) = True Then
                    ' Time labels are written unchanged when no time conversion is set or when the
                    ' label is not numeric, such as SS. Otherwise they become a formula, e.g. '=10
                    ' * 60' for time 10 with a factor of 60.
                    If ConvertTimeFrom = ConvertTimeTo Or IsNumeric(TimeSteps(i)) = False Then
                        DataLine = TimeSteps(i)
                    Else
                        DataLine = "=" & TimeSteps(i) & " * " & ConversionArray(0, ConvertTimeFrom, ConvertTimeTo, 0)
                    End If
                    For j = 0 To IIf(NoNodes > MaxCol, MaxCol, NoNodes - 1)
                        If Not FilterOutput OrElse (FilterOutput And ReferencedNodes.CheckRange(NodeList(j))) Then
                            ' When either unit pair differs and the cell is not empty, the cell
                            ' becomes a formula. For T it is '=value * mult + offset' from set 1,
                            ' e.g. '=100 * 0.5 + 10'. Q uses set 2. G uses set 4 with Param1 on L
                            ' rows and set 3 with Param2 on R rows. Any other parameter gets a
                            ' bare '=value'.
                            If (ConvertParam1From <> ConvertParam1To Or ConvertParam2From <> ConvertParam2To) And _
                                    ((Data.Length <> 1 AndAlso Data(j, i).ToString <> "") OrElse (Data.Length = 1 AndAlso MatrixData(j, i) <> "")) Then
                                If Data.Length <> 1 Then
                                    DataLine = DataLine & ",=" & Data(j, i).ToString
                                Else
                                    DataLine = DataLine & ",=" & MatrixData(j, i)
                                End If
                                If SourceParameter = "T" Then
                                    DataLine = DataLine & " * " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 0)
                                    DataLine = DataLine & " + " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 1)
                                ElseIf SourceParameter = "Q" Then
                                    DataLine = DataLine & " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                ElseIf SourceParameter = "G" Then
                                    If NodeTypeList(j) = "L" Then
                                        DataLine = DataLine & " * " & ConversionArray(4, ConvertParam1From, ConvertParam1To, 0)
                                    ElseIf NodeTypeList(j) = "R" Then
                                        DataLine = DataLine & " * " & ConversionArray(3, ConvertParam2From, ConvertParam2To, 0)
                                    End If
                                End If
                            ElseIf Data.Length = 1 Then
                                DataLine = DataLine & "," & MatrixData(j, i).ToString
                            Else
                                DataLine = DataLine & "," & Data(j, i).ToString
                            End If
                        End If
                    Next
                    NoOutputTimeSteps += 1
                    ' The row that reaches MaxColP is not written, and the loop ends there.
                    If NoOutputTimeSteps = MaxColP Then
                        Exit For
                    Else
                        SDFile.WriteLine(DataLine)
                    End If
                End If
            Next
        Else
            Dname = "Output is not transposed"
            If DebugDataset = True Then
                MsgBox(Dname)
            End If

            ' In normal output, rows are nodes and columns are enabled timesteps. MaxRow is a
            ' column budget of 252 less one per enabled statistic, which is 247 with the defaults.
            Dim MaxRow As Integer = 252
            Dim QuarterMillion As Integer = 65534
            If IncludeMin Then MaxRow -= 1
            If IncludeAvg Then MaxRow -= 1
            If IncludeMax Then MaxRow -= 1
            If IncludeTimeMin Then MaxRow -= 1
            If IncludeTimeMax Then MaxRow -= 1
            If IncludeDelta Then MaxRow -= 1
            SheetNo = 1
            If SourceParameter.Substring(0, 1) <> "G" Then
                FirstLine = "Node#"
            Else
                FirstLine = "Cond#"
            End If
            NoOutputTimeSteps = 0
            For i = 0 To NoTimesteps - 1
                If OutputTimeStepsBool(i) = True Then
                    ' When the budget is reached, the remaining timesteps are switched off in
                    ' OutputTimeStepsBool after a warning. Filtered cycle indexes beyond MaxRow
                    ' are pulled back to MaxRow - 1.
                    If NoOutputTimeSteps = MaxRow Then
                        MsgBox("More Timesteps were found (" & CStr(NoTimesteps) & ") than can be output (" & CStr(MaxRow) & ") for " & SheetName & vbNewLine & _
                               "The data will be truncated in the ouptut" & vbNewLine & vbNewLine & _
                               "Solution Options:" & vbNewLine & _
                               "  1. Transpose the output" & vbNewLine & _
                               "  2. Only output selected Timesteps" & vbNewLine & _
                               "  3. Do not output Min, Avg, Max, etc if only a few more columns are needed")
                        If LastCycleStartFiltered > MaxRow Then LastCycleStartFiltered = MaxRow - 1
                        If LastCycleEndFiltered > MaxRow Then LastCycleEndFiltered = MaxRow - 1
                        If SSIndexFiltered > MaxRow Then SSIndexFiltered = MaxRow - 1
                        For j = i To NoTimesteps - 1
                            OutputTimeStepsBool(j) = False
                        Next
                        Exit For
                    ElseIf ConvertTimeFrom = ConvertTimeTo Or IsNumeric(TimeSteps(i)) = False Then
                        ' The header line lists each enabled timestep, as a conversion formula
                        ' when needed, and is written once before any node row.
                        FirstLine = FirstLine & "," & TimeSteps(i)
                    Else
                        FirstLine = FirstLine & ",=" & TimeSteps(i) & " * " & ConversionArray(0, ConvertTimeFrom, ConvertTimeTo, 0)
                    End If
                    NoOutputTimeSteps += 1
                End If
            Next

            SDFile.WriteLine(FirstLine)
            Dname = "Outputting Data"
            If DebugDataset = True Then
                MsgBox(Dname)
            End If
            NoOutputNodes = 0
            For i = 0 To NoNodes - 1
                If Not FilterOutput OrElse (FilterOutput AndAlso ReferencedNodes.CheckRange(NodeList(i))) Then
                    NoOutputNodes += 1
                    DataLine = NodeList(i)
                    NoOutputTimeSteps = 0
                    For j = 0 To NoTimesteps - 1
                        If OutputTimeStepsBool(j) = True Then
                            ' The formula scheme is the same as in the transposed branch, with two
                            ' additions. Heat flux (Q followed by a quote) is multiplied by the
                            ' heat-rate factor and divided by the set 3 factor. Capacitance uses
                            ' set 6.
                            If (ConvertParam1From <> ConvertParam1To Or ConvertParam2From <> ConvertParam2To) And _
                                    ((Data.Length > 1 AndAlso Data(i, j).ToString <> "") OrElse (Data.Length = 1 AndAlso MatrixData(i, j) <> "")) Then
                                If Data.Length <> 1 Then
                                    DataLine = DataLine & ",=" & Data(i, j).ToString
                                Else
                                    DataLine = DataLine & ",=" & MatrixData(i, j)
                                End If
                                If SourceParameter = "T" Then
                                    DataLine = DataLine & " * " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 0)
                                    DataLine = DataLine & " + " & ConversionArray(1, ConvertParam1From, ConvertParam1To, 1)
                                ElseIf SourceParameter = "Q" Then
                                    DataLine = DataLine & " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                ElseIf SourceParameter = "Q""" Then
                                    DataLine = DataLine & " * " & ConversionArray(2, ConvertParam1From, ConvertParam1To, 0)
                                    DataLine = DataLine & " / " & ConversionArray(3, ConvertParam1From, ConvertParam1To, 0)
                                ElseIf SourceParameter = "G" Then
                                    If NodeTypeList(i) = "L" Then
                                        DataLine = DataLine & " * " & ConversionArray(4, ConvertParam1From, ConvertParam1To, 0)
                                    ElseIf NodeTypeList(i) = "R" Then
                                        DataLine = DataLine & " * " & ConversionArray(3, ConvertParam2From, ConvertParam2To, 0)
                                    End If
                                ElseIf SourceParameter = "C" Then
                                    DataLine = DataLine & " * " & ConversionArray(6, ConvertParam1From, ConvertParam1To, 0)
                                End If
                            ElseIf Data.Length = 1 Then
                                DataLine = DataLine & "," & MatrixData(i, j)
                            Else
                                DataLine = DataLine & "," & Data(i, j).ToString
                            End If
                            NoOutputTimeSteps += 1
                            ' Each node row stops after MaxRow enabled timesteps, matching the
                            ' header.
                            If NoOutputTimeSteps = MaxRow Then Exit For
                        End If
                    Next
                    SDFile.WriteLine(DataLine)
                    ' After every 65534 node rows, the file is closed and output continues in a
                    ' numbered sibling file, e.g. Out.CSV, then Out2.CSV and Out3.CSV. Each new
                    ' file starts with the same header line.
                    If (NoOutputNodes) Mod 65534 = 0 Then
                        Dname = "Splitting data over multiple sheets"
                        If DebugDataset = True Then
                            MsgBox(Dname)
                        End If

                        SDFile.Close()
                        SDFile = Nothing
                        SheetNo += 1
                        Try
                            SDFile = New System.IO.StreamWriter(fso.GetParentFolderName(Filename) & "\" & fso.GetBaseName(Filename) & CStr(SheetNo) & "." & fso.GetExtensionName(Filename))
                            SDFile.WriteLine(FirstLine)
                        Catch ex As Exception
                            MsgBox("Filename " & fso.GetParentFolderName(Filename) & "\" & fso.GetBaseName(Filename) & CStr(SheetNo) & "." & fso.GetExtensionName(Filename) & " could not be accessed.  Please make sure it is not in use")
                            Exit Sub
                        End Try
                    End If
                End If
            Next
        End If

        ' Closes the last open file. SDFile is Nothing only if the write ended during a file
        ' switch.
        If Not IsNothing(SDFile) Then
            SDFile.Close()
        End If

    End Sub

#End Region

#Region " Variables "

    ''' <summary>
    ''' These values say what a load should produce. GetCSVData compares RequestedData against them
    ''' to stop after the node list (NodesOnly) or to skip value parsing (TimestepsOnly).
    ''' </summary>
    Enum ValidData
        NodesOnly = 1
        TimestepsOnly = 2
        NodesAndTimestepsOnly = 3
        AllData = 4
    End Enum

#End Region

End Class

Module Common
    Public Structure ini_info
        Dim GeoMainDir As String, GeoSubDir As String, OptMainDir As String, _
            OptSubDir As String, ExcelDir As String, WordPadDir As String, _
            RadkDir As String, HRDir As String, TempInpDir As String, _
            TempInpFile1 As String, _
            TempInpFile2 As String, TempInpFile3 As String, _
            TempInpFile4 As String, TempInpFile5 As String, _
            TempInpFile6 As String, _
            TempInpFile7 As String, TempInpFile8 As String, _
            TempInpFile9 As String, TempOutDir As String, CSVDir As String, _
            BLFileLoc As String, IrDir As String, UvDir As String, _
            BLDir As String, GeoInfoFileLoc As String, _
            MODPRFileLoc As String, RadkFuncFileLoc As String, _
            ReadOutputFileLoc As String, initprompt As Boolean, _
            desiredmode As String, SessionFileLoc As String, _
            LicenseAgreed As Boolean, IncludeSINDA85 As Boolean, _
            IncludeSINDAG As Boolean, IncludeESATAN As Boolean, _
            IncludeTMG As Boolean, IncludeTSS As Boolean, _
            IncludeTAK2000 As Boolean, IncludeMisc As Boolean, _
            SheetsEqFiles As Boolean, ShowFullPath As Boolean, _
            RemoveAfterGroup As Boolean, RemoveAfterTable As Boolean, _
            RemoveAfterPlot As Boolean, DoNotOutputGroups As Boolean, _
            PromoteSubGroupOnDelete As Boolean, RenOpticsFileLoc As String, _
            ReplAssyFileLoc As String, _
            BatDir As String, TSSConvFileLoc As String, _
            TSSFuncFileLoc As String
    End Structure
    Public thermal_model_no_conds As Integer
    Public text_editor_loc As Object, file_loc As Object
    Public cur_ini As ini_info, thermal_ini_loc As String
    Public timed_ok As Boolean
    Public msgbox_duration As Integer

    ' This is an enum of the methods available in the CompareValues function.
    ' LongThenString indicates that numeric values are compared as integers,
    '   otherwise a string comparison is made.
    ' StringLength indicates that a length comparison is made.  For example:
    '   shortstring<longstring returns TRUE.
    ' CommaSeparatedHeirarchy is used to check comma separated numbers, such
    '   as subscripts.  The first index is checked before the second index is
    '   ever examined.  For example "4,2"<"7,1" returns TRUE since 4 is less
    '   than 7.
    Enum CompareOptions
        LongThenString = 0
        StringLength = 1
        CommaSeparatedHeirarchy = 2
    End Enum


    ' This class handles the interpretation and storage of node ranges.
    ' A given class is associated with exactly one node range, however
    ' each node range could have many submodels and many node ranges could
    ' apply to each submodel.  Only the node ranges associated with a
    ' given submodel can determine whether the submodel is within the
    ' range or not.
    ' UseSubmodels - If true then the nodes belong to a submodel, and
    '   the submodel name must be checked against the submodel name.
    ' RangeText - The original text which generated the entries in Nodes()
    ' nodes() - An array of the nodes which apply to the given node range
    '   each submodel index in the submodels array will alligne with each
    '   node index in the nodes array.
    ' submodels() - An array of the submodels who's nodes apply to the given
    '   node range text.  See nodes array above.
    ' StoreRange - Takes a textual node range and puts the pertinent information
    '   in the nodes and submodels arrays
    ' CheckRange - Checks a submodel's name and node to see if the node is in
    '   the range represented by the noderange text.
    ' TextRange - Returns the node range in its original text representation.
    Public Class NodeRange
        Public UseSubmodels As Boolean = True
        Private RangeText As String
        Private Nodes() As String
        Private Submodels() As String

        Public ReadOnly Property TextRange() As String
            Get
                TextRange = Me.RangeText
            End Get
        End Property

        Public Sub StoreRange(ByVal Range As String)
            Dim ParsedRange() As String
            Dim NoNodeRange As Integer
            Dim i As Integer
            Dim Node As String
            Dim EndNodeNo As Byte, j As Integer

            RangeText = Range

            ' If the range is empty store a wildcard in submodels and nodes
            If Range.Trim = "" Then
                ReDim Me.Submodels(0)
                Me.Submodels(0) = "*"
                ReDim Me.Nodes(0)
                Me.Nodes(0) = "*"
                Exit Sub
            End If
            ' Get the node ranges indicated in the node range (range may consist
            ' of a single node)
            ParsedRange = ParseString(Range, ",", NoNodeRange)

            ReDim Me.Submodels(NoNodeRange * 2)
            ReDim Me.Nodes(NoNodeRange * 2)

            ' Cycle through each node range and find the submodels and
            ' nodes.
            j = 0
            For i = 0 To NoNodeRange - 1

                ' If there is a dash in the node range then it must be two
                ' values with the first less than or equal to the second.
                If ParsedRange(i).IndexOf("-") <> -1 Then
                    EndNodeNo = 2
                    Node = ParsedRange(i).Substring(0, _
                           ParsedRange(i).IndexOf("-"))
                Else
                    EndNodeNo = 1
                    Node = ParsedRange(i)
                End If

                ' Cycle sequentially through both nodes in the node range if
                ' there were two
                For EndNode As Byte = 1 To EndNodeNo
                    If EndNode = 2 Then
                        Node = ParsedRange(i).Substring(ParsedRange(i).IndexOf( _
                                            "-") + 1)
                    End If
                    ' If we have a number then put in proper submodel and node

                    If IsNumeric(Node) Then
                        If EndNode = 1 Then
                            Me.Submodels(j) = "*"
                        Else
                            Me.Submodels(j) = Me.Submodels(j - 1)
                        End If
                        If EndNodeNo = 1 Then
                            Me.Nodes(j) = Node
                        Else
                            If EndNode = 1 Then
                                Me.Nodes(j) = ">=" & Node
                            ElseIf EndNode = 2 Then
                                Me.Nodes(j) = "<=" & Node
                            End If
                        End If
                        j += 1
                        ' If there is a period separating the submodel and node search for the submodel
                        ' and node.
                    ElseIf ParsedRange(i).IndexOf(".") <> -1 Then
                        If EndNode = 1 Then
                            Me.Submodels(j) = Node.Substring(0, _
                                              Node.IndexOf(".")).ToUpper
                        Else
                            Me.Submodels(j) = Me.Submodels(j - 1)
                        End If

                        Node = Node.Substring(Node.IndexOf(".") + 1)
                        ' If the node range is a wildcard the place a * into the node

                        If Not IsNumeric(Node) And Not Node = "*" Then
                            MsgBox("Illegal value entered for NodeRange: " & _
                                   Range)
                            RangeText = "Error"
                            ReDim Me.Nodes(0)
                            ReDim Me.Submodels(0)
                            Exit Sub
                        End If

                        If EndNodeNo = 1 Then
                            Me.Nodes(j) = Node
                        Else
                            If EndNode = 1 Then
                                Me.Nodes(j) = ">=" & Node
                            ElseIf EndNode = 2 Then
                                Me.Nodes(j) = "<=" & Node
                            End If
                        End If
                        j += 1
                    End If
                Next
            Next i

            ' Redimension nodes and submodels to get rid of possible entries
            ' after using submodel separators
            ReDim Preserve Me.Nodes(j - 1), Me.Submodels(j - 1)
        End Sub

        Public Function CheckRange(ByVal CheckNode As String) As Boolean
            Dim i As Integer
            Dim TestNode As Long
            Dim TestSubmodel As String

            ' If we are using submodels and the checked value is not a number
            ' then find the submodel.  Otherwise the submodel will be taken as
            ' a *.
            If Me.UseSubmodels And Not IsNumeric(CheckNode) Then
                If CheckNode.IndexOf(".") = -1 Then
                    Exit Function
                Else
                    TestSubmodel = _
                    CheckNode.Substring(0, CheckNode.IndexOf("."))
                End If
            Else
                TestSubmodel = "*"
            End If

            ' Find the node using special techniques if we are using
            ' submodels.  Otherwise assume an integer.  Exit function if the
            ' check node has no submodel or node since if it does not have a
            ' submodel it does not apply to the given submodel.
            If IsNumeric(CheckNode) Then
                TestNode = CInt(CheckNode)
            ElseIf CheckNode.IndexOf(".") = -1 Then
                Exit Function
            Else
                TestNode = CInt(CheckNode.Substring(CheckNode.IndexOf(".") + 1))
            End If

            ' Cycle through each submodel, node array value to find a match
            For i = 0 To UBound(Me.Nodes)

                ' If we are using submodels and submodels alligned
                If Me.UseSubmodels Then
                    If TestSubmodel = "*" Or TestSubmodel.ToUpper = _
                              Me.Submodels(i).ToUpper Or Me.Submodels(i) = "*" Then
                        ' Check whether to see if the testnode matches a specific
                        ' involved node or a range
                        If Me.Nodes(i).StartsWith(">=") Then
                            If TestNode >= CInt(Me.Nodes(i).Substring(2)) And _
                               TestNode <= CInt(Me.Nodes(i + 1).Substring(2)) Then
                                CheckRange = True
                                Exit For
                            End If
                            i += 1
                        Else
                            If Me.Nodes(i) = "*" Then
                                CheckRange = True
                                Exit For
                            ElseIf TestNode = CInt(Me.Nodes(i)) Then
                                CheckRange = True
                                Exit For
                            End If
                        End If
                    End If
                Else    ' If submodels are not used
                    If Me.Nodes(i).StartsWith(">=") Then
                        If TestNode >= CInt(Me.Nodes(i).Substring(2)) And _
                           TestNode <= CInt(Me.Nodes(i + 1).Substring(2)) Then
                            CheckRange = True
                            Exit For
                        End If
                        i += 1
                    Else
                        If Me.Nodes(i) = "*" Then
                            CheckRange = True
                            Exit For
                        ElseIf TestNode = CInt(Me.Nodes(i)) Then
                            CheckRange = True
                            Exit For
                        End If
                    End If
                End If
            Next
        End Function
    End Class

    Class StringCollection
        Inherits System.Collections.CollectionBase
    End Class

    Public Function ParseString(ByRef InputStr As String, ByVal Separator As Object, _
                    ByRef NoEntries As Integer, _
                    Optional ByRef TrimValues As Boolean = True) As String()
        ' ParseString takes an input string and parses it into an array based on
        ' the delimiter passed into the function.  The function returns the
        ' parsed input in an array.  ParseString can handle a Byte, Integer, Long,
        ' or String delimiter as "SEPARATOR".  A Byte, Integer, or Long
        ' delimiter represents the field width of the string and the return
        ' array will have as many entries in it as the inputstring divided by
        ' the field width. A string delimiter
        ' indicates the field which separates each value, in this case the
        ' number of entries is arbitrated by the number of separators found in
        ' the input string.
        ' "SEPARATOR" may also be an array of field widths, one per entry, or
        ' an array of single character separators.

        ' Local Variable Declarations
        Dim tempStr() As String, FieldWidth As Integer, NewEntry As String
        Dim StartPos As Integer
        Dim Count1 As Integer, Count2 As Integer

        If Not IsArray(Separator) Then
            If TypeName(Separator) = "Byte" Or _
               TypeName(Separator) = "Integer" Or _
               TypeName(Separator) = "Long" Then
                ' If we have a numeric type then the field width of the variable is
                ' divided into the instring resulting in the number of entries
                FieldWidth = CShort(Separator)
                NoEntries = (Int(Len(InputStr) / FieldWidth)) + _
                            IIf(Len(InputStr) Mod FieldWidth, 1, 0)
                ReDim tempStr(NoEntries - 1)

                For Count1 = 0 To NoEntries - 1
                    tempStr(Count1) = Mid(InputStr, Count1 * FieldWidth + 1, _
                                      FieldWidth)
                    If TrimValues Then
                        tempStr(Count1) = Trim(tempStr(Count1))
                    End If
                Next
                ParseString = tempStr

            ElseIf TypeName(Separator) = "String" Then
                ' If the delimiter is separated by a string then the delimiter is
                ' used as the separator between fields.
                tempStr = Split(InputStr, Separator)
                NoEntries = UBound(tempStr) + 1

                If TrimValues Then
                    For Count1 = 0 To NoEntries - 1
                        tempStr(Count1) = Trim(tempStr(Count1))
                    Next
                End If
                ParseString = tempStr

            Else
                MsgBox("Illegal delimiter type entered")
                ParseString = Nothing
                NoEntries = -1
                Exit Function
            End If
        Else
            If TypeName(Separator(0)) = "Byte" Or _
               TypeName(Separator(0)) = "Integer" Or _
               TypeName(Separator(0)) = "Long" Then
                ' An array of field widths gives the width of each entry in turn
                NoEntries = UBound(Separator) + 1
                ReDim tempStr(NoEntries - 1)
                StartPos = 1

                For Count1 = 0 To NoEntries - 1
                    If Not IsNumeric(Separator(Count1)) Then
                        MsgBox("Illegal value entered in Field Width Array")
                        ParseString = Nothing
                        NoEntries = -1
                        Exit Function
                    End If
                    tempStr(Count1) = Mid(InputStr, StartPos, CShort(Separator(Count1)))
                    StartPos = StartPos + Separator(Count1)
                Next
                ParseString = tempStr

            ElseIf TypeName(Separator(0)) = "String" Then
                ' An array of strings gives the characters which may separate
                ' the fields
                ReDim tempStr(20)
                StartPos = 1
                NoEntries = 0

                For Count1 = 1 To Len(InputStr)
                    NewEntry = Mid(InputStr, Count1, 1)
                    For Count2 = 0 To UBound(Separator)
                        If TypeName(Separator(Count2)) = "String" Then
                            If NewEntry = Separator(Count2) Then
                                tempStr(NoEntries) = Mid(InputStr, StartPos, Count1 - StartPos)
                                If TrimValues Then
                                    tempStr(NoEntries) = Trim(tempStr(NoEntries))
                                End If
                                StartPos = Count1 + 1
                                NoEntries += 1
                                Exit For
                            End If
                            If Count1 = Len(InputStr) Then
                                tempStr(NoEntries) = Mid(InputStr, StartPos, Count1 - StartPos + 1)
                                If TrimValues Then
                                    tempStr(NoEntries) = Trim(tempStr(NoEntries))
                                End If
                            End If
                            If NoEntries > UBound(tempStr) Then
                                ReDim Preserve tempStr(NoEntries + 20)
                            End If
                        End If
                    Next
                Next
                ' The field after the last separator counts too
                NoEntries += 1
                ReDim Preserve tempStr(NoEntries - 1)
                ParseString = tempStr
            End If
        End If

        Exit Function
    End Function

    Public Function ReplaceString(ByRef InputStr As String, _
                    ByVal Find As Object, ByVal ReplaceWith As Object) As String
        ' This function is designed to take a string or an array of strings
        ' and replace a string within the InputStr with a string in ReplaceWith
        Dim Iter1 As Short

        ' Convert Find and ReplaceWith into arrays if they are not already
        If Not IsArray(Find) Then
            If Not TypeName(Find) = "String" Then
                MsgBox("Only string expressions are valid for the Find parameter")
                Exit Function
            End If
            Find = New Object() {CStr(Find)}
        End If
        If Not IsArray(ReplaceWith) Then
            If Not TypeName(ReplaceWith) = "String" Then
                MsgBox("Only string expressions are valid for the ReplaceWith parameter")
                Exit Function
            End If
            ReplaceWith = New Object() {CStr(ReplaceWith)}
        End If
        If UBound(ReplaceWith) <> UBound(Find) Then
            MsgBox("The Find array and the ReplaceWith array must have the same dimensions")
            Exit Function
        End If

        ReplaceString = InputStr
        For Iter1 = 0 To UBound(Find)
            ReplaceString = Replace(ReplaceString, _
                            CStr(Find(Iter1)), CStr(ReplaceWith(Iter1)))
        Next
        Exit Function
    End Function

    Public Sub QuickSort(ByRef SortArray As Object, _
            ByVal First As Integer, ByVal Last As Integer, _
            Optional ByRef SortAscending As Object = True, _
            Optional ByRef CompareMethod As CompareOptions = _
            CompareOptions.LongThenString, _
            Optional ByRef SecondArray As Object = Nothing, _
            Optional ByRef ThirdArray As Object = Nothing, _
            Optional ByRef FourthArray As Object = Nothing, _
            Optional ByRef FifthArray As Object = Nothing, _
            Optional ByRef SortIndexFor2D As Short = -1, _
            Optional ByRef KeepIndexesTogether As Boolean = False)
        ' Local variable declarations
        Dim HaveSecond As Boolean, HaveThird As Boolean, HaveFourth As Boolean
        Dim HaveFifth As Boolean, TempStore As Object, Pivot As Object
        Dim Less As Integer, Greater As Integer, Count2 As Integer

        On Error GoTo QuickSortError

        If Not IsNothing(SecondArray) Then
            HaveSecond = True
        End If
        If Not IsNothing(ThirdArray) Then
            HaveThird = True
        End If
        If Not IsNothing(FourthArray) Then
            HaveFourth = True
        End If
        If Not IsNothing(FifthArray) Then
            HaveFifth = True
        End If

        Less = First
        Greater = Last

        If SortIndexFor2D = -1 Then
            Pivot = SortArray((First + Last) / 2)
        Else
            Pivot = SortArray((First + Last) / 2, SortIndexFor2D)
        End If
        Do

            If SortIndexFor2D = -1 Then
                If CBool(SortAscending) Then
                    While CBool(CompareValues(SortArray(Less), Pivot, "<", _
                            CompareMethod))
                        Less += 1
                    End While
                    While CBool(CompareValues(SortArray(Greater), Pivot, ">", _
                            CompareMethod))
                        Greater -= 1
                    End While
                Else
                    While CBool(CompareValues(SortArray(Less), Pivot, ">", _
                            CompareMethod))
                        Less += 1
                    End While
                    While CBool(CompareValues(SortArray(Greater), Pivot, "<", _
                            CompareMethod))
                        Greater -= 1
                    End While
                End If
            Else
                If CBool(SortAscending) Then
                    While CBool(CompareValues(SortArray(Less, SortIndexFor2D), Pivot, "<", _
                            CompareMethod))
                        Less += 1
                    End While
                    While CBool(CompareValues(SortArray(Greater, SortIndexFor2D), Pivot, ">", _
                            CompareMethod))
                        Greater -= 1
                    End While
                Else
                    While CBool(CompareValues(SortArray(Less, SortIndexFor2D), Pivot, ">", _
                            CompareMethod))
                        Less += 1
                    End While
                    While CBool(CompareValues(SortArray(Greater, SortIndexFor2D), Pivot, "<", _
                            CompareMethod))
                        Greater -= 1
                    End While
                End If
            End If


            If Less <= Greater Then
                If SortIndexFor2D = -1 Then
                    TempStore = SortArray(Less)
                    SortArray(Less) = SortArray(Greater)
                    SortArray(Greater) = TempStore
                    If HaveSecond Then
                        TempStore = SecondArray(Less)
                        SecondArray(Less) = SecondArray(Greater)
                        SecondArray(Greater) = TempStore
                    End If
                    If HaveThird Then
                        TempStore = ThirdArray(Less)
                        ThirdArray(Less) = ThirdArray(Greater)
                        ThirdArray(Greater) = TempStore
                    End If
                    If HaveFourth Then
                        TempStore = FourthArray(Less)
                        FourthArray(Less) = FourthArray(Greater)
                        FourthArray(Greater) = TempStore
                    End If
                    If HaveFifth Then
                        TempStore = FifthArray(Less)
                        FifthArray(Less) = FifthArray(Greater)
                        FifthArray(Greater) = TempStore
                    End If
                Else
                    If KeepIndexesTogether Then
                        For Count2 = 0 To UBound(SortArray, 2)
                            TempStore = SortArray(Less, Count2)
                            SortArray(Less, Count2) = SortArray(Greater, Count2)
                            SortArray(Greater, Count2) = TempStore
                        Next
                    Else
                        TempStore = SortArray(Less, SortIndexFor2D)
                        SortArray(Less, SortIndexFor2D) = SortArray(Greater, SortIndexFor2D)
                        SortArray(Greater, SortIndexFor2D) = TempStore
                    End If
                    If HaveSecond Then
                        If KeepIndexesTogether Then
                            For Count2 = 0 To UBound(SecondArray, 2)
                                TempStore = SecondArray(Less, Count2)
                                SecondArray(Less, Count2) = SecondArray(Greater, Count2)
                                SecondArray(Greater, Count2) = TempStore
                            Next
                        ElseIf SortIndexFor2D <= UBound(SecondArray, 2) Then
                            TempStore = SecondArray(Less, SortIndexFor2D)
                            SecondArray(Less, SortIndexFor2D) = SecondArray(Greater, SortIndexFor2D)
                            SecondArray(Greater, SortIndexFor2D) = TempStore
                        End If
                    End If
                    If HaveThird Then
                        If KeepIndexesTogether Then
                            For Count2 = 0 To UBound(ThirdArray, 2)
                                TempStore = ThirdArray(Less, Count2)
                                ThirdArray(Less, Count2) = ThirdArray(Greater, Count2)
                                ThirdArray(Greater, Count2) = TempStore
                            Next
                        ElseIf SortIndexFor2D <= UBound(ThirdArray, 2) Then
                            TempStore = ThirdArray(Less, SortIndexFor2D)
                            ThirdArray(Less, SortIndexFor2D) = ThirdArray(Greater, SortIndexFor2D)
                            ThirdArray(Greater, SortIndexFor2D) = TempStore
                        End If
                    End If
                    If HaveFourth Then
                        If KeepIndexesTogether Then
                            For Count2 = 0 To UBound(FourthArray, 2)
                                TempStore = FourthArray(Less, Count2)
                                FourthArray(Less, Count2) = FourthArray(Greater, Count2)
                                FourthArray(Greater, Count2) = TempStore
                            Next
                        ElseIf SortIndexFor2D <= UBound(FourthArray, 2) Then
                            TempStore = FourthArray(Less, SortIndexFor2D)
                            FourthArray(Less, SortIndexFor2D) = FourthArray(Greater, SortIndexFor2D)
                            FourthArray(Greater, SortIndexFor2D) = TempStore
                        End If
                    End If
                    If HaveFifth Then
                        If KeepIndexesTogether Then
                            For Count2 = 0 To UBound(FifthArray, 2)
                                TempStore = FifthArray(Less, Count2)
                                FifthArray(Less, Count2) = FifthArray(Greater, Count2)
                                FifthArray(Greater, Count2) = TempStore
                            Next
                        ElseIf SortIndexFor2D <= UBound(FifthArray, 2) Then
                            TempStore = FifthArray(Less, SortIndexFor2D)
                            FifthArray(Less, SortIndexFor2D) = FifthArray(Greater, SortIndexFor2D)
                            FifthArray(Greater, SortIndexFor2D) = TempStore
                        End If
                    End If
                End If
                Less += 1
                Greater -= 1
            End If
        Loop While (Less <= Greater)

        If First < Greater Then
            QuickSort(SortArray, First, Greater, SortAscending, CompareMethod, _
                      SecondArray, ThirdArray, FourthArray, FifthArray, _
                      SortIndexFor2D, KeepIndexesTogether)
        End If
        If Less < Last Then
            QuickSort(SortArray, Less, Last, SortAscending, CompareMethod, _
                      SecondArray, ThirdArray, FourthArray, FifthArray, _
                      SortIndexFor2D, KeepIndexesTogether)
        End If
        Exit Sub

QuickSortError:
        MsgBox("Error in QuickSort" & vbCrLf & Err.Description _
                 & vbCrLf & "at line number " & Err.Erl & _
                 vbCrLf & "Please contact Contoso Support " & _
                 "at support@contoso.example")
        Exit Sub
        Stop
        Resume
    End Sub

    Public Function CompareValues(ByVal Value1 As Object, ByVal Value2 As Object, _
                      ByRef CompareType As String, _
                      ByRef CompareMethod As CompareOptions) As Object
        ' This function takes the two values to compare, the type of comparrison
        ' and the method of comparison as inputs.  CompareValues returns TRUE
        ' if the comparrison is verified, FALSE otherwise
        Dim i As Integer, CompareResult As Integer

        ' If we are doing a strln comparison then just use the len functions
        ' to evaluate the two values, else if the values are numerics then do
        ' an integer comparrison, otherwise use a string comparrison.
        If IsNumeric(Value1) And IsNumeric(Value2) And _
           CompareMethod = CompareOptions.LongThenString Or _
           CompareMethod = CompareOptions.StringLength Then
            If CompareMethod = CompareOptions.StringLength Then
                Value1 = Len(Value1)
                Value2 = Len(Value2)
            Else
                Value1 = CInt(Value1)
                Value2 = CInt(Value2)
            End If

            CompareValues = False
            If (CompareType = ">=" Or CompareType = "GE") And (Value1 >= Value2) _
               Then
                CompareValues = True
            ElseIf (CompareType = ">" Or CompareType = "GT") And (Value1 > Value2) _
                   Then
                CompareValues = True
            ElseIf (CompareType = "<=" Or CompareType = "LE") And _
                    (Value1 <= Value2) Then
                CompareValues = True
            ElseIf (CompareType = "<" Or CompareType = "LT") And (Value1 < Value2) _
                   Then
                CompareValues = True
            ElseIf (CompareType = "=" Or CompareType = "EQ") And (Value1 = Value2) _
                   Then
                CompareValues = True
            ElseIf (CompareType = "<>" Or CompareType = "NE" Or CompareType = _
                    "!=") And Not (Value1 = Value2) Then
                CompareValues = True
            End If
        Else
            ' Since this is a string we take the default comparison as a non-text
            ' or binary comparison.
            If CompareMethod = CompareOptions.LongThenString Then
                CompareResult = StrComp(Value2, Value1)

                CompareValues = False
                If (CompareType = ">=" Or CompareType = "GE") And CompareResult <= 0 Then
                    CompareValues = True
                ElseIf (CompareType = ">" Or CompareType = "GT") And CompareResult = -1 _
                       Then
                    CompareValues = True
                ElseIf (CompareType = "<=" Or CompareType = "LE") And CompareResult >= 0 _
                       Then
                    CompareValues = True
                ElseIf (CompareType = "<" Or CompareType = "LT") And CompareResult = 1 _
                       Then
                    CompareValues = True
                ElseIf (CompareType = "=" Or CompareType = "EQ") And CompareResult = 0 _
                       Then
                    CompareValues = True
                ElseIf (CompareType = "<>" Or CompareType = "NE" Or CompareType = _
                        "!=") And Not CompareResult = 0 Then
                    CompareValues = True
                End If
            ElseIf CompareMethod = CompareOptions.CommaSeparatedHeirarchy Then
                ' In this case we have a commaseparatedheirarchy, meaning the first
                ' value takes hierarchy interpretation of its comparrison.  For
                ' example 17.0,4 <=> 17.2,1 would return TRUE for less than and FALSE
                ' for greater than.  The output is only FALSE if the values are
                ' equal for each and every value in the array or if you are doing
                ' a not equals comparrison, where the output would then be
                ' TRUE.
                Dim Parsed1 As Object, Parsed2 As Object, NoVal1 As Integer, _
                    NoVal2 As Integer

                Parsed1 = ParseString(CStr(Value1), ",", NoVal1)
                Parsed2 = ParseString(CStr(Value2), ",", NoVal2)
                For i = 1 To IIf((NoVal1 > NoVal2), NoVal2, NoVal1)

                    Value1 = CDbl(Parsed1(i - 1))
                    Value2 = CDbl(Parsed2(i - 1))

                    If Value1 = Value2 Then
                        ' If the values are equal then simply continue while not
                        ' using If statement.
                        CompareValues = False
                    Else
                        ' If the values are not equal then do a regular comparison
                        ' of values then exit function.
                        CompareValues = False
                        If (CompareType = ">=" Or CompareType = "GE") And _
                           (Value1 >= Value2) Then
                            CompareValues = True
                            Exit Function
                        ElseIf (CompareType = ">" Or CompareType = "GT") And _
                               (Value1 > Value2) Then
                            CompareValues = True
                            Exit Function
                        ElseIf (CompareType = "<=" Or CompareType = "LE") And _
                                (Value1 <= Value2) Then
                            CompareValues = True
                            Exit Function
                        ElseIf (CompareType = "<" Or CompareType = "LT") And _
                                 (Value1 < Value2) Then
                            CompareValues = True
                            Exit Function
                        ElseIf (CompareType = "=" Or CompareType = "EQ") And _
                               (Value1 = Value2) Then
                            CompareValues = True
                            Exit Function
                        ElseIf (CompareType = "<>" Or CompareType = "NE" _
                            Or CompareType = "!=") And Not (Value1 = Value2) Then
                            CompareValues = True
                            Exit Function
                        Else
                            Exit Function
                        End If
                    End If
                Next
                ' If all indexes in both values are equal the result depends on
                ' the number of values in each, and is inverted for a check
                ' containing "<".  With as many values in each, the two are equal.
                CompareValues = IIf((NoVal1 > NoVal2), False, True)
                If NoVal1 = NoVal2 Then
                    CompareValues = CompareType Like "[<>]=" Or CompareType = "=" Or CompareType = "GE" Or CompareType = "LE" Or CompareType = "EQ"
                ElseIf CompareType Like "*<*" Then
                    CompareValues = Not CompareValues
                End If
            End If
        End If

    End Function

    Public Function BinarySearch(ByRef TestValue As Object, _
                     ByRef LookupedArray As Object, _
                     Optional ByVal CompareMethod As CompareOptions = _
                     CompareOptions.LongThenString, _
                     Optional ByRef LookupIndexFor2D As Short = -1) As Integer
        ' This function searches the lookup array for the test value by
        ' halving the search increment each step, starting from the largest
        ' power of 2 not greater than the number of values.  The index of the
        ' matching value is returned, or -1 if the value is not found.
        Dim IncrementVal As Integer, Iterate As Integer, LookupIndex As Integer
        Dim Found As Boolean

        On Error GoTo BinarySearchError

        ' Determine the increment value as the largest power or 2 less than the
        ' number of values in the input array
        Iterate = CInt(UBound(LookupedArray))
        IncrementVal = 1
        Do While Iterate >= IncrementVal
            IncrementVal *= 2
        Loop
        Iterate = CInt(UBound(LookupedArray))
        LookupIndex = CInt(IncrementVal / 2)
        IncrementVal = CInt(IncrementVal / 2)

        ' Test to see if the first value is actually the correct value
        If LookupIndexFor2D = -1 Then
            If LookupedArray(0) = TestValue Then
                LookupIndex = 0
                Found = True
                BinarySearch = 0
                Exit Function
            End If
        ElseIf LookupedArray(0, LookupIndexFor2D) = TestValue Then
            LookupIndex = 0
            Found = True
            BinarySearch = 0
            Exit Function
        End If

        Do
            If LookupIndexFor2D = -1 Then
                ' First check if we are below the total no values and handle appropriately
                If LookupIndex > Iterate Then
                    LookupIndex -= IncrementVal / 2
                    IncrementVal = IncrementVal / 2
                ElseIf CBool(CompareValues(LookupedArray(LookupIndex), _
                        TestValue, "<", CompareMethod)) Then
                    LookupIndex += IncrementVal / 2
                    IncrementVal = IncrementVal / 2
                ElseIf CBool(CompareValues(LookupedArray(LookupIndex), _
                        TestValue, ">", CompareMethod)) Then
                    LookupIndex -= IncrementVal / 2
                    IncrementVal = IncrementVal / 2
                ElseIf CBool(CompareValues(LookupedArray(LookupIndex), _
                        TestValue, "=", CompareMethod)) Then
                    BinarySearch = LookupIndex
                    Exit Function
                Else
                    LookupIndex = CInt(Iterate / 2)
                    IncrementVal = CInt(Iterate / 2)
                End If
            Else
                ' First check if we are below the total no values and handle appropriately
                If LookupIndex > Iterate Then
                    LookupIndex -= IncrementVal / 2
                    IncrementVal = IncrementVal / 2
                ElseIf CBool(CompareValues(LookupedArray(LookupIndex, LookupIndexFor2D), _
                        TestValue, "<", CompareMethod)) Then
                    LookupIndex += IncrementVal / 2
                    IncrementVal = IncrementVal / 2
                ElseIf CBool(CompareValues(LookupedArray(LookupIndex, LookupIndexFor2D), _
                        TestValue, ">", CompareMethod)) Then
                    LookupIndex -= IncrementVal / 2
                    IncrementVal = IncrementVal / 2
                ElseIf CBool(CompareValues(LookupedArray(LookupIndex, LookupIndexFor2D), _
                        TestValue, "=", CompareMethod)) Then
                    BinarySearch = LookupIndex
                    Exit Function
                Else
                    LookupIndex = CInt(Iterate / 2)
                    IncrementVal = CInt(Iterate / 2)
                End If
            End If

            If (IncrementVal <= 0.25) Then
                ' If we did not find the value then return -1
                If Not Found Then
                    BinarySearch = -1
                    Exit Function
                Else
                    Stop
                    Exit Function
                End If
            End If
        Loop
        Exit Function

BinarySearchError:
        MsgBox("Error in BinarySearch" & vbCrLf & Err.Description _
                 & vbCrLf & "at line number " & Err.Erl & _
                 vbCrLf & "Please contact Contoso Support " & _
                 "at support@contoso.example")
        BinarySearch = -1
        Exit Function
        Stop
        Resume
    End Function

    Public Function GetDrivesList() As String()
        ' This function returns a string array of the letters of the local
        ' fixed drives.  This function was moved here so that the GetName
        ' function can use it without the use of a form.
        Dim fs As Scripting.FileSystemObject, drvs As Scripting.Drives
        Dim drv As Scripting.Drive
        Dim DriveCount As Integer
        ' The following array is expandable to up to 100 drives
        Dim Drives(100) As String

        On Error GoTo GetDrivesError

        DriveCount = 0
        fs = New Scripting.FileSystemObject()
        drvs = fs.Drives()
        ' Loop through the Drives Collection
        For Each drv In drvs
            With drv
                ' If we don't have a network, removable or CD drive do the following
                If Not ((.DriveType = Scripting.DriveTypeConst.Remote) Or _
                        (.DriveType = Scripting.DriveTypeConst.Removable) Or _
                        (.DriveType = Scripting.DriveTypeConst.CDRom)) Then
                    ' Store the drive letter
                    Drives(DriveCount) = .DriveLetter.ToUpper()
                    ' Increment The DriveCount Counter
                    DriveCount += 1
                End If
            End With
        Next

        ' Redimension Drives to the CORRECT size used
        ReDim Preserve Drives(DriveCount - 1)
        GetDrivesList = Drives
        Exit Function

GetDrivesError:
        MsgBox("Error in GetDrivesList" & vbCrLf & Err.Description _
                 & vbCrLf & "at line number " & Err.Erl & _
                 vbCrLf & "Please contact Contoso Support " & _
                 "at support@contoso.example")
        ReDim Drives(0)
        Drives(0) = "C"
        GetDrivesList = Drives
    End Function

    ' GenericRead - Take each line and do the needed parsing
    ' outside of this routine, sort of a general use reading
    ' routine for all apps
    Public Sub GenericRead(ByVal FileStr As String)
        Dim FileSize As Single
        Dim PercentReadSoFar As Byte
        Dim CharsReadSoFar As Single, IncrPercent As Byte

        Dim fs As New Scripting.FileSystemObject
        Dim sr As IO.StreamReader
        Dim InputStr As String

        ' If the file does not exist do nothing
        If Not fs.FileExists(FileStr) Then
            Exit Sub
        End If

        ' Get file size and initialize readcount and percent variables
        FileSize = CSng(fs.GetFile(FileStr).Size)
        sr = New IO.StreamReader(FileStr)
        CharsReadSoFar = 0.0
        IncrPercent = 5

        ' While not EOF do this loop
        ' Calc Chars read so far, divide it by filesize,
        ' multiply by 100 and compare with the percent variable
        Do
            InputStr = sr.ReadLine()
            If IsNothing(InputStr) Then Exit Do
            CharsReadSoFar = CharsReadSoFar + InputStr.Length + 2
            If CByte((CharsReadSoFar / FileSize) * 100) > IncrPercent Then
                IncrPercent += PercentReadSoFar
            End If
        Loop
        sr.Close()
        sr = Nothing
        fs = Nothing

    End Sub

    Public Sub FindFile(ByRef FileName As String, Optional ByVal FileDir As String = "")
        Dim fs As New Scripting.FileSystemObject, DriveList() As String
        Dim DriveCount As Integer
        Dim FolderColl As Scripting.Folders, SubFolder As Scripting.Folder
        'The first few times this function is called from the main function,
        'FileDir will be an empty string, so
        'populate the drive list and start digging the drive's directory
        'structure for that file name the user selected.  If it's not found,
        'try the next drive.
        On Error GoTo FindFileError

        If FileDir = "" Then
            DriveList = GetDrivesList()
            For DriveCount = 0 To UBound(DriveList) 'check in only the drives,
                '/paths that are on the PC and are not CDRoms.
                FileDir = DriveList(DriveCount) & ":"
                If fs.FileExists(FileDir & "\" & FileName) Then
                    FileName = FileDir & "\" & FileName
                Else
                    FindFile(FileName, FileDir)
                    If fs.FileExists(FileName) Then Exit Sub
                End If
            Next
        Else ' Now that the drives have been checked, for root-level files,
            ' start looking in the directory trees of c:\, e:\, etc. for
            ' the filename.
            ' First, check the startfolder(the current FileDir parameter)
            ' for the filename
            If fs.FileExists(FileDir & "\" & FileName) Then
                FileName = FileDir & "\" & FileName
            Else 'if notfound,
                ' Starting in the root directory, check every subdirectory
                ' for the filename
                FolderColl = fs.GetFolder(FileDir & "\").SubFolders
                For Each SubFolder In FolderColl
                    FindFile(FileName, SubFolder.Path)
                    If fs.FileExists(FileName) Then Exit For
                Next
            End If
        End If

        Exit Sub

FindFileError:
        'handle errors encountered while searching
        If Not FileDir = "" Then
            MsgBox("Error in FindFile" & vbCrLf & Err.Description _
                     & vbCrLf & "at line number " & Err.Erl & vbCrLf & _
                     "Error searching for file " & FileName & " in path " & vbCrLf & _
                     FileDir & vbCrLf & _
                     "Please contact Contoso Support at " & _
                     "support@contoso.example")
            Exit Sub
        Else
            MsgBox("Error in FindFile" & vbCrLf & Err.Description _
                     & vbCrLf & "at line number " & Err.Erl & vbCrLf & _
                     "Error searching for file " & FileName & " in path " & vbCrLf & _
                     SubFolder.Path & vbCrLf & _
                     "Please contact Contoso Support at " & _
                     "support@contoso.example")
        End If
        Resume Next
    End Sub

    Public Function EncryptStr(ByRef InputStr As String, _
            ByRef Key As String) As String
        ' This function is designed to exclusively or (exor) an input
        ' string with a key and return the raw encrypted string in
        ' unicode string format
        ' The method used creates an offset for each letter then exor's
        ' the letters with the key by an increasing amount per letter
        Dim InputAsc() As Byte, Difference As Short

        ReDim InputAsc(InputStr.Length)
        EncryptStr = ""

        For i = 1 To InputStr.Length
            InputAsc(i) = Asc(InputStr.Chars(i - 1))
            For j = 1 To Key.Length
                Difference = Asc(Mid(Key, j, 1)) + (i * _
                             -(1 ^ j))
                If Difference > 128 Then Difference -= 128
                If Difference <= 0 Then Difference += 128
                InputAsc(i) = InputAsc(i) Xor Difference
            Next
            InputAsc(i) = InputAsc(i) Xor 1
            EncryptStr = EncryptStr & Chr(InputAsc(i))
        Next

        EncryptStr = EncryptStr & ChrW(1) & ChrW(2) & ChrW(3)
    End Function

    Public Function DecryptStr(ByRef InputStr As String, _
            ByRef Key As String) As String
        ' This function will basically do the opposite of EncryptStr
        ' in order to get back the original string.
        ' In order to decrypt the string the user must supply the proper key.
        Dim InputAsc() As Byte, Difference As Short

        ReDim InputAsc(InputStr.Length)
        If InputStr Like "" Then
            DecryptStr = ""

            For i = 1 To InputStr.Length - 3
                InputAsc(i) = Asc(InputStr.Chars(i - 1))
                InputAsc(i) = InputAsc(i) Xor 1
                For j = Key.Length To 1 Step -1
                    Difference = Asc(Mid(Key, j, 1)) + (i * _
                                 -(1 ^ j))
                    If Difference > 128 Then Difference -= 128
                    If Difference <= 0 Then Difference += 128
                    InputAsc(i) = InputAsc(i) Xor Difference
                Next
                DecryptStr = DecryptStr & Chr(InputAsc(i))
            Next
        End If
    End Function

    Public Function SubstringCount(ByVal InputStr As String, _
                      ByVal SubString As String) As Integer
        ' This function returns the number of times the substring
        ' appears in the input string.
        Dim StartPlace As Integer, SubStrCount As Integer

        StartPlace = 1
        SubStrCount = 0
        Do
            StartPlace = InStr(StartPlace, InputStr, SubString) + 1
            If StartPlace = 1 Then Exit Do
            SubStrCount += 1
        Loop

        SubstringCount = SubStrCount
        Exit Function
    End Function

    Public Sub OpenInProgram(ByVal Filename As String, _
                 Optional ByVal Program As String = "", _
                 Optional ByVal Argument As String = "")
        ' Open Program with the input file
        Dim ShellCall As String, ProgReturn As Integer
        Dim fs As New Scripting.FileSystemObject

        If Program = "" Or fs.FileExists(Program) = False Then
            Exit Sub
        End If
        ShellCall = """" & Program & """ " & Argument & " """ & _
                    Filename & """"
        ProgReturn = Shell(ShellCall, AppWinStyle.NormalFocus)
    End Sub

    ' This function changes array bounds without deleting
    ' values. It changes both dimensions.
    Public Function RedimArrayPreserve(ByVal NewIndex1 As _
                     Long, ByVal NewIndex2 As Long, _
                     ByVal BaseArray(,) As Double) As Double(,)

        Dim UpIndex1 As Long, UpIndex2 As Long, TempArray(,) As Double
        Dim Idx1 As Long, Idx2 As Long

        UpIndex1 = BaseArray.GetUpperBound(0)
        UpIndex2 = BaseArray.GetUpperBound(1)

        ReDim TempArray(NewIndex1, NewIndex2)
        For Idx1 = 0 To IIf((UpIndex1 > NewIndex1), _
                NewIndex1, UpIndex1)
            For Idx2 = 0 To IIf((UpIndex2 > NewIndex2), _
                    NewIndex2, UpIndex2)
                TempArray(Idx1, Idx2) = BaseArray(Idx1, Idx2)
            Next Idx2
        Next Idx1
        RedimArrayPreserve = TempArray

        Exit Function

    End Function

    Public Function FormatArray(ByVal Data() As Object, _
                    ByVal NoValues As Integer, ByVal ArrayNo As Integer, _
                    ByVal ArrayComment As String) As String

        Dim Count As Long, TempNo As Integer, FormatLine, FirstLine As String

        TempNo = 0
        FirstLine = Space(8) & CStr(ArrayNo) & " = $ " & ArrayComment & _
                    vbCrLf
        For Count = 0 To NoValues - 1
            If Not CStr(Data(Count)).Trim = "SS" Then
                If (Math.Abs(CSng(Data(Count))) < 0.001) And Not (Data(Count) = 0.0) Then
                    If CSng(Data(Count)) < 0 Then
                        FormatLine = Format(CSng(Data(Count)), "0.00###E+00")
                    Else
                        FormatLine = Format(CSng(Data(Count)), " 0.00###E+00")
                    End If
                Else
                    If CSng(Data(Count)) < 0 Then
                        FormatLine = Format(CSng(Data(Count)), "0.00#####")
                    Else
                        FormatLine = Format(CSng(Data(Count)), " 0.00#####")
                    End If
                End If
                FormatLine = FormatLine & ","

                If FormatLine.Length < 15 Then FormatLine = FormatLine & _
                                          Space(15 - FormatLine.Length)
                If (TempNo + 1) Mod 5 = 1 Then
                    If Count = NoValues - 1 Then
                        FirstLine = FirstLine & Space(10) & FormatLine.Replace(",", _
                                      " ")
                    Else
                        FirstLine = FirstLine & Space(10) & FormatLine
                    End If
                ElseIf (TempNo + 1) Mod 5 = 0 Then
                    If Count = NoValues - 1 Then
                        FirstLine = FirstLine & FormatLine.Replace(",", " ").Trim
                    Else
                        FirstLine = FirstLine & FormatLine.Replace(",", " ").Trim & _
                                    vbCrLf
                    End If
                Else
                    If Count = NoValues - 1 Then
                        FirstLine = FirstLine & " " & FormatLine.Replace(",", " ").Trim
                    Else
                        FirstLine = FirstLine & FormatLine
                    End If
                End If

                TempNo += 1
            End If
        Next

        FormatArray = FirstLine
        Exit Function
    End Function


    Public Function IsInteger(ByVal Expression As Object) As Boolean
        ' Returns True if the expression is an integer value or a string
        ' holding an integer value
        IsInteger = False

        ' Test whether the value can be converted to a number
        If IsNumeric(Expression) Then
            If TypeOf Expression Is String Then
                If Expression.Trim = CLng(Expression).ToString.Trim Then Return True
            ElseIf TypeOf Expression Is Short Or TypeOf Expression Is Integer Or _
                   TypeOf Expression Is Long Or TypeOf Expression Is Int16 Or _
                   TypeOf Expression Is Int32 Or TypeOf Expression Is Int64 Then
                Return True
            End If
        End If
    End Function
End Module

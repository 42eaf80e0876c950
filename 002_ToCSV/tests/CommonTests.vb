''' <summary>
''' Checks the shared comparison and parsing helpers directly: CompareValues on equal
''' comma-separated hierarchy values, QuickSort on one- and two-dimensional arrays, and ParseString
''' with several separators.
''' </summary>
Public Class CommonTests
    <Fact>
    Public Sub CommaHierarchyFindsEqualValuesNeitherGreaterNorLess()
        For Each Check As String In {">", "GT", "<", "LT", "<>"}
            ' For equal values every strict or not-equal operator must give False; Check is passed
            ' as the message so a failure names the operator.
            Assert.False(CompareValues("17.0,4", "17.0,4", Check, CompareOptions.CommaSeparatedHeirarchy), Check)
        Next
        For Each Check As String In {">=", "<=", "LE", "=", "EQ"}
            Assert.True(CompareValues("17.0,4", "17.0,4", Check, CompareOptions.CommaSeparatedHeirarchy), Check)
        Next
        ' The sort scans stop at a value equal to the pivot.
        Dim Values() As Object = {"2,1", "1,1", "2,1", "1,1"}
        ' Indexes 0 to 3 inclusive are sorted; with duplicates on both sides, the result must come
        ' out ascending with equal values together.
        QuickSort(Values, 0, 3, True, CompareOptions.CommaSeparatedHeirarchy)
        Assert.Equal(New Object() {"1,1", "1,1", "2,1", "2,1"}, Values)
    End Sub

    <Fact>
    Public Sub ParseStringOnSeparatorListCountsTheLastField()
        Dim Count As Integer
        Dim Fields() As String = ParseString("a;b,c", New Object() {";", ","}, Count)
        ' The trailing "c" has no separator after it but still counts, giving 3.
        Assert.Equal(3, Count)
        Assert.Equal({"a", "b", "c"}, Fields)
    End Sub

    <Fact>
    Public Sub QuickSort2DMovesTheSortColumnOfAWiderCompanion()
        ' Two rows sorted on column 2; the companion has two rows and three columns.
        Dim Values(,) As Object = {{"a", "a", 9}, {"b", "b", 1}}
        Dim Companion(,) As Object = {{0, 0, "nine"}, {0, 0, "one"}}
        ' Rows 0 to 1 are ordered by column 2 (9 and 1), and Companion's rows move in step, so its
        ' "one" ends in row 0 beside the 1.
        QuickSort(Values, 0, 1, True, CompareOptions.LongThenString, Companion, SortIndexFor2D:=2)
        Assert.Equal(1, Values(0, 2))
        Assert.Equal("one", Companion(0, 2))
    End Sub
End Class

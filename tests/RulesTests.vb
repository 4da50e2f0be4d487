''' <summary>The rules of WorksheetFunctions and ClusteredGraph, which the compiled evaluator calls.</summary>
Public Class RulesTests
    ''' <summary>
    ''' Flattened row by row, the block reads 1, 2, 3, 4, 5, 6, giving a sum of 21, an average of
    ''' 3.5 and a product of 720.
    ''' </summary>
    Private Shared ReadOnly block As Object(,) = {{1, 2, 3}, {4, 5, 6}}

    <Fact>
    Public Sub ArraysFlattenRowByRowAndRefuseWhatIsNoNumber()
        Assert.Equal(21.0, WorksheetFunctions.Sum(block))
        ' Choose counts from zero over the flattened values, so 5 gives 6 and 2 gives 3. Flattened
        ' column by column, 2 would give 2 instead.
        Assert.Equal(6.0, WorksheetFunctions.Choose(5, block))
        Assert.Equal(3.0, WorksheetFunctions.Choose(2, block))
        Assert.Equal("Found non-numeric value: x", Assert.Throws(Of ArgumentException)(Function() WorksheetFunctions.Sum(1, "x")).Message)
        ' A three-dimensional array is refused with its own message.
        Assert.Equal("Too many dimensions", Assert.Throws(Of ArgumentException)(Function() WorksheetFunctions.Sum(New Object(0, 0, 0) {})).Message)
        Assert.Throws(Of ArgumentException)(Function() WorksheetFunctions.Product(2, "x"))
    End Sub

    <Fact>
    Public Sub ValueListsAndBlocksAggregate()
        Assert.Equal(10.0, WorksheetFunctions.Sum(1, 2, 3, 4))
        Assert.Equal(4.0, WorksheetFunctions.Average(2, 4, 6))
        Assert.Equal(3.5, WorksheetFunctions.Average(block))
        Assert.Equal(-1.0, WorksheetFunctions.Min(3, -1, 2))
        Assert.Equal(1.0, WorksheetFunctions.Min(block))
        Assert.Equal(3.0, WorksheetFunctions.Max(3, -1, 2))
        Assert.Equal(6.0, WorksheetFunctions.Max(block))
        Assert.Equal(-24.0, WorksheetFunctions.Product(2, -3, 4))
        Assert.Equal(720.0, WorksheetFunctions.Product(block))
        ' Without values the lists give their starting points; empty blocks throw.
        Assert.Equal(0.0, WorksheetFunctions.Average())
        Assert.Equal(Double.MaxValue, WorksheetFunctions.Min())
        Assert.Equal(Double.MinValue, WorksheetFunctions.Max())
        Assert.Throws(Of InvalidOperationException)(Function() WorksheetFunctions.Max(New Object(-1, -1) {}))
    End Sub

    <Fact>
    Public Sub SumProductPairsByPositionAndNeedsEqualCounts()
        ' Values pair by position: 1*4 + 2*5 + 3*6 = 32.
        Assert.Equal(32.0, WorksheetFunctions.SumProduct(New Object() {1, 2, 3}, New Object() {4, 5, 6}))
        ' A 2-by-3 and a 3-by-2 block pair by their flattened positions.
        Assert.Equal(1 * 1 + 2 * 2 + 3 * 3 + 4 * 4 + 5 * 5 + 6 * 6, WorksheetFunctions.SumProduct(block, New Object(,) {{1, 2}, {3, 4}, {5, 6}}))
        Assert.Throws(Of ArgumentException)(Function() WorksheetFunctions.SumProduct(New Object() {1}, New Object() {1, 2}))
        ' Differing counts throw whether the arguments are lists or blocks.
        Assert.Throws(Of ArgumentException)(Function() WorksheetFunctions.SumProduct(block, New Object(,) {{1}}))
    End Sub

    <Fact>
    Public Sub ChooseCountsFromZero()
        Assert.Equal("a", WorksheetFunctions.Choose(0, "a", "b"))
        Assert.Equal("b", WorksheetFunctions.Choose(1, "a", "b"))
        ' Index 2 is past the two values, and it throws rather than being clamped.
        Assert.Throws(Of IndexOutOfRangeException)(Function() WorksheetFunctions.Choose(2, "a", "b"))
    End Sub

    <Fact>
    Public Sub AndAndOrOverValuesAndBlocks()
        ' With no values, And gives True and Or gives False. Numbers in a block count as True
        ' unless they are zero, so the 1-to-6 block passes And.
        Assert.True(WorksheetFunctions._And())
        Assert.False(WorksheetFunctions._And(True, False, True))
        Assert.True(WorksheetFunctions._And(block))
        Assert.False(WorksheetFunctions._And(New Object(,) {{1, 0}}))
        Assert.False(WorksheetFunctions._Or())
        Assert.True(WorksheetFunctions._Or(False, True))
        Assert.True(WorksheetFunctions._Or(New Object(,) {{0, 2}}))
        Assert.False(WorksheetFunctions._Or(New Object(,) {{0, 0}}))
    End Sub

    <Fact>
    Public Sub NormSInvInvertsTheStandardNormalInEachRegion()
        Assert.Equal(0.0, WorksheetFunctions.NormSInv(0.5))
        ' Checked to six decimals at 0.975 and 0.01. The upper tail at 0.99 must mirror the lower
        ' tail to twelve decimals, and 1.5, which lies outside 0 to 1, throws.
        Assert.Equal(1.959964, WorksheetFunctions.NormSInv(0.975), 6)
        Assert.Equal(-2.326348, WorksheetFunctions.NormSInv(0.01), 6)
        Assert.Equal(-WorksheetFunctions.NormSInv(0.01), WorksheetFunctions.NormSInv(0.99), 12)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() WorksheetFunctions.NormSInv(1.5))
    End Sub

    <Fact>
    Public Sub ClusteredGraphLaysOutBlocksAndRanksByLongestPath()
        ' AddCluster splits an R1C1 range into a row-by-row array of cell names, stored under the
        ' range text.
        Dim graph As New ClusteredGraph("result", "=R1C1+R2C1")
        graph.AddCluster("R1C2:R2C3")
        Assert.Equal(New String(,) {{"R1C2", "R1C3"}, {"R2C2", "R2C3"}}, graph.clusters("R1C2:R2C3"))

        ' result reads R1C1 and R2C1; R2C1 reads R1C1, which reads nothing.
        graph.edges.Add("result", "R1C1")
        graph.edges.Add("result", "R2C1")
        graph.edges.Add("R2C1", "R1C1")
        ' Rank is the longest path down the edges. R1C1 reads nothing, so it ranks 0, and R2C1
        ' reads it, so it ranks 1. Result reaches R1C1 both directly and through R2C1, and the
        ' longer path gives 2.
        Assert.Equal(0, graph.Rank("R1C1"))
        Assert.Equal(1, graph.Rank("R2C1"))
        Assert.Equal(2, graph.Rank("result"))
    End Sub
End Class

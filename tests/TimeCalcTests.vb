Imports Xunit

Public Class TimeCalcTests
    ' The tree each clsLink keeps of its actions per cycle.
    Private Const LinkTree As String = "diminsions={[array]:revolving:5:nothing:sum:sum:sum:sum:sum}{[value]:revolving:nothing:sum:sum:sum:sum:sum} autoqueue"

    Public Sub New()
        RegisterAggregations()
    End Sub

    Private Shared Function Queued(ByVal tc As clsTimeCalc, ByVal ParamArray dValues() As Double) As clsTimeCalc
        For Each d As Double In dValues
            tc.Queue(d)
        Next
        Return tc
    End Function

    <Fact>
    Public Sub LinkTreeKeepsTheLastFiveValues()
        ' The array node keeps five values, so queueing 1 to 6 pushes out 1: the sum is 2+3+4+5+6
        ' = 20 and the mean 4.
        Dim tc As clsTimeCalc = Queued(New clsTimeCalc(LinkTree, 0), 1, 2, 3, 4, 5, 6)
        Assert.Equal(20, tc.AggregateFromQuery("{SUM:beg:end:complete}"))
        Assert.Equal(4, tc.AggregateFromQuery("{MEAN:beg:end:complete}"))
        ' Running average over 2..6: 2.5, 3.25, 4.125, 5.0625.
        Assert.Equal(5.0625, tc.AggregateFromQuery("{RUNNINGAVERAGE:beg:end:complete}"))
        ' The first display line lists the kept values newest first, 6 down to 2.
        Assert.Equal("@array[1](5)" & vbTab & vbTab & vbTab & "|" & vbTab & vbTab & "$value{[F]6}" & vbTab & "$value{[F]5}" & vbTab & "$value{[F]4}" & vbTab & "$value{[F]3}" & vbTab & "$value{[F]2}", tc.DisplayStructure.Split({vbCrLf}, StringSplitOptions.None)(0))
    End Sub

    <Fact>
    Public Sub StockFileFillsTheMinuteLeavesWithClosePrices()
        ' Two days of 24 hours, each hour split into two halves of 30 single-value minute leaves.
        Dim tc As New clsTimeCalc("diminsions={[root]:list:2:nothing:sum:sum:sum:sum:sum}{[day]:list:24:nothing:sum:sum:sum:sum:sum}{[hour]:list:2:nothing:sum:sum:sum:sum:sum}{[half]:list:30:nothing:sum:sum:sum:sum:sum}{[minute]:single:nothing:sum:sum:sum:sum:sum}")
        Dim sFile As String = IO.Path.GetTempFileName
        ' The blank line and the line with only three fields are not stored, so the sum is 10.5 +
        ' 11 + 20 = 41.5.
        IO.File.WriteAllLines(sFile, {"2010-03-04 14:47|1|10.5|2|0.5|100", "", "2010-03-04 09:05|1|11|2|0.5|100", "2010-03-04 09:06|1|12", "2010-03-05 10:31|1|20|25|15|300"})
        LoadCTCStockFile(tc, sFile)
        IO.File.Delete(sFile)
        ' 14:47 lands in day 0, hour 14, second half, minute 17, and the leaf holds the third
        ' field, 10.5; (-1) reads a node's own value.
        Assert.Equal(10.5, tc.List(0).List(14).List(1).List(17)(-1))
        Assert.Equal(11, tc.List(0).List(9).List(0).List(5)(-1))
        Assert.Equal(0, tc.List(0).List(9).List(0).List(6)(-1))
        ' The line from the following date lands in day 1; 10:31 gives hour 10, second half,
        ' minute 1.
        Assert.Equal(20, tc.List(1).List(10).List(1).List(1)(-1))
        Assert.Equal(41.5, tc.AggregateFromQuery("{SUM:beg:end:complete}"))
    End Sub

    <Theory>
    <InlineData("{SUM:BEG:END:complete}")>
    <InlineData("{SUM:END:BEG:complete}")>
    Public Sub AutoNodeAggregatesItsSingleValueAndEveryChild(ByVal sQuery As String)
        ' The default node takes both a value of its own and children, and the sum over all three
        ' is 6 whichever end the query starts from.
        Assert.Equal(6, Queued(New clsTimeCalc(), 1, 2, 3).AggregateFromQuery(sQuery))
    End Sub

    <Fact>
    Public Sub CreationStringCountsItsChildrenOnce()
        Dim tc As clsTimeCalc = Queued(New clsTimeCalc(LinkTree, 0), 1, 2, 3, 4, 5)
        Assert.Equal(5, tc.Count)
        For d As Double = 1 To 5
            ' DeQueue returns values oldest first, and 0 once the node is empty.
            Assert.Equal(d, tc.DeQueue())
        Next
        Assert.Equal(0, tc.Count)
        Assert.Equal(0, tc.DeQueue())
    End Sub

    <Fact>
    Public Sub ListNodeAppendsWhileThereIsRoomThenPushesThrough()
        Dim tc As New clsTimeCalc(ctcType.List)
        tc.MaxCount = 2
        ' While there is room Queue returns 0; once two values are held it pushes the oldest out
        ' and returns it, so 3, 4 and 5 return 1, 2 and 3.
        Assert.Equal(0, tc.Queue(1))
        Assert.Equal(0, tc.Queue(2))
        Assert.Equal({1.0, 2.0, 3.0}, {tc.Queue(3), tc.Queue(4), tc.Queue(5)})
        Assert.Equal(2, tc.Count)
        ' The node is left with 4 and 5, summing to 9, and 4 is the oldest.
        Assert.Equal(9, tc.AggregateFromQuery("{SUM:BEG:END:complete}"))
        Assert.Equal(4, tc.DeQueue())
    End Sub

    <Fact>
    Public Sub SingleNodeCountsItsValue()
        Dim tc As New clsTimeCalc(5.0, ctcType.Single)
        Assert.Equal(1, tc.Count)
        ' A single node counts its one value, 5.
        Assert.Equal(5, tc.AggregateFromQuery("{SUM:BEG:END:complete}"))
    End Sub

    <Fact>
    Public Sub MissingGroupKeepsTheSumDefault()
        ' With the group 0 on the default tree and 1 on the five-value tree, the sums come out as
        ' over everything: 6 and 1+2+3+4+5 = 15.
        Assert.Equal(6, Queued(New clsTimeCalc(), 1, 2, 3).AggregateFromQuery("{SUM:BEG:END:0}"))
        Assert.Equal(15, Queued(New clsTimeCalc(LinkTree, 0), 1, 2, 3, 4, 5).AggregateFromQuery("{SUM:BEG:END:1}"))
    End Sub

    <Theory>
    <InlineData("diminsions={[x]:list:1:nothing:sum:sum:sum:sum:sum}{[y]:single:2.5:sum:sum:sum:sum:sum}", 2.5)>
    <InlineData("diminsions={[x]:list:3:nothing:sum}{[y]:single:2.5:sum}", 7.5)>
    Public Sub CreationStringReadsMaxCountAndFractionalValue(ByVal sCreation As String, ByVal dSum As Double)
        Dim tc As New clsTimeCalc(sCreation)
        ' The list level's count makes that many single children of 2.5, so 1 gives 2.5 and 3
        ' gives 7.5, even with one rule field per level.
        Assert.Equal(dSum, tc.AggregateFromQuery("{SUM:BEG:END:complete}"))
    End Sub

    <Fact>
    Public Sub DelimitersInsideBracketsStayInTheKey()
        Dim tc As New clsTimeCalc("diminsions={[a:b:c}d e]:list:2:nothing:sum:sum:sum:sum:sum}{[y]:single:2.5:sum:sum:sum:sum:sum}")
        ' Colons, braces and spaces inside the brackets stay part of the key, and the fields after
        ' it still give two children of 2.5, summing to 5.
        Assert.Equal("a:b:c}d e", tc.Key)
        Assert.Equal(2, tc.Count)
        Assert.Equal(5, tc.AggregateFromQuery("{SUM:BEG:END:complete}"))
    End Sub

    <Fact>
    Public Sub ClearAndLastDeQueueEmptyTheNode()
        Dim tc As clsTimeCalc = Queued(New clsTimeCalc(), 1, 2, 3)
        tc.Clear()
        Assert.Equal(0, tc.Count)
        Assert.Equal(0, tc.AggregateFromQuery("{SUM:BEG:END:complete}"))
        Assert.Equal(0, tc.DeQueue())
        tc = Queued(New clsTimeCalc(), 5)
        Assert.Equal(5, tc.DeQueue())
        ' After the last value is dequeued, the node's own value reads 0.
        Assert.Equal(0, tc(-1))
    End Sub
End Class

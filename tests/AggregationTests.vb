Imports Xunit

Public Class AggregationTests

    ''' <summary>
    ''' xUnit builds a new instance for each test case, so the shared Aggregations table is rebuilt
    ''' before every case and a plugin rule added elsewhere can't leak in.
    ''' </summary>
    Public Sub New()
        RegisterAggregations()
    End Sub

    Private Shared Function Aggregate(ByVal sKey As String, ByVal dValues() As Double) As Double
        ' Builds a two-level tree whose array node has room for exactly as many revolving values
        ' as are given, so every queued value stays in the tree and none is pushed out.
        Dim tc As New clsTimeCalc("diminsions={[array]:revolving:" & dValues.Length & ":nothing:sum:sum:sum:sum:sum}{[value]:revolving:nothing:sum:sum:sum:sum:sum}", 0)
        For Each d As Double In dValues
            tc.Queue(d)
        Next
        ' The query runs the named rule from beginning to end over the complete tree, and its
        ' result is returned as the aggregate.
        Return tc.AggregateFromQuery("{" & sKey & ":beg:end:complete}")
    End Function

    ' Each rule over 2 2 5 7, over 1 3 3 8 8 and over 2 4 4 6 6 9. The weighted medians take the
    ' median of the distinct values and settle two middle values by their counts.
    <Theory>
    <InlineData("SUM", 16.0, 23.0, 31.0)>
    <InlineData("MEAN", 4.0, 4.6, 31 / 6)>
    <InlineData("MULTIPLY", 140.0, 576.0, 10368.0)>
    <InlineData("HIGH", 7.0, 8.0, 9.0)>
    <InlineData("LOW", 2.0, 1.0, 2.0)>
    <InlineData("OPEN", 2.0, 1.0, 2.0)>
    <InlineData("CLOSE", 7.0, 8.0, 9.0)>
    <InlineData("DISTINCT", 4.0, 5.0, 6.0)>
    <InlineData("RUNNINGAVERAGE", 5.25, 6.625, 7.1875)>
    <InlineData("AVERAGEMEDIAN", 3.5, 3.0, 5.0)>
    <InlineData("LOWMEDIAN", 2.0, 3.0, 4.0)>
    <InlineData("HIGHMEDIAN", 5.0, 3.0, 6.0)>
    <InlineData("AVERAGEWEIGHTEDMEDIAN", 5.0, 3.0, 5.0)>
    <InlineData("LOWWEIGHTEDMEDIAN", 5.0, 3.0, 4.0)>
    <InlineData("HIGHWEIGHTEDMEDIAN", 5.0, 3.0, 6.0)>
    <InlineData("AVERAGEMODE", 2.0, 5.5, 5.0)>
    <InlineData("LOWMODE", 2.0, 3.0, 4.0)>
    <InlineData("HIGHMODE", 2.0, 8.0, 6.0)>
    <InlineData("AVERAGEANTIMODE", 6.0, 1.0, 5.5)>
    <InlineData("LOWANTIMODE", 5.0, 1.0, 2.0)>
    <InlineData("HIGHANTIMODE", 7.0, 1.0, 9.0)>
    Public Sub RuleGivesWhatItsNameSays(ByVal sKey As String, ByVal dA As Double, ByVal dB As Double, ByVal dC As Double)
        ' Exactly 21 on-board rules are registered here, so a rule left behind by another test
        ' would fail this count.
        Assert.Equal(21, Aggregations.Count)
        ' The third argument is the number of decimal places compared, so 31 / 6 and the halving
        ' running averages match without exact float equality.
        Assert.Equal(dA, Aggregate(sKey, {2, 2, 5, 7}), 9)
        ' RUNNINGAVERAGE halves the running value plus the next value, from the first queued value
        ' to the last: 1 and 3 give 2, then 2.5, 5.25 and 6.625.
        Assert.Equal(dB, Aggregate(sKey, {1, 3, 3, 8, 8}), 9)
        Assert.Equal(dC, Aggregate(sKey, {2, 4, 4, 6, 6, 9}), 9)
    End Sub

    <Fact>
    Public Sub WeightedListKeepsOneWeightPerValue()
        ' A value added with no weight counts 1, so two Add(2) calls give weight 2.
        Dim c As New colWeightedList
        c.Add(2)
        c.Add(2)
        c.Add(6, 3)
        c.Add(7, 2)
        c.Add(1.5, 2)
        Assert.Equal(2, c.GetWeight(2))
        ' Subtract takes 1 from the weight, so 6 falls from 3 to 2; for the absent 9 it starts
        ' from 0 and leaves -1.
        c.Subtract(6)
        c.Subtract(9)
        ' Multiply and Divide treat an absent value as weight 1, so 8 gets 4 and 5 gets 0.25,
        ' while 7 goes 2 × 3 = 6 and 1.5 goes 2 / 4 = 0.5.
        c.Multiply(7, 3)
        c.Multiply(8, 4)
        c.Divide(1.5, 4)
        c.Divide(5, 4)
        ' GetWeight of a value never added, such as 3, reads 0.
        Assert.Equal({2.0, 2.0, 6.0, -1.0, 4.0, 0.5, 0.25, 0.0}, {c.GetWeight(2), c.GetWeight(6), c.GetWeight(7), c.GetWeight(9), c.GetWeight(8), c.GetWeight(1.5), c.GetWeight(5), c.GetWeight(3)})
        c.Remove(9)
        c.Remove(8)
        c.Remove(5)
        ' After the removals, 1.5:0.5, 2:2, 6:2 and 7:6 remain, so the lowest value and the
        ' lightest weight are both 1.5.
        Assert.Equal({1.5}, c.GetLowValues)
        Assert.Equal({7.0}, c.GetHighValues)
        Assert.Equal({7.0}, c.GetHighWeightedValues)
        Assert.Equal({1.5}, c.GetLowWeightedValues)
        c.SortValueHighToLow()
        ' DisplayStructure gives one "value = weight" line per entry, joined by CRLF.
        Assert.Equal("7 = 6" & vbCrLf & "6 = 2" & vbCrLf & "2 = 2" & vbCrLf & "1.5 = 0.5", c.DisplayStructure)
        c.SortWeightLowToHigh()
        ' The tie at weight 2 keeps 6 before 2 from the previous sort, in this direction and the
        ' next.
        Assert.Equal("1.5 = 0.5" & vbCrLf & "6 = 2" & vbCrLf & "2 = 2" & vbCrLf & "7 = 6", c.DisplayStructure)
        c.SortWeightHighToLow()
        Assert.Equal("7 = 6" & vbCrLf & "6 = 2" & vbCrLf & "2 = 2" & vbCrLf & "1.5 = 0.5", c.DisplayStructure)
        ' The middle two of the four distinct values, 2 and 6, come back, and the list is left
        ' sorted by value from low to high.
        Assert.Equal({2.0, 6.0}, c.GetMidValues)
        Assert.Equal("1.5 = 0.5" & vbCrLf & "2 = 2" & vbCrLf & "6 = 2" & vbCrLf & "7 = 6", c.DisplayStructure)
        c.Add(9)
        ' With five values, 1.5 2 6 7 9, the single middle value is 6.
        Assert.Equal({6.0}, c.GetMidValues)
    End Sub

    <Fact>
    Public Sub ZeroIsAValueLikeAnyOther()
        Dim c As New colWeightedList
        c.Add(0)
        c.Add(-3)
        ' Zero counts as an ordinary value, so 0 beats -3 as the high.
        Assert.Equal({0.0}, c.GetHighValues)
        c.Remove(-3)
        c.Add(5)
        Assert.Equal({0.0}, c.GetLowValues)
    End Sub

    <Fact>
    Public Sub MeanLeavesOutZeroReadings()
        Dim agg As New aggMean
        ' Base gives the start value, each Combine folds one reading into the result and the
        ' count, and Finish turns them into the mean: (2 + 4) / 2 = 3, with the 0 left out.
        Dim dResult As Double = agg.Base(ctcDirection.Forward)
        Dim dCount As Double = 0
        For Each d As Double In {2, 0, 4}
            agg.Combine(ctcDirection.Forward, dResult, d, dCount)
        Next
        agg.Finish(ctcDirection.Forward, dResult, 0, dCount)
        Assert.Equal(3, dResult)
    End Sub

    <Fact>
    Public Sub TiedWeightsGiveEveryTiedValue()
        Dim c As New colWeightedList
        For Each d As Double In {3, 8, 3, 8, 1, 5}
            c.Add(d)
        Next
        ' 3 and 8 both have weight 2 and 1 and 5 both have weight 1, so each call returns both
        ' tied values in ascending order.
        Assert.Equal({3.0, 8.0}, c.GetHighWeightedValues)
        Assert.Equal({1.0, 5.0}, c.GetLowWeightedValues)
        ' An empty list has no middle and returns Nothing.
        Assert.Null(New colWeightedList().GetMidValues)
    End Sub
End Class

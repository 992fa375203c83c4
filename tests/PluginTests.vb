Imports Xunit

Public Class PluginTests
    ''' <summary>
    ''' The sample plugin's build output, whose folder holds only that plugin's .dll among the rule
    ''' classes.
    ''' </summary>
    Public Shared ReadOnly PluginFile As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "SamplePlugin", "bin", "Debug", "net48", "SamplePlugin.dll"))

    <Fact>
    Public Sub PluginRuleIsRegisteredUsedAndRemoved()
        RegisterAggregations()
        Dim plugins As New colPlugins
        ' Loading the folder registers SUMOFSQUARES on top of the 21 on-board rules, giving 22.
        plugins.populateAvailable(IO.Path.GetDirectoryName(PluginFile))
        Assert.True(Aggregations.ContainsKey("SUMOFSQUARES"))
        Assert.Equal(22, Aggregations.Count)
        Dim tc As New clsTimeCalc()
        tc.Queue(2)
        tc.Queue(3)
        ' The mixed-case key in the query still finds the rule: 2² + 3² = 13.
        Assert.Equal(13, tc.AggregateFromQuery("{SumOfSquares:BEG:END:complete}"))
        ' clearLoaded takes out only the rules this colPlugins loaded, so the count is back to 21.
        plugins.clearLoaded()
        Assert.False(Aggregations.ContainsKey("SUMOFSQUARES"))
        Assert.Equal(21, Aggregations.Count)
    End Sub
End Class

''' <summary>
''' The registered aggregation rules, keyed by their upper-case Key().
''' </summary>
Public Class colAggregations
    Inherits Generic.Dictionary(Of String, clsAggregation)
End Class

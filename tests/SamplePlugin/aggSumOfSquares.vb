''' <summary>
''' A plugin rule for the tests: each value counts as its square, and Combine adds them.
''' </summary>
Public Class aggSumOfSquares
    Inherits eDataLoader.clsAggregation
    Public Overrides Function Name() As String
        Return "Sum Of Squares"
    End Function
    Public Overrides Function Key() As String
        Return "SUMOFSQUARES"
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As eDataLoader.ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As eDataLoader.colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal * dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As eDataLoader.ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As eDataLoader.colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        Value1 += Value2
    End Sub
End Class

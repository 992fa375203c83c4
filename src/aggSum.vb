''' <summary>
''' Implements an additive aggregation over the clsAggregation hooks. Base supplies 0 as the
''' starting value, and SingleValue passes its input through unchanged. Combine folds Value2 into
''' Value1 by addition, and Finish leaves the result as it is.
''' </summary>
Public Class aggSum
    Inherits clsAggregation

    Public Overrides Function Name() As String
        Return "Sum"
    End Function
    Public Overrides Function Description() As String
        Return "Combines values with addition."
    End Function
    Public Overrides Function Key() As String
        Return "SUM"
    End Function

    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    ''' <summary>
    ''' Value1 is overwritten with the running total, and Value3 and cCol are ignored. Every branch
    ''' ends at Value1 + Value2: for example (0, 5) gives 5, (3, 0) gives 3 and (3, 4) gives 7.
    ''' bFlag is always reset to False.
    ''' </summary>
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False

        If Value1 = 0 Then
            If Value2 = 0 Then
                Value1 = 0
            Else
                Value1 = Value2
            End If
        Else
            If Value2 = 0 Then
                Value1 = Value1
            Else
                Value1 = Value1 + Value2
            End If
        End If
    End Sub
    ''' <summary>
    ''' Addition needs no final step, so the total left in Value1 by Combine is returned through
    ''' ByRef as it stands.
    ''' </summary>
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)

    End Sub
End Class

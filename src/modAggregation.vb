''' <summary>
''' Defines interchangeable rules for collapsing a stream of numbers into one result; each is a
''' clsAggregation subclass driven in the order Base, then Combine once per incoming value, then
''' Finish. Low, Mean, Multiply, Open and Running Average fold each value straight into the ByRef
''' accumulator Value1, and Mean also counts in Value3, so the caller must keep those variables
''' alive between calls. The median and mode rules work differently: Base puts a new colWeightedList
''' into the ByRef cCol, Combine adds values to it, and Finish reads it back, writes the answer into
''' Value1 and releases the list. In every rule a zero Value2 is skipped as carrying no data. In the
''' folding rules a zero Value1 also means that nothing has been taken yet.
''' </summary>
Public Class aggLowWeightedMedian
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "Low Weighted Median"
    End Function
    Public Overrides Function Description() As String
        Return "Selects the median number in a unique set, resolving ties by considering the mode of the two, or as a last resort taking the low median."
    End Function
    Public Overrides Function Key() As String
        Return "LOWWEIGHTEDMEDIAN"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        ' Replaces whatever cCol held with a new list, so each run starts empty; Combine calls Add
        ' on cCol directly, so Base must run first or Combine hits Nothing. The returned 0 is the
        ' starting accumulator.
        cCol = New colWeightedList(False)
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        ' Hands dBaseVal back unchanged and leaves cCol alone.
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        ' Combine only collects. Value1 is not touched here and the answer is produced only in
        ' Finish. Each nonzero value goes to Add with a weight argument of 1, and Finish later
        ' compares GetWeight results for the middle values.
        bFlag = False
        'don't count bad values
        If Value2 <> 0 Then cCol.Add(Value2, 1)
    End Sub
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        ' The branches below handle three cases: a Nothing result gives 0, an array with more than
        ' one element compares only indexes 0 and 1, and a single-element array is taken as it is.
        Dim dVals() As Double = cCol.GetMidValues
        Dim dCnts() As Double
        If dVals Is Nothing Then
            Value1 = 0
        ElseIf UBound(dVals) > 0 Then
            ReDim dCnts(1)
            dCnts(0) = cCol.GetWeight(dVals(0))
            dCnts(1) = cCol.GetWeight(dVals(1))
            ' The heavier of the two middle values wins. For example, middle values 3 and 5 with
            ' weights 2 and 1 give 3, and with weights 1 and 2 they give 5.
            If dCnts(0) > dCnts(1) Then
                Value1 = dVals(0)
            ElseIf dCnts(1) > dCnts(0) Then
                Value1 = dVals(1)
            Else
                ' Equal weights fall back to the smaller value, so 3 and 5 with one each give 3.
                If dVals(0) < dVals(1) Then
                    Value1 = dVals(0)
                Else
                    Value1 = dVals(1)
                End If
            End If
        Else
            Value1 = dVals(0)
        End If
        ' Finish consumes the list. Another Combine or Finish on the same cCol without a fresh
        ' Base call would find Nothing.
        cCol.Clear()
        cCol = Nothing
    End Sub
End Class

''' <summary>
''' Runs exactly like the low weighted median. Only the equal-weight tie-break differs, and here it
''' keeps the larger middle value.
''' </summary>
Public Class aggHighWeightedMedian
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "High Weighted Median"
    End Function
    Public Overrides Function Description() As String
        Return "Selects the median number in a unique set, resolving ties by considering the mode of the two, or as a last resort taking the high median."
    End Function
    Public Overrides Function Key() As String
        Return "HIGHWEIGHTEDMEDIAN"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        ' A fresh list per run, as in the low variant; Base has to precede Combine.
        cCol = New colWeightedList(False)
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False
        'don't count bad values
        If Value2 <> 0 Then cCol.Add(Value2, 1)
    End Sub
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        ' Same three cases as the low variant: Nothing gives 0, two or more elements compare
        ' indexes 0 and 1, and one element is taken directly.
        Dim dVals() As Double = cCol.GetMidValues
        Dim dCnts() As Double
        If dVals Is Nothing Then
            Value1 = 0
        ElseIf UBound(dVals) > 0 Then
            ReDim dCnts(1)
            dCnts(0) = cCol.GetWeight(dVals(0))
            dCnts(1) = cCol.GetWeight(dVals(1))
            If dCnts(0) > dCnts(1) Then
                Value1 = dVals(0)
            ElseIf dCnts(1) > dCnts(0) Then
                Value1 = dVals(1)
            Else
                ' Equal weights pick the larger value, so 3 and 5 with one each give 5.
                If dVals(0) > dVals(1) Then
                    Value1 = dVals(0)
                Else
                    Value1 = dVals(1)
                End If
            End If
        Else
            Value1 = dVals(0)
        End If
        ' Releases the list, so the next run needs a new Base call.
        cCol.Clear()
        cCol = Nothing
    End Sub
End Class
''' <summary>
''' Returns the largest of the values that GetHighWeightedValues reports, or 0 when the list gives
''' back Nothing.
''' </summary>
Public Class aggHighMode
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "High Mode"
    End Function
    Public Overrides Function Description() As String
        Return "Selects the mode in a unique set, resolving ties taking the high value."
    End Function
    Public Overrides Function Key() As String
        Return "HIGHMODE"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        cCol = New colWeightedList(False)
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False
        ' Zeros are never added, which keeps them from colliding with the 0 marker used in Finish.
        If Value2 <> 0 Then cCol.Add(Value2, 1)
    End Sub
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        ' A single-element array is returned directly. Otherwise the loop scans the whole array
        ' for its largest entry.
        Dim dVals() As Double = cCol.GetHighWeightedValues
        Dim dVal As Double = 0
        If dVals Is Nothing Then
            Value1 = 0
        ElseIf UBound(dVals) > 0 Then
            Value1 = 0
            For Each dVal In dVals
                ' Value1 = 0 marks the first pass. Combine never adds zero, so a collected value
                ' cannot be confused with this marker.
                If Value1 = 0 Then
                    Value1 = dVal
                Else
                    ' For tied values 2, 7 and 4 the loop ends at 7.
                    If dVal > Value1 Then Value1 = dVal
                End If
            Next dVal
        Else
            Value1 = dVals(0)
        End If
        ' Finish clears and drops the list, so Base must run again before reuse.
        cCol.Clear()
        cCol = Nothing
    End Sub
End Class

''' <summary>
''' Mirrors the high mode, but reads GetLowWeightedValues and keeps the smallest entry.
''' </summary>
Public Class aggLowAntiMode
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "Low Anti Mode"
    End Function
    Public Overrides Function Description() As String
        Return "Selects the anti-mode in a unique set, resolving ties taking the low value."
    End Function
    Public Overrides Function Key() As String
        Return "LOWANTIMODE"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        cCol = New colWeightedList(False)
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False
        If Value2 <> 0 Then cCol.Add(Value2, 1)
    End Sub
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        ' The Nothing result gives 0 and a single element is taken as it is. With several
        ' elements, for example 2, 7 and 4, the loop below leaves 2.
        Dim dVals() As Double = cCol.GetLowWeightedValues
        Dim dVal As Double = 0
        If dVals Is Nothing Then
            Value1 = 0
        ElseIf UBound(dVals) > 0 Then
            Value1 = 0
            For Each dVal In dVals
                ' The 0 marker works here because Combine only ever adds nonzero values.
                If Value1 = 0 Then
                    Value1 = dVal
                Else
                    If dVal < Value1 Then Value1 = dVal
                End If
            Next dVal
        Else
            Value1 = dVals(0)
        End If
        cCol.Clear()
        cCol = Nothing
    End Sub
End Class
''' <summary>
''' Keeps the smallest nonzero value seen, folding it directly into Value1 with no list.
''' </summary>
Public Class aggLow
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "Low"
    End Function
    Public Overrides Function Description() As String
        Return "Selects the lowest numerical value."
    End Function
    Public Overrides Function Key() As String
        Return "LOW"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False
        ' Worked trace for values 5, 0 and 3: 5 is taken as the first value, 0 is skipped, and 3
        ' replaces 5, giving 3. A negative minimum such as -2 also works, since it is nonzero.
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
                If Value2 < Value1 Then Value1 = Value2
            End If
        End If
    End Sub
    ''' <summary>
    ''' Nothing is left to do, because Value1 already holds the minimum after the last Combine.
    ''' </summary>
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
    End Sub
End Class

''' <summary>
''' Reads the same GetHighWeightedValues as the high mode, but among tied values it keeps the
''' smallest.
''' </summary>
Public Class aggLowMode
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "Low Mode"
    End Function
    Public Overrides Function Description() As String
        Return "Selects the mode in a unique set, resolving ties taking the low value."
    End Function
    Public Overrides Function Key() As String
        Return "LOWMODE"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        cCol = New colWeightedList(False)
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False
        If Value2 <> 0 Then cCol.Add(Value2, 1)
    End Sub
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        ' With several entries, for example 2, 7 and 4, the loop leaves 2. Nothing gives 0, and a
        ' single element is returned directly.
        Dim dVals() As Double = cCol.GetHighWeightedValues
        Dim dVal As Double = 0
        If dVals Is Nothing Then
            Value1 = 0
        ElseIf UBound(dVals) > 0 Then
            Value1 = 0
            For Each dVal In dVals
                ' The 0 marker cannot clash with a real entry because Combine skips zeros.
                If Value1 = 0 Then
                    Value1 = dVal
                Else
                    If dVal < Value1 Then Value1 = dVal
                End If
            Next dVal
        Else
            Value1 = dVals(0)
        End If
        cCol.Clear()
        cCol = Nothing
    End Sub
End Class

''' <summary>
''' Picks between the middle values purely by size, without looking at weights.
''' </summary>
Public Class aggLowMedian
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "Low Median"
    End Function
    Public Overrides Function Description() As String
        Return "Selects the median number in a list, resolving ties by taking the low medians."
    End Function
    Public Overrides Function Key() As String
        Return "LOWMEDIAN"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        ' Unlike the weighted medians, this list is built with True and Combine adds with weight
        ' 0. Finish never calls GetWeight.
        cCol = New colWeightedList(True)
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False
        ' Zeros are skipped here too, so they never shift the middle position.
        If Value2 <> 0 Then cCol.Add(Value2, 0)
    End Sub
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        Dim dVals() As Double = cCol.GetMidValues
        If dVals Is Nothing Then
            Value1 = 0
        ElseIf UBound(dVals) > 0 Then
            ' When two middle values come back, the smaller one is kept, so 4 and 6 give 4.
            If dVals(0) < dVals(1) Then
                Value1 = dVals(0)
            Else
                Value1 = dVals(1)
            End If
        Else
            Value1 = dVals(0)
        End If
        ' Releases the list; the next aggregation needs a fresh Base call.
        cCol.Clear()
        cCol = Nothing
    End Sub
End Class

''' <summary>
''' Sums the nonzero values into Value1 and counts them in Value3, then divides in Finish.
''' </summary>
Public Class aggMean
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "Mean"
    End Function
    Public Overrides Function Description() As String
        Return "Averages a mean."
    End Function
    Public Overrides Function Key() As String
        Return "MEAN"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False
        If Value1 = 0 Then
            If Value2 = 0 Then
                Value1 = 0
            Else
                Value1 = Value2
                ' Value3 counts the nonzero values folded in. Base does not reset it, so the
                ' caller must start it at 0 and carry it between calls.
                Value3 = Value3 + 1
            End If
        Else
            If Value2 = 0 Then
                Value1 = Value1
            Else
                Value1 = Value1 + Value2
                Value3 = Value3 + 1
            End If
        End If
    End Sub
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        ' For example, 2, 0 and 4 leave Value1 = 6 and Value3 = 2, giving 3. With no nonzero input
        ' Value3 stays 0, the division is skipped, and the result stays 0.
        If Value3 > 0 Then Value1 = Value1 / Value3
    End Sub
End Class

Public Class aggMultiply
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "Multiply"
    End Function
    Public Overrides Function Description() As String
        Return "Combines values with multiplication."
    End Function
    Public Overrides Function Key() As String
        Return "MULTIPLY"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False
        ' The first nonzero value seeds the product instead of being multiplied into the starting
        ' 0, which would pin the result at 0. Zeros are skipped after that, so 2, 0 and 3 give 6.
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
                Value1 = Value1 * Value2
            End If
        End If
    End Sub
    ''' <summary>
    ''' Nothing to finish, because the product is complete in Value1.
    ''' </summary>
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
    End Sub
End Class

Public Class aggOpen
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "Open"
    End Function
    Public Overrides Function Description() As String
        Return "Selects the starting numerical value."
    End Function
    Public Overrides Function Key() As String
        Return "OPEN"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False
        ' In this single-line form the Else pairs with the inner If, so once Value1 is nonzero
        ' nothing changes. The result is the first nonzero value: 0, 7 and 9 give 7.
        If Value1 = 0 Then If Value2 = 0 Then Value1 = 0 Else Value1 = Value2
    End Sub
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
    End Sub
End Class

Public Class aggRunningAverage
    Inherits clsAggregation
    Public Overrides Function Name() As String
        Return "Running Average"
    End Function
    Public Overrides Function Description() As String
        Return "Combines all pairs as a running average."
    End Function
    Public Overrides Function Key() As String
        Return "RUNNINGAVERAGE"
    End Function
    Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return 0
    End Function
    Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function
    Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        bFlag = False
        ' The first nonzero value is taken as it is. Skipped zeros leave the running result
        ' untouched.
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
                ' Each new value is averaged with the previous result, so later values weigh more.
                ' For 2, 4 and 8 the result goes 2, then 3, then 5.5, not the plain mean of about
                ' 4.67.
                Value1 = (Value1 + Value2) / 2
            End If
        End If
    End Sub
    ''' <summary>
    ''' Nothing to finish, because the running result already sits in Value1.
    ''' </summary>
    Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
    End Sub
End Class

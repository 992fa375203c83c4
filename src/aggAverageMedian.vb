' Picks a median from a stream of numbers. Base creates a colWeightedList built with True and
' passes it out through the ByRef cCol. Combine adds each nonzero Value2 with weight 0. Finish
' reads GetMidValues, writes the result to Value1, then clears and releases the list. Base has to
' run before Combine, because Add on a cCol that is Nothing fails.
Option Strict On
Option Explicit On
Public Class aggAverageMedian
	Inherits clsAggregation
	
	Public Overrides Function Name() As String
		Name = "Average Median"
	End Function
	
	Public Overrides Function Description() As String
		Description = "Selects the median number in a list, resolving ties by taking the mean of the two medians."
	End Function
	
	Public Overrides Function Key() As String
		Key = "AVERAGEMEDIAN"
	End Function
	
	Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
		cCol = New colWeightedList(True)
		Base = 0
	End Function
	
	Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
		SingleValue = dBaseVal
	End Function
	
	Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
		bFlag = False
		If Value2 <> 0 Then
			cCol.Add(Value2, 0)
		End If
	End Sub
	
	Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
		Dim vTmp() As Double
		vTmp = cCol.GetMidValues()
		' If no values were collected, Value1 is 0; zero inputs are never added, so an all-zero
		' stream also ends up here.
		If vTmp Is Nothing Then
			Value1 = 0
		ElseIf UBound(vTmp) > 0 Then
			' With two middle values the mean is taken; for example, 3 and 8 give 5.5.
			Value1 = (vTmp(0) + vTmp(1)) / 2
		Else
			Value1 = vTmp(0)
		End If
		cCol.Clear()
		cCol = Nothing
	End Sub
End Class

' Picks a median from a stream of numbers and breaks a two-way tie using the weights stored in the
' same list. Base creates a colWeightedList built with False through the ByRef cCol and must run
' before Combine. Combine adds each nonzero Value2 with weight 1. Finish reads GetMidValues,
' writes the choice to Value1, then clears and releases the list.
Option Strict On
Option Explicit On
Public Class aggAverageWeightedMedian
	Inherits clsAggregation
	
	Public Overrides Function Name() As String
		Name = "Average Weighted Median"
	End Function
	
	Public Overrides Function Description() As String
		Description = "Selects the median number in a unique set, resolving ties by considering the mode of the two, or as a last resort taking the mean of the two medians."
	End Function
	
	Public Overrides Function Key() As String
		Key = "AVERAGEWEIGHTEDMEDIAN"
	End Function
	
	Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
		cCol = New colWeightedList(False)
		Base = 0
	End Function
	
	Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
		SingleValue = dBaseVal
	End Function
	
	Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
		bFlag = False
		If Value2 <> 0 Then
			cCol.Add(Value2, 1)
		End If
	End Sub
	
	Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
		Dim vTmp() As Double
		Dim vWeight() As Double
		vTmp = cCol.GetMidValues()
		If vTmp Is Nothing Then
			Value1 = 0
		ElseIf UBound(vTmp) > 0 Then
			' Looks up the weight of each of the two middle values in cCol; this must happen
			' before the Clear call below empties the list.
			vWeight = New Double() {cCol.GetWeight(vTmp(0)), cCol.GetWeight(vTmp(1))}
			' The value with the greater weight wins outright. Only when the two weights are equal
			' is the mean used; for example, 4 and 6 with equal weights give 5.
			If vWeight(0) > vWeight(1) Then
				Value1 = vTmp(0)
			ElseIf vWeight(1) > vWeight(0) Then
				Value1 = vTmp(1)
			Else
				Value1 = (vTmp(0) + vTmp(1)) / 2
			End If
		Else
			Value1 = vTmp(0)
		End If
		cCol.Clear()
		cCol = Nothing
	End Sub
End Class

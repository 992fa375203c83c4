' Combines a stream of numbers by collecting them in a colWeightedList and returning the largest
' of the values that GetLowWeightedValues gives back. Base creates the list through the ByRef cCol
' and must run before Combine, which adds each nonzero Value2 with weight 1. Finish writes the
' pick to Value1, then clears the list and sets cCol to Nothing.
Option Strict On
Option Explicit On
Public Class aggHighAntiMode
	Inherits clsAggregation
	
	Public Overrides Function Name() As String
		Name = "High Anti Mode"
	End Function
	
	Public Overrides Function Description() As String
		Description = "Selects the anti-mode in a unique set, resolving ties taking the high value."
	End Function
	
	Public Overrides Function Key() As String
		Key = "HIGHANTIMODE"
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
		Dim dSingleVal As Double
		vTmp = cCol.GetLowWeightedValues()
		dSingleVal = 0
		If vTmp Is Nothing Then
			Value1 = 0
		ElseIf UBound(vTmp) > 0 Then
			Value1 = 0
			For Each dSingleVal In vTmp
				' A Value1 of 0 marks that nothing has been picked yet. The collected values are
				' never zero because Combine skips zeros, so the first element always seeds
				' Value1. For {-4, -1}, the first step takes -4 and the second replaces it with
				' -1.
				If Value1 = 0 Then
					Value1 = dSingleVal
				ElseIf dSingleVal > Value1 Then
					Value1 = dSingleVal
				End If
			Next dSingleVal
		Else
			Value1 = vTmp(0)
		End If
		cCol.Clear()
		cCol = Nothing
	End Sub
End Class

' Keeps the last nonzero value from a stream of Combine calls, with the running value held in
' Value1. No list is used, Base starts the value at 0, and Finish does nothing, so whatever Value1
' holds after the last Combine is the result.
Option Strict On
Option Explicit On
Public Class aggClose
	Inherits clsAggregation
	
	Public Overrides Function Name() As String
		Name = "Close"
	End Function
	
	Public Overrides Function Description() As String
		Description = "Selects the ending numerical value."
	End Function
	
	Public Overrides Function Key() As String
		Key = "CLOSE"
	End Function
	
	Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
		Base = 0
	End Function
	
	Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
		SingleValue = dBaseVal
	End Function
	
	Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
		bFlag = False
		' Both branches reduce to one rule: a nonzero Value2 replaces Value1, and a zero Value2
		' leaves it unchanged. For inputs 5, 0, 7, 0 the result is 7, and zeros act as gaps.
		If Value1 = 0 Then
			If Value2 = 0 Then
				Value1 = 0
			Else
				Value1 = Value2
			End If
		Else
			If Value2 <> 0 Then
				Value1 = Value2
			End If
		End If
	End Sub
	
	Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
	End Sub
End Class

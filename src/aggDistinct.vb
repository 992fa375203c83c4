' Counts entries by keeping a running sum in Value1. SingleValue reports 1 for any input and
' ignores dBaseVal, and Combine adds each nonzero Value2 to the total. No list is used, so Base
' only returns 0 and Finish has nothing to do.
Option Strict On
Option Explicit On
Public Class aggDistinct
	Inherits clsAggregation
	
	Public Overrides Function Name() As String
		Name = "Distinct Count"
	End Function
	
	Public Overrides Function Description() As String
		Description = "Calculations to count the number of distinct values."
	End Function
	
	Public Overrides Function Key() As String
		Key = "DISTINCT"
	End Function
	
	Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
		Base = 0
	End Function
	
	Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
		SingleValue = 1
	End Function
	
	Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
		bFlag = False
		' Zero on either side counts as empty, so the total grows only by nonzero contributions.
		' Three single values of 1 combine step by step to 1, 2 and then 3.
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
	
	Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
	End Sub
End Class

' Tracks the largest nonzero value in Value1 across repeated Combine calls. Base starts the value
' at 0, no list is involved, and Finish does nothing, so Value1 after the last Combine is the
' result.
Option Strict On
Option Explicit On
Public Class aggHigh
	Inherits clsAggregation
	
	Public Overrides Function Name() As String
		Name = "High"
	End Function
	
	Public Overrides Function Description() As String
		Description = "Selects the highest numerical value."
	End Function
	
	Public Overrides Function Key() As String
		Key = "HIGH"
	End Function
	
	Public Overrides Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
		Base = 0
	End Function
	
	Public Overrides Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
		SingleValue = dBaseVal
	End Function
	
	Public Overrides Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
		bFlag = False
		' A Value1 of 0 means nothing has been seen yet, so the first nonzero Value2 is taken as
		' it is, even when it is negative. A later 0 input is ignored rather than compared. For
		' example, -3 followed by -5 leaves -3, and a following 0 does not replace it.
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
				If Value2 > Value1 Then
					Value1 = Value2
				End If
			End If
		End If
	End Sub
	
	Public Overrides Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
	End Sub
End Class

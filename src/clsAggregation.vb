''' <summary>
''' Defines the hook methods an aggregation supplies. Base gives a starting value, SingleValue maps
''' one value, Combine merges Value2 into Value1 through ByRef, and Finish post-processes. The
''' underscore-prefixed wrappers let a caller choose at run time whether the hooks of aCallingType
''' or of this instance run. The defaults return empty names, 0, the input unchanged, or do nothing.
''' </summary>
Public Class clsAggregation
    Overridable Function Name() As String
        Return ""
    End Function
    Overridable Function Description() As String
        Return ""
    End Function
    Overridable Function Key() As String
        Return ""
    End Function


    ''' <summary>
    ''' When bUseCallingType is True, aCallingType must not be Nothing or the call throws. Otherwise
    ''' Me.Base runs, which dispatches to a subclass override such as aggSum.Base.
    ''' </summary>
    Public Overloads Function _Base(ByVal bUseCallingType As Boolean, ByRef aCallingType As clsAggregation, ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        If bUseCallingType Then Return aCallingType.Base(bDirection, cCol, bFlag) Else Return Base(bDirection, cCol, bFlag)
    End Function
    ''' <summary>
    ''' The default start value is 0, and subclasses override it with their own identity.
    ''' </summary>
    Overridable Overloads Function Base(ByVal bDirection As ctcDirection, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return 0
    End Function


    ''' <summary>
    ''' Dispatches the same way as _Base. dBaseVal, cCol and bFlag are forwarded, and the ByRef ones
    ''' can be changed by the chosen implementation.
    ''' </summary>
    Public Overloads Function _SingleValue(ByVal bUseCallingType As Boolean, ByRef aCallingType As clsAggregation, ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        If bUseCallingType Then Return aCallingType.SingleValue(bDirection, dBaseVal, cCol, bFlag) Else Return SingleValue(bDirection, dBaseVal, cCol, bFlag)
    End Function
    Overridable Overloads Function SingleValue(ByVal bDirection As ctcDirection, Optional ByVal dBaseVal As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False) As Double
        Return dBaseVal
    End Function


    ''' <summary>
    ''' Value1 and Value2 are passed ByRef through to the chosen Combine, so its result lands in the
    ''' caller's variables.
    ''' </summary>
    Public Overloads Sub _Combine(ByVal bUseCallingType As Boolean, ByRef aCallingType As clsAggregation, ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        If bUseCallingType Then aCallingType.Combine(bDirection, Value1, Value2, Value3, cCol, bFlag) Else Combine(bDirection, Value1, Value2, Value3, cCol, bFlag)
    End Sub
    ''' <summary>
    ''' This default leaves Value1 untouched, so a subclass that does not override it aggregates
    ''' nothing.
    ''' </summary>
    Overridable Overloads Sub Combine(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)

    End Sub


    ''' <summary>
    ''' Dispatches the same way as _Combine, using Finish.
    ''' </summary>
    Public Overloads Sub _Finish(ByVal bUseCallingType As Boolean, ByRef aCallingType As clsAggregation, ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)
        If bUseCallingType Then aCallingType.Finish(bDirection, Value1, Value2, Value3, cCol, bFlag) Else Finish(bDirection, Value1, Value2, Value3, cCol, bFlag)
    End Sub
    Overridable Overloads Sub Finish(ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef cCol As colWeightedList = Nothing, Optional ByRef bFlag As Boolean = False)

    End Sub
End Class

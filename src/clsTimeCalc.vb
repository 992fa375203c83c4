''' <summary>
''' Holds a tree of numeric values where each node keeps an optional single value, a list of child
''' nodes, or both, depending on its ctcType. The String constructor parses a creation string into
''' this node's own settings and m_MaxCount children, each built from the string with the first
''' dimension group removed, so depth follows the number of groups. Queue pushes a value in and
''' returns what is displaced; on multi-level nodes the value passes through the children from last
''' to first. DeQueue takes the oldest value out. AggregateFromQuery reads a
''' "{aggregation:begin:end:levels}" spec, walks a range of positions and recurses into children
''' with the rest of the query, combining results through the clsAggregation found in Aggregations.
''' </summary>
Public Class clsTimeCalc

    Friend Tag As Object

#Region "variables"

    ''' <summary>
    ''' Single value held by the node. m_WithSingle tells a stored 0 apart from no value, and
    ''' readers that check the flag give 0 when it is False.
    ''' </summary>
    Private m_SingleValue As Double = 0
    Private m_WithSingle As Boolean = False

    ''' <summary>
    ''' Chooses how the node stores values. Value tests it as bit flags, while Queue, DeQueue and
    ''' aggregationItr compare it for equality with Auto, List or Single.
    ''' </summary>
    Private m_Type As ctcType

    'Aggreation Pointers
    Private m_Aggregation As clsAggregation

    ''' <summary>
    ''' Aggregation kinds used by the paggregation helpers when they are called with bUseCallingType
    ''' False, one per stage: base, single value, combine, special and finalize.
    ''' </summary>
    Private m_AggregationBase As ctcAggregation = ctcAggregation.Sum
    Private m_AggregationSingle As ctcAggregation = ctcAggregation.Sum
    Private m_AggregationCombine As ctcAggregation = ctcAggregation.Sum
    Private m_AggregationSpecial As ctcAggregation = ctcAggregation.Sum
    Private m_AggregationFinalize As ctcAggregation = ctcAggregation.Sum

    ''' <summary>
    ''' -1 means empty. In Auto mode 0 means only the single value is held, and each further value
    ''' adds one child, so Count is the number of children plus one. In List mode m_Count + 1
    ''' matches the children built or queued.
    ''' </summary>
    Private m_Count As Integer = -1

    ''' <summary>
    ''' In List mode this is the number of children Queue may append before it starts pushing values
    ''' through them, and a negative value means no limit. When positive, the creation string also
    ''' builds exactly this many children.
    ''' </summary>
    Private m_MaxCount As Integer
    ''' <summary>
    ''' Value parsed from this node's dimension spec; children built from a one-level creation
    ''' string start from it.
    ''' </summary>
    Private m_SubDefault As Double
    Private m_Key As String
    Private m_Level As Integer

    ''' <summary>
    ''' Revolving mode: an Auto node keeps one value, and each Queue returns the one it replaced.
    ''' </summary>
    Private m_AutoQue As Boolean = False

    Private m_List As List(Of clsTimeCalc)
    ''' <summary>
    ''' Number of dimension groups that follow this node's own group in the creation string. Above
    ''' 0, Queue forwards values to the children instead of storing them.
    ''' </summary>
    Private m_LevelsBelow As Integer

#End Region



    Public ReadOnly Property List() As List(Of clsTimeCalc)
        Get
            Return m_List
        End Get
    End Property

    Public Property LevelsBelow() As Integer
        Get
            Return m_LevelsBelow
        End Get
        Set(ByVal value As Integer)
            m_LevelsBelow = value
        End Set
    End Property

    Public Property AutoQue() As Boolean
        Get
            Return m_AutoQue
        End Get
        Set(ByVal value As Boolean)
            m_AutoQue = value
        End Set
    End Property

    ''' <summary>
    ''' Reports m_Count + 1, so an empty node gives 0.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return m_Count + 1
        End Get
    End Property

    Public Property Key() As String
        Get
            Return m_Key
        End Get
        Set(ByVal value As String)
            m_Key = value
        End Set
    End Property

    Public Property Level() As Integer
        Get
            Return m_Level
        End Get
        Set(ByVal value As Integer)
            m_Level = value
        End Set
    End Property

#Region "properties"
    Public Property SubDefault() As Double
        Get
            Return m_SubDefault
        End Get
        Set(ByVal value As Double)
            m_SubDefault = value
        End Set
    End Property

    Public Property MaxCount() As Integer
        Get
            Return m_MaxCount
        End Get
        Set(ByVal value As Integer)
            m_MaxCount = value
        End Set
    End Property

    Public Property Aggregation() As clsAggregation
        Get
            Return m_Aggregation
        End Get
        Set(ByVal value As clsAggregation)
            m_Aggregation = value
        End Set
    End Property

    Public Property AggregationBase() As ctcAggregation
        Get
            Return m_AggregationBase
        End Get
        Set(ByVal value As ctcAggregation)
            m_AggregationBase = value
        End Set
    End Property

    Public Property AggregationSingle() As ctcAggregation
        Get
            Return m_AggregationSingle
        End Get
        Set(ByVal value As ctcAggregation)
            m_AggregationSingle = value
        End Set
    End Property

    Public Property AggregationCombine() As ctcAggregation
        Get
            Return m_AggregationCombine
        End Get
        Set(ByVal value As ctcAggregation)
            m_AggregationCombine = value
        End Set
    End Property

    Public Property AggregationSpecial() As ctcAggregation
        Get
            Return m_AggregationSpecial
        End Get
        Set(ByVal value As ctcAggregation)
            m_AggregationSpecial = value
        End Set
    End Property

    Public Property AggregationFinalize() As ctcAggregation
        Get
            Return m_AggregationFinalize
        End Get
        Set(ByVal value As ctcAggregation)
            m_AggregationFinalize = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Index selects a child, whose own single value is read through index -1. Because -1 is never
    ''' in range, it is also the way to reach this node's single value. An out-of-range index falls
    ''' back to the single value in Auto or Single mode, or to 0 when none is held.
    ''' </summary>
    Default Public Property Value(ByVal index As Integer) As Double
        Get
            If m_List IsNot Nothing Then
                If (m_List.Count >= (index + 1)) And (index >= 0) And ((m_Type = ctcType.Auto) Or (m_Type And ctcType.List)) Then
                    Return m_List(index).Value(-1)
                ElseIf ((m_Type = ctcType.Auto) Or (m_Type And ctcType.Single)) And (m_WithSingle) Then
                    Return m_SingleValue
                Else
                    Return 0
                End If
            ElseIf ((m_Type = ctcType.Auto) Or (m_Type And ctcType.Single)) And (m_WithSingle) Then
                Return m_SingleValue
            Else
                Return 0
            End If
        End Get
        Set(ByVal newValue As Double)
            ' Writing through an out-of-range index stores the single value and marks it present,
            ' so Value(-1) = x fills a leaf.
            If m_List IsNot Nothing Then
                If (m_List.Count >= (index + 1)) And (index >= 0) And ((m_Type = ctcType.Auto) Or (m_Type And ctcType.List)) Then
                    m_List.Item(index).Value(-1) = newValue
                ElseIf (m_Type = ctcType.Auto) Or (m_Type And ctcType.Single) Then
                    m_SingleValue = newValue
                    m_WithSingle = True
                End If
            ElseIf (m_Type = ctcType.Auto) Or (m_Type And ctcType.Single) Then
                m_SingleValue = newValue
                m_WithSingle = True
            End If
        End Set
    End Property

#Region "Aggregate"

    ''' <summary>
    ''' Spec fields may be empty or missing; the defaults are SUM, BEG (-2), END (-1) and 0 levels.
    ''' PullFirst strips the spec from sQuery, so what remains is handed on to the children.
    ''' </summary>
    Public Function AggregateFromQuery(ByVal sQuery As String) As Double
        '"{aType:begin:end:lvls}"
        Dim sCS As String = "", sTS() As String, sTI As String = "", iNo As Integer = 0
        Dim sAS As String = "", sAX As String
        Dim iBegin As Integer, iEnd As Integer, iRemain As Integer
        sAX = "SUM"

        iBegin = -2
        iEnd = -1
        iRemain = 0

        sCS = PullFirst(sQuery, "{", "}")
        sTS = SafeSplit(sCS, ":")
        For Each sTI In sTS
            Select Case iNo
                Case 0
                    'Aggregation
                    If sTI.Length > 0 Then sAX = sTI
                Case 1
                    'begin:
                    If sTI.ToUpper = "BEG" Then
                        iBegin = -2
                    ElseIf sTI.ToUpper = "END" Then
                        iBegin = -1
                    Else
                        ' Any other text must be a whole number. -2 and -1 carry the same meaning
                        ' as BEG and END in aggregationPos.
                        iBegin = CInt(sTI)
                    End If
                Case 2
                    'end:
                    If sTI.ToUpper = "BEG" Then
                        iEnd = -2
                    ElseIf sTI.ToUpper = "END" Then
                        iEnd = -1
                    Else
                        iEnd = CInt(sTI)
                    End If
                Case 3
                    'levels to go down
                    If sTI = "complete" Then
                        iRemain = -1
                    Else
                        iRemain = CInt(sTI)
                    End If
            End Select
            iNo += 1
        Next
        ' One level is spent at this node. When levels remain, or on -1, the spec is rebuilt with
        ' numbers and put back in front of the query so children use it too; otherwise children
        ' read the next spec in the query. Example: "{MEAN:0:END:2}x" gives children
        ' "{MEAN:0:-1:1}x", and they pass on only "x".
        If iRemain > 0 Then iRemain -= 1
        If (iRemain > 0) Or (iRemain < 0) Then
            sCS = "{" & sAX & ":" & iBegin & ":" & iEnd & ":" & iRemain & "}"
            sAS = sCS & sQuery
        Else
            sAS = sQuery
        End If
        ' An unknown aggregation name gives Nothing from AggregationFromString.
        Return Me.aggregationItr(AggregationFromString(sAX), sAS, iBegin, iEnd, iRemain)
    End Function


    ''' <summary>
    ''' Moves iI one step and returns True once it has passed the bound in the step's direction:
    ''' below iTL when stepping down, above iTH otherwise. Positions still within bounds, and any
    ''' error through ERRL, return False.
    ''' </summary>
    Private Function getItr(ByRef iI As Integer, iTL As Integer, iTH As Integer, iStep As Integer) As Boolean
        On Error GoTo ERRL
        iI += iStep
        If iStep < 0 Then
            If iI < iTL Then Return True
        Else
            If iI > iTH Then Return True
        End If
ERRL:
        Return False
    End Function

    ''' <summary>
    ''' Gives the starting value of an aggregation, which is 0 for every kind.
    ''' </summary>
    Private Function paggregationBase(ByVal aType As ctcAggregation, ByVal bUseCallingType As Boolean, ByVal bDirection As ctcDirection, Optional ByRef bFlag As Boolean = False) As Double
        If bUseCallingType = False Then
            aType = m_AggregationBase
        End If
        Select Case aType
            Case ctcAggregation.Close

                paggregationBase = 0
            Case ctcAggregation.Distinct

                paggregationBase = 0
            Case ctcAggregation.High

                paggregationBase = 0
            Case ctcAggregation.Low

                paggregationBase = 0
            Case ctcAggregation.Mean

                paggregationBase = 0
            Case ctcAggregation.Median

                paggregationBase = 0
            Case ctcAggregation.Mode

                paggregationBase = 0
            Case ctcAggregation.Multiply

                paggregationBase = 0
            Case ctcAggregation.Open

                paggregationBase = 0
            Case ctcAggregation.RunningAverage

                paggregationBase = 0
            Case ctcAggregation.RunningCubes

                paggregationBase = 0
            Case ctcAggregation.RunningSquares

                paggregationBase = 0
            Case ctcAggregation.Sum

                paggregationBase = 0
            Case ctcAggregation.SumOfCubes

                paggregationBase = 0
            Case ctcAggregation.SumOfSquares

                paggregationBase = 0
            Case ctcAggregation.Undefined

                paggregationBase = 0
        End Select
    End Function

    ''' <summary>
    ''' Distinct counts 1, so each held value adds one to a distinct total. Every other kind returns
    ''' the single value itself, and a node without one gives 0.
    ''' </summary>
    Private Function paggregationSingleValue(ByVal aType As ctcAggregation, ByVal bUseCallingType As Boolean, ByVal bDirection As ctcDirection, Optional ByRef bFlag As Boolean = False) As Double
        If bUseCallingType = False Then
            aType = m_AggregationSingle
        End If

        If Not m_WithSingle Then
            Return 0
        Else
            Select Case aType
                Case ctcAggregation.Close

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.Distinct

                    paggregationSingleValue = 1
                Case ctcAggregation.High

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.Low

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.Mean

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.Median

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.Mode

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.Multiply

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.Open

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.RunningAverage

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.RunningCubes

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.RunningSquares

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.Sum

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.SumOfCubes

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.SumOfSquares

                    paggregationSingleValue = m_SingleValue
                Case ctcAggregation.Undefined

                    paggregationSingleValue = m_SingleValue
            End Select
        End If
    End Function

    ''' <summary>
    ''' Value1 is the running result, Value2 the incoming value and Value3 a counter for Mean. A 0
    ''' on either side is treated as absent: the other side is kept, Value3 is set to 1 and no
    ''' aggregation is applied. Running kinds set bFlag so paggregationSpecial halves the result.
    ''' Example for Mean with 3 then 5: Value1 becomes 3 with Value3 1, then 8 with Value3 2, and
    ''' paggregationFinalize gives 4.
    ''' </summary>
    Private Sub paggregationCombine(ByVal aType As ctcAggregation, ByVal bUseCallingType As Boolean, ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef bFlag As Boolean = False)
        If bUseCallingType = False Then
            aType = m_AggregationCombine
        End If
        bFlag = False
        If Value1 = 0 Then
            If Value2 = 0 Then
                Value1 = 0
            Else
                Value1 = Value2
                Value3 = 1
            End If
        Else
            If Value2 = 0 Then
                Value1 = Value1
                Value3 = 1
            Else
                Select Case aType
                    ' Close, Median, Mode, Open and Undefined leave Value1 as it is.
                    Case ctcAggregation.Close
                    Case ctcAggregation.Distinct
                        Value1 = Value1 + Value2
                    Case ctcAggregation.High
                        If Value2 > Value1 Then Value1 = Value2
                    Case ctcAggregation.Low
                        If Value2 < Value1 Then Value1 = Value2
                    Case ctcAggregation.Mean
                        Value1 += Value2
                        If Value3 > 0 Then
                            Value3 += 1
                        Else
                            Value3 = 2
                        End If
                    Case ctcAggregation.Median
                    Case ctcAggregation.Mode
                    Case ctcAggregation.Multiply
                        Value1 *= Value2
                    Case ctcAggregation.Open
                    Case ctcAggregation.RunningAverage
                        Value1 += Value2
                        bFlag = True
                    Case ctcAggregation.RunningCubes
                        Value1 += Math.Pow(Value2, 3)
                        bFlag = True
                    Case ctcAggregation.RunningSquares
                        Value1 += Math.Pow(Value2, 2)
                        bFlag = True
                    Case ctcAggregation.Sum
                        Value1 += Value2
                    Case ctcAggregation.SumOfCubes
                        Value1 += Math.Pow(Value2, 3)
                    Case ctcAggregation.SumOfSquares
                        Value1 += Math.Pow(Value2, 2)
                    Case ctcAggregation.Undefined
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs after all values are combined. For the running kinds it halves a nonzero result when
    ''' paggregationCombine set bFlag, and it leaves every other kind unchanged.
    ''' </summary>
    Private Sub paggregationSpecial(ByVal aType As ctcAggregation, ByVal bUseCallingType As Boolean, ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef bFlag As Boolean = False)
        If bUseCallingType = False Then
            aType = m_AggregationSpecial
        End If
        'Execute anytime, after all values have been combined.
        If Value1 = 0 Then
        Else
            Select Case aType
                Case ctcAggregation.Close
                Case ctcAggregation.Distinct
                Case ctcAggregation.High
                Case ctcAggregation.Low
                Case ctcAggregation.Mean
                Case ctcAggregation.Median
                Case ctcAggregation.Mode
                Case ctcAggregation.Multiply
                Case ctcAggregation.Open
                Case ctcAggregation.RunningAverage
                    If bFlag Then Value1 /= 2
                Case ctcAggregation.RunningCubes
                    If bFlag Then Value1 /= 2
                Case ctcAggregation.RunningSquares
                    If bFlag Then Value1 /= 2
                Case ctcAggregation.Sum
                Case ctcAggregation.SumOfCubes
                Case ctcAggregation.SumOfSquares
                Case ctcAggregation.Undefined
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Mean divides the summed Value1 by the count in Value3, so 8 over 2 gives 4. A zero result is
    ''' left as 0, so Value3 is not used as a divisor in that case.
    ''' </summary>
    Private Sub paggregationFinalize(ByVal aType As ctcAggregation, ByVal bUseCallingType As Boolean, ByVal bDirection As ctcDirection, ByRef Value1 As Double, ByRef Value2 As Double, Optional ByRef Value3 As Double = 0, Optional ByRef bFlag As Boolean = False)
        If bUseCallingType = False Then
            aType = m_AggregationFinalize
        End If
        If Value1 = 0 Then
            'Nothing to finalize for an empty result.
        Else
            Select Case aType
                Case ctcAggregation.Close
                Case ctcAggregation.Distinct
                Case ctcAggregation.High
                Case ctcAggregation.Low
                Case ctcAggregation.Mean
                    Value1 /= Value3
                Case ctcAggregation.Median
                Case ctcAggregation.Mode
                Case ctcAggregation.Multiply
                Case ctcAggregation.Open
                Case ctcAggregation.RunningAverage
                Case ctcAggregation.RunningCubes
                Case ctcAggregation.RunningSquares
                Case ctcAggregation.Sum
                Case ctcAggregation.SumOfCubes
                Case ctcAggregation.SumOfSquares
                Case ctcAggregation.Undefined
            End Select
        End If
    End Sub

    Private Sub aggregationPos(ByRef pos As Integer)
        ' -2 (BEG) maps to 0 and -1 (END) to m_List.Count, or one past it in Auto mode, where
        ' position 0 is the single value. Other negatives, and positions past the list, fall back
        ' to 0.
        If pos = -2 Then
            pos = 0
        ElseIf pos = -1 Then
            If m_List IsNot Nothing Then
                pos = m_List.Count + IIf(m_Type = ctcType.Auto, 1, 0)
            Else
                pos = 0
            End If
        ElseIf (pos < 0) Or (m_List Is Nothing OrElse pos > m_List.Count) Then
            pos = 0
        End If
    End Sub

    ''' <summary>
    ''' In Auto mode position 0 is the single value and position k is m_List(k - 1); in List mode
    ''' position k is m_List(k). Each child is aggregated through its own AggregateFromQuery with
    ''' sQuery, and nonzero results are folded in with aAgg.Combine before aAgg.Finish. An empty
    ''' node (m_Count -1), or a type other than exactly Auto, List or Single, gives 0.
    ''' </summary>
    Private Function aggregationItr(ByRef aAgg As clsAggregation, ByVal sQuery As String, ByVal iStart As Integer, ByVal iEnd As Integer, ByVal iDepth As Integer) As Double
        Dim iI As Integer, iIE As Integer, eDirection As ctcDirection, bStuffExists As Boolean, cCol As colWeightedList
        Dim dResult As Double = 0, dTC As Double = 0, bDistinct As Boolean = False, dDistinctTotal As Double = 0, bFlag As Boolean = False
        aggregationPos(iStart)
        aggregationPos(iEnd)
        iI = iStart
        iIE = iEnd
        ' Equal start and end count as Forward.
        If iStart <= iEnd Then
            eDirection = ctcDirection.Forward
        Else
            eDirection = ctcDirection.Backward
        End If

        If m_Count >= 0 Then
            If m_Type = ctcType.Auto Then
                If m_List.Count > 0 Then
                    iI = iStart
                    ' Going backward, the start is one past the last wanted position, so it is
                    ' stepped down first. Example in Auto with two children and a single value:
                    ' END to BEG gives start 3 and end 0, and visits 2, 1 and 0.
                    If eDirection = ctcDirection.Backward Then iI -= 1
                    dResult = aAgg.Base(eDirection, cCol, bFlag)
                    ' The loop body runs at least once, even when start equals end.
                    Do
                        If dResult <> 0 Then bDistinct = True
                        If iI > 0 Then
                            dTC = m_List(iI - 1).AggregateFromQuery(sQuery)
                        Else
                            dTC = aAgg.SingleValue(eDirection, IIf(m_WithSingle, m_SingleValue, Nothing), cCol, bFlag)
                        End If
                        If dTC <> 0 Then
                            aAgg.Combine(eDirection, dResult, dTC, dDistinctTotal, cCol, bFlag)
                        End If
                        If eDirection = ctcDirection.Backward Then
                            iI -= 1
                        Else
                            iI += 1
                        End If
                    Loop Until IIf(eDirection = ctcDirection.Backward, iI < iEnd, iI >= iEnd)
                    aAgg.Finish(eDirection, dResult, dTC, dDistinctTotal, cCol, bFlag)
                ElseIf m_WithSingle Then
                    dResult = aAgg.SingleValue(eDirection, IIf(m_WithSingle, m_SingleValue, Nothing), cCol, bFlag)
                End If
            ElseIf m_Type = ctcType.List Then
                If m_List.Count > 0 Then
                    iI = iStart
                    If eDirection = ctcDirection.Backward Then iI -= 1
                    dResult = aAgg.Base(eDirection, cCol, bFlag)
                    Do
                        If dResult <> 0 Then bDistinct = True
                        ' List positions are used directly, so a forward END bound of m_List.Count
                        ' ends at the last child.
                        dTC = m_List(iI).AggregateFromQuery(sQuery)
                        If dTC <> 0 Then
                            aAgg.Combine(eDirection, dResult, dTC, dDistinctTotal, cCol, bFlag)
                        End If
                        If eDirection = ctcDirection.Backward Then
                            iI -= 1
                        Else
                            iI += 1
                        End If
                    Loop Until IIf(eDirection = ctcDirection.Backward, iI < iEnd, iI >= iEnd)
                    aAgg.Finish(eDirection, dResult, dTC, dDistinctTotal, cCol, bFlag)
                End If
            ElseIf m_Type = ctcType.Single Then
                If m_WithSingle Then
                    dResult = aAgg.SingleValue(eDirection, IIf(m_WithSingle, m_SingleValue, Nothing), cCol, bFlag)
                End If
            End If
        End If

        Return dResult
    End Function
#End Region

#Region "Queues"
    ''' <summary>
    ''' Removes all children and marks the single value absent, returning m_Count to -1 as for a new
    ''' node.
    ''' </summary>
    Public Sub Clear()
        If m_List IsNot Nothing Then m_List.Clear()
        m_Count = -1
        m_WithSingle = False
    End Sub

    ''' <summary>
    ''' Takes out the oldest value and returns it, or 0 when the node is empty. In Auto the single
    ''' value is the oldest: it is returned, the first child's value moves into its place and that
    ''' child is removed. So after queuing 5 then 7, DeQueue returns 5 and leaves 7 as the single
    ''' value.
    ''' </summary>
    Public Function DeQueue() As Double
        Dim dOv As Double = 0

        If m_Count > 0 Then
            If m_Type = ctcType.Auto Then
                dOv = Value(-1)
                m_SingleValue = m_List(0).Value(-1)
                m_List.Remove(m_List(0))
                m_Count -= 1
            ElseIf m_Type = ctcType.List Then
                dOv = m_List(0).Value(-1)
                m_List.Remove(m_List(0))
                m_Count -= 1
            ElseIf m_Type = ctcType.Single Then
                dOv = Value(-1)
                m_Count = -1
                'perhaps throw an error
            Else
                Return 0
            End If
        ElseIf m_Count = 0 Then
            ' With only the single value held, the node is marked empty and loses that value.
            If (m_Type = ctcType.Auto) Or (m_Type = ctcType.Single) Then
                dOv = Value(-1)
                m_Count = -1
                m_WithSingle = False
            ElseIf m_Type = ctcType.List Then
                dOv = m_List(0).Value(-1)
                m_List.Remove(m_List(0))
                m_Count -= 1
            Else
                Return 0
            End If
        Else
            Return 0
        End If
        Return dOv
    End Function

    ''' <summary>
    ''' Returns the value that falls out, or 0 when nothing is displaced.
    ''' </summary>
    Public Function Queue(ByVal value As Double) As Double
        Dim iI As Integer, dOv As Double
        ' On a multi-level node the value enters the last child, and whatever each child returns
        ' is passed to the child before it. The first child's output is returned.
        If LevelsBelow > 0 Then
            If m_List.Count > 0 Then
                dOv = value
                For iI = m_List.Count - 1 To 0 Step -1
                    dOv = m_List(iI).Queue(dOv)
                Next iI
            End If
        ElseIf m_Type = ctcType.Auto Then
            ' In revolving mode a second value is appended and the oldest is dequeued at once, so
            ' the node holds one value: queuing 5 then 7 returns 0 and then 5, leaving 7.
            If m_AutoQue Then
                'revolving!!!
                If m_Count >= 0 Then
                    ' Each later value is wrapped in its own Auto child, whose constructor stores
                    ' it as that child's single value; a 0 gives a child without a value.
                    m_List.Add(New clsTimeCalc(value, ctcType.Auto))
                    m_Count += 1
                Else
                    m_SingleValue = value
                    m_WithSingle = True
                    m_Count = 0
                End If
                If m_Count > 0 Then
                    Return DeQueue()
                End If
            Else
                ' Without revolving, an Auto node only grows and returns 0.
                If m_Count >= 0 Then
                    m_List.Add(New clsTimeCalc(value, ctcType.Auto))
                    m_Count += 1
                Else
                    m_SingleValue = value
                    m_WithSingle = True
                    m_Count = 0
                End If
            End If
        ElseIf m_Type = ctcType.Single Then
            ' A Single node replaces its value and returns the previous number held in
            ' m_SingleValue.
            dOv = m_SingleValue
            m_SingleValue = value
            m_WithSingle = True
            m_Count = 0
        ElseIf m_Type = ctcType.List Then
            ' A negative m_MaxCount means no limit. While there is room, a new Single child is
            ' appended and 0 returned. Once full, the value is pushed through the children as for
            ' multi-level nodes.
            If (m_Count + 1 < m_MaxCount) Or (m_MaxCount < 0) Then
                m_List.Add(New clsTimeCalc(value, ctcType.Single))
                m_Count += 1
                dOv = 0
            Else
                dOv = value
                For iI = m_List.Count - 1 To 0 Step -1
                    dOv = m_List(iI).Queue(dOv)
                Next iI
            End If
        End If
        Return dOv
    End Function
#End Region

#Region "aggregates"
    ''' <summary>
    ''' Looks the name up in Aggregations by its upper-case form; an unknown name gives Nothing.
    ''' </summary>
    Private Function AggregationFromString(ByVal sAS As String) As clsAggregation
        If Aggregations.ContainsKey(sAS.ToUpper) Then
            Return Aggregations(sAS.ToUpper)
        Else
            Return Nothing
        End If
    End Function

    Private Function AggregationToString(ByVal aAgg As clsAggregation) As String
        Return aAgg.Key
    End Function
#End Region

#Region "Chop Chomp ChopChomp"
    ''' <summary>
    ''' Drops the first character; strings of length 2 or less become empty.
    ''' </summary>
    Private Sub Chop(ByRef s As String)
        If s.Length > 2 Then
            s = s.Substring(1, s.Length - 1)
        Else
            s = ""
        End If
    End Sub
    ''' <summary>
    ''' Drops the last character, with the same rule for short strings.
    ''' </summary>
    Private Sub Chomp(ByRef s As String)
        If s.Length > 2 Then
            s = s.Substring(0, s.Length - 1)
        Else
            s = ""
        End If
    End Sub
    ''' <summary>
    ''' Drops the first and last character, so "[day]" gives "day"; "{}" and anything shorter become
    ''' empty.
    ''' </summary>
    Private Sub ChopChomp(ByRef s As String)
        If s.Length > 2 Then
            s = s.Substring(1, s.Length - 2)
        Else
            s = ""
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Returns the text before the first sSuf without its leading character, whatever that
    ''' character is, and removes that text and the sSuf from sString. Example: "{a:b}{c}" returns
    ''' "a:b" and leaves "{c}".
    ''' </summary>
    Private Function PullFirst(ByRef sString As String, ByVal sPre As String, ByVal sSuf As String) As String
        Dim buffer() As String, piv As Integer, cpnt As Integer, delims As Integer
        buffer = Split(sString, sSuf, -1, CompareMethod.Binary)
        piv = 1
        delims = UBound(buffer)
        If delims >= piv Then
            Do
                ' A piece holding a "[" with no "]" after it is joined to the next piece with sSuf
                ' restored, so a sSuf inside square brackets does not end the group. Example:
                ' "{x[}]}y" splits into "{x[", "]" and "y"; after joining, the result is "x[}]"
                ' and "y" is left.
                cpnt = InStrRev(buffer(piv - 1), "[", , CompareMethod.Text)
                If cpnt > 0 Then
                    If InStr(cpnt, buffer(piv - 1), "]", CompareMethod.Text) < cpnt Then
                        buffer(piv - 1) = buffer(piv - 1) & sSuf & buffer(piv)
                        ' Array.Copy shifts the later pieces left over the consumed one. delims
                        ' tracks the live end because the array itself is not shrunk here.
                        If delims > piv Then Array.Copy(buffer, piv + 1, buffer, piv, delims - piv)
                        delims -= 1
                        ' The joined piece is checked again, for another sSuf in the brackets.
                        piv -= 1
                    End If
                End If
                piv += 1
            Loop While piv <= delims
        End If
        If buffer(0).Length > 1 Then
            PullFirst = buffer(0).Substring(1, buffer(0).Length - 1)
        Else
            PullFirst = ""
        End If
        ' Skips the group and one more character, which is sSuf when it is one character long, as
        ' "}" is here.
        If sString.Length > 0 Then sString = sString.Substring(buffer(0).Length + 1)
    End Function

    ''' <summary>
    ''' Splits sString on sSplitString but keeps a separator that sits inside square brackets,
    ''' joining pieces as PullFirst does. Example: "a:[b:c]:d" on ":" gives "a", "[b:c]" and "d".
    ''' With bChomp the text before the first separator is discarded.
    ''' </summary>
    Private Function SafeSplit(ByRef sString As String, ByVal sSplitString As String, Optional ByVal bChomp As Boolean = False) As String()
        Dim buffer() As String, piv As Integer, cpnt As Integer, delims As Integer
        buffer = Split(sString, sSplitString, -1, CompareMethod.Binary)
        piv = 1
        delims = UBound(buffer)


        If bChomp And delims >= piv Then
            Array.Copy(buffer, 1, buffer, 0, delims)
            delims -= 1
        End If
        If delims >= piv Then
            Do
                cpnt = InStrRev(buffer(piv - 1), "[", , CompareMethod.Text)
                If cpnt >= 0 Then
                    If InStr(cpnt + 1, buffer(piv - 1), "]", CompareMethod.Text) < cpnt Then
                        buffer(piv - 1) = buffer(piv - 1) & sSplitString & buffer(piv)
                        If delims > piv Then Array.Copy(buffer, piv + 1, buffer, piv, delims - piv)
                        delims -= 1
                        ' The joined piece is checked again, for another sSplitString in the brackets.
                        piv -= 1
                    End If
                End If
                piv += 1
            Loop While piv <= delims
        End If
        ' Trims the array to the pieces left after joining and chomping.
        ReDim Preserve buffer(delims)
        SafeSplit = buffer
    End Function

    ''' <summary>
    ''' Reads one dimension spec: a bracketed key, a comma list of type words, an optional max
    ''' count, the starting value and an aggregation name. Example: "[h]:list:24:nothing:SUM" gives
    ''' key "h", List type, max count 24, no single value and SUM. "[m]:single:0:SUM" has no count
    ''' and gives a single value of 0.
    ''' </summary>
    Private Sub ParseMs(ByVal tS As String, ByRef mOf As clsTimeCalc)
        ' {vals}:type[,aixu...]:
        Dim sO() As String, sF() As String, iI As Integer = 0, Value As Double
        sO = SafeSplit(tS, ":")
        ChopChomp(sO(iI))
        mOf.m_Key = sO(iI)
        iI += 1
        sF = SafeSplit(sO(iI), ",")
        ' Type words are applied in order, so the last known one wins. Unknown words are ignored,
        ' and an empty list leaves Auto.
        mOf.m_Type = ctcType.Auto
        For Each s As String In sF
            'AutoQueue
            Select Case s.ToUpper
                Case "REVOLVING"
                    mOf.m_AutoQue = True
                    ' REVOLVING depends on m_LevelsBelow, which ParseCreationString sets before
                    ' parsing the node's own spec.
                    mOf.m_Type = IIf(mOf.m_LevelsBelow > 0, ctcType.List, ctcType.Single)
                Case "AUTO"
                    mOf.m_Type = ctcType.Auto
                Case "LIST"
                    mOf.m_Type = ctcType.List
                Case "SINGLE"
                    mOf.m_Type = ctcType.Single
            End Select
        Next
        ' The max count field is read in the five-field form and when the text splits into more
        ' than eight fields (four more aggregation fields); otherwise the third field is the value.
        If UBound(sO) = 4 Or UBound(sO) > 7 Then
            iI += 1
            mOf.m_MaxCount = CInt(sO(iI))
        End If
        iI += 1
        ' The comparison is case-sensitive. An empty or "nothing" value leaves the node without a
        ' single value.
        If (sO(iI) = "") Or (sO(iI) = "nothing") Then
            Value = 0
            mOf.m_WithSingle = False
        Else
            Value = CDbl(sO(iI))
            mOf.m_WithSingle = True
        End If
        ' The same number seeds both the single value and the default for children, even when it
        ' is marked absent.
        mOf.m_SubDefault = Value
        mOf.m_SingleValue = Value
        iI += 1
        mOf.m_Aggregation = AggregationFromString(sO(iI))
    End Sub

    Public Function DisplayStructure(Optional ByVal levelsAbove As Integer = 0) As String
        Dim sR As String = "", sT As String = "", iI As Integer, dIV As Double = 0
        iI = levelsAbove
        Do
            sT &= vbTab
            iI -= 1
        Loop While iI >= 0

        If m_LevelsBelow < 1 Then
            sR = "$" & m_Key & "{" & IIf(m_SingleValue = 0, "[T]", "[F]") & IIf(m_WithSingle, m_SingleValue, "Nothing") & "}"
        Else
            If (m_List.Count > 0) Then
                sR &= "@" & m_Key & "[" & m_LevelsBelow & "](" & m_List.Count & ")" & IIf(m_LevelsBelow > 1, vbCrLf, "") & IIf(m_LevelsBelow < 2, vbTab & vbTab & vbTab & "|" & vbTab, "")
                For iI = m_List.Count - 1 To 0 Step -1
                    sR &= IIf(m_LevelsBelow > 1, sT, "") & vbTab & m_List(iI).DisplayStructure(levelsAbove + 1)
                Next
                sR &= vbCrLf
            Else
                sR &= "%" & m_Key & "{" & IIf(m_WithSingle, m_SingleValue, "Nothing") & "}"
            End If
        End If
        Return sR
    End Function

    ''' <summary>
    ''' Builds an empty node of the given type with an empty child list.
    ''' </summary>
    Public Sub New(Optional ByVal type As ctcType = ctcType.Auto)
        m_Type = type
        m_List = New List(Of clsTimeCalc)
    End Sub

    ''' <summary>
    ''' Builds a node and its children from a creation string; iLevel records the node's depth.
    ''' </summary>
    Public Sub New(ByVal CreationString As String, Optional ByVal iLevel As Integer = 0)
        m_List = New List(Of clsTimeCalc)
        m_Level = iLevel
        ParseCreationString(CreationString, True)
    End Sub

    ''' <summary>
    ''' A nonzero value is stored through Queue, so for Auto or Single it becomes the single value,
    ''' while 0 leaves the node without one. Single nodes get no child list.
    ''' </summary>
    Public Sub New(ByVal value As Double, Optional ByVal type As ctcType = ctcType.Auto)
        m_Type = type
        If type <> ctcType.Single Then m_List = New List(Of clsTimeCalc)
        If value <> 0 Then
            Queue(value)
        Else
            m_SingleValue = 0
            m_WithSingle = False
        End If
    End Sub

    ''' <summary>
    ''' Tokens are separated by spaces outside square brackets. A "DIMINSIONS=" token supplies this
    ''' node's spec from its first {...} group, and the remaining groups, with any AUTOQUEUE flag
    ''' seen, form the creation string sSNC that children receive. When m_MaxCount is positive, that
    ''' many children are built: leaves from the next group when one group remains, or full nodes
    ''' from sSNC for deeper levels.
    ''' </summary>
    Private Sub ParseCreationString(ByRef sCS As String, ByVal bRemoveDiminsion As Boolean)
        Dim sFS() As String, sE() As String, sSNC As String = ""
        Dim iI As Integer, mOG As clsTimeCalc, sTS As String, sTK As String, sSD As String, sTD() As String
        sFS = SafeSplit(sCS, " ")
        For Each s As String In sFS
            If sSNC.Length > 0 Then
                sSNC &= " "
            End If
            sE = SafeSplit(s, "=")
            If UBound(sE) > LBound(sE) Then
                sTK = sE(LBound(sE)).ToUpper
                If sTK = "DIMINSIONS" Then
                    ' PullFirst also removes the first group from sE(1), so sTD counts only the
                    ' groups below this node, and bChomp drops the text before the first "{".
                    ' Example: "{[h]:list:24:nothing:SUM}{[m]:single:0:SUM}" gives this node
                    ' "[h]:list:24:nothing:SUM" and one level below.
                    sSD = PullFirst(sE(1), "{", "}")
                    sTD = SafeSplit(sE(1), "{", True)
                    m_LevelsBelow = UBound(sTD) - LBound(sTD) + 1
                    If m_LevelsBelow = 1 Then sTS = sE(1)
                    ' ParseMs runs afterwards, and its type words override the type chosen here.
                    If m_LevelsBelow > 1 Then
                        'if aix = 1 then no list.
                        m_Type = ctcType.List
                    Else
                        m_Type = ctcType.Single
                    End If
                    If sSNC.Length > 0 Then
                        sSNC &= " "
                    End If
                    If UBound(sE) > 0 Then
                        If sE(1).Length > 0 Then
                            ' Children receive the creation string without this node's group, so
                            ' each level down has one group fewer.
                            sSNC &= "DIMINSIONS=" & sE(1)
                            ParseMs(sSD, Me)
                        End If
                    End If

                End If
            Else
                Select Case s.ToUpper
                    Case Is = "AUTOQUEUE"
                        m_AutoQue = True
                        If sSNC.Length > 0 Then
                            sSNC &= " "
                        End If
                        sSNC &= "AUTOQUEUE"
                End Select
            End If
        Next
        iI = 1
        ' m_Count is set to m_MaxCount - 1 so that Count equals the number of children built.
        If m_MaxCount > 0 Then
            If m_LevelsBelow < 2 Then
                ChopChomp(sTS)
                Do
                    ' Each leaf starts from this node's m_SubDefault and is then overwritten by
                    ' its own spec. m_Count 0 marks it as holding a value.
                    mOG = New clsTimeCalc(m_SubDefault, ctcType.Single)
                    ParseMs(sTS, mOG)
                    mOG.m_Count = 0
                    m_List.Add(mOG)
                    iI += 1
                Loop While iI <= m_MaxCount
                m_Count = m_MaxCount - 1
            Else
                Do
                    mOG = New clsTimeCalc(sSNC, m_Level + 1)
                    m_List.Add(mOG)
                    iI += 1
                Loop While iI <= m_MaxCount
                m_Count = m_MaxCount - 1
            End If
        End If

        ' With bRemoveDiminsion, sCS is replaced by the reduced form in sSNC.
        If bRemoveDiminsion Then
            sCS = sSNC
        End If
    End Sub
End Class

''' <summary>
''' Node types of clsTimeCalc: bit 1 lets a node hold children, bit 2 a single value; Auto allows
''' both.
''' </summary>
Public Enum ctcType
    Auto = 0
    List = 1
    [Single] = 2
End Enum

Public Enum ctcAggregation
    Undefined
    Close
    Distinct
    High
    Low
    Mean
    Median
    Mode
    Multiply
    Open
    RunningAverage
    RunningCubes
    RunningSquares
    Sum
    SumOfCubes
    SumOfSquares
End Enum

Public Enum ctcDirection
    Forward
    Backward
End Enum

Public Enum cmsState
    Disconnected
    Connecting
    Connected
End Enum

Public Enum cmsDataState
    Offline
    StandBy
    Loading
    Ready
End Enum

Public Enum ctlRole
    Link
    Listener
End Enum

Public Enum ctlPolarity
    Null
    [In]
    Out
End Enum

Public Enum ctlState
    Starting
    Running
    [Error]
    Plunge
    ShuttingDownBegin
    ShuttingDown
    ShuttingDownQuery
    Offline
End Enum

Public Enum ctlStartAction
    Unknown
    Accept
    Connect
    Listen
End Enum

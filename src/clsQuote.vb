' Holds one price bar: a timestamp, open, close, high and low prices, and volume. SetAll fills
' every field and passes the text timestamp to SetTimestamp. The parameterised constructor simply
' delegates to SetAll.
Partial Public Class clsQuote
    Private m_Date As Date
    Public Open, Close, High, Low As Double
    Public Volume As Double

    Property Timestamp As Date
        Get
            Return m_Date
        End Get
        Set(ByVal value As Date)
            m_Date = value
        End Set
    End Property

    ''' <summary>
    ''' The parameters run open, close, high, low, so callers must not pass them in the usual open,
    ''' high, low, close order.
    ''' </summary>
    Sub SetAll(ByVal sTimestamp As String, ByVal dOpen As Double, ByVal dClose As Double, ByVal dHigh As Double, ByVal dLow As Double, ByVal dVolume As Double)
        SetTimestamp(sTimestamp)
        Open = dOpen
        Close = dClose
        High = dHigh
        Low = dLow
        Volume = dVolume
    End Sub

    Sub New()

    End Sub

    Sub New(ByVal sTimestamp As String, ByVal dOpen As Double, ByVal dClose As Double, ByVal dHigh As Double, ByVal dLow As Double, ByVal dVolume As Double)
        SetAll(sTimestamp, dOpen, dClose, dHigh, dLow, dVolume)
    End Sub
End Class

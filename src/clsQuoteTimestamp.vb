Partial Public Class clsQuote
    ''' <summary>
    ''' Reads text such as "2010-03-04 14:47".
    ''' </summary>
    Sub SetTimestamp(ByVal sTimestamp As String)
        Timestamp = Date.Parse(sTimestamp, Globalization.CultureInfo.InvariantCulture)
    End Sub
End Class

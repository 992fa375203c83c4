' Returns the first non-loopback address resolved for this machine's host name, or Nothing if
' there is none.
Imports System.Net

Module modNetworking

    Public Function LocalNonLoopbackIP() As IPAddress

        Dim ipAddyTmp As IPAddress

        For Each ipAddyTmp In Dns.GetHostAddresses(Dns.GetHostName)

            If Not IPAddress.IsLoopback(ipAddyTmp) Then

                Return ipAddyTmp

            End If

        Next

        Return Nothing

    End Function
End Module

' Empties each link's inbound message queue in index order, echoing every message to the console
' under this thread's name.
Imports System.Net.Sockets

Public Class trdHistoricSync
    Inherits clsThread
    Dim ms As New clsMYSQL

    Public Overrides Sub Main()
        ' Errors skip to the next statement rather than ending the pass.
        On Error Resume Next
        Dim iCount As Integer = GetLinkCount()
        Dim Link As clsLink
        Dim sMsg As String

        If iCount > 0 Then
            Dim i As Integer = 0
            Do While i < iCount
                GetLink(i, Link)
                Do While Link.MessagesIn.Count > 0
                    sMsg = Link.MessagesIn.Dequeue
                    ProcessMessage(sMsg)
                Loop
                i += 1
            Loop
        End If
        ' sMsg holds the last message dequeued in this pass, if any.
        Console.WriteLine("H=" & sMsg)
    End Sub

    Private Sub ProcessMessage(ByVal sMsg As String)
        Console.WriteLine(Me.Name + ">" & vbTab & sMsg)
    End Sub

    Public Sub New(ByRef p As colThreader, ByVal sName As String)
        MyBase.New(p, sName, 3254)
    End Sub
End Class

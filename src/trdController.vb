''' <summary>
''' The Controller: takes clients on port 1412 and prints the messages that arrive on its links.
''' </summary>
Public Class trdController
    Inherits clsThread

    Public Overrides Sub Main()
        Dim Link As clsLink
        For i As Integer = 0 To GetLinkCount() - 1
            GetLink(i, Link)
            Do While Link.MessagesIn.Count > 0
                Console.WriteLine(Me.Name + ">" & vbTab & Link.MessagesIn.Dequeue)
            Loop
        Next
    End Sub

    Public Sub New()
        MyBase.New(Threads, "Controller", 1412)
    End Sub
End Class

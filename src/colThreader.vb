''' <summary>
''' The running threads.
''' </summary>
Public Class colThreader
    Inherits Generic.List(Of clsThread)
End Class

''' <summary>
''' A named clsLinker listening on its port, whose Main runs again and again on its own background
''' thread, Interval ms apart.
''' </summary>
Public MustInherit Class clsThread
    Inherits clsLinker
    Private m_Name As String
    Private m_Thread As Threading.Thread

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public MustOverride Sub Main()

    Private Sub Run()
        Do
            Main()
            Threading.Thread.Sleep(Interval)
        Loop
    End Sub

    Public Sub New(ByRef p As colThreader, ByVal sName As String, ByVal iPort As Integer)
        MyBase.New(iPort)
        m_Name = sName
        m_Thread = New Threading.Thread(AddressOf Run)
        m_Thread.IsBackground = True
        m_Thread.Name = sName
        m_Thread.Start()
    End Sub
End Class

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

' The program's threads listen on fixed ports and Aggregations is shared, so tests run one by one.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Helpers
    ' The database that tests/run creates inside the test namespace.
    Public Const DbName As String = "edltest"
    Public Const DbUser As String = "edltest"
    Public Const DbPassword As String = "edltest"

    ''' <summary>
    ''' Registers every on-board rule under its Key(), as Main does.
    ''' </summary>
    Sub RegisterAggregations()
        Dim colAgg As New colAggregations
        For Each tType As Type In GetType(clsAggregation).Assembly.GetTypes()
            If tType.IsSubclassOf(GetType(clsAggregation)) Then
                Dim agg As clsAggregation = Activator.CreateInstance(tType)
                colAgg.Add(agg.Key(), agg)
            End If
        Next
        Aggregations = colAgg
    End Sub

    Function WaitUntil(ByVal fCheck As Func(Of Boolean), Optional ByVal iSeconds As Integer = 15) As Boolean
        Dim dtEnd As Date = Date.Now.AddSeconds(iSeconds)
        Do Until Date.Now > dtEnd
            If fCheck() Then Return True
            Thread.Sleep(50)
        Loop
        Return fCheck()
    End Function

    ''' <summary>
    ''' The program listens on the machine's own address: tests connect to it only inside the
    ''' namespace that tests/run creates.
    ''' </summary>
    Function ProgramAddress() As IPAddress
        Assert.True(Environment.GetEnvironmentVariable("EDL_NETNS") IsNot Nothing, "run the suite through tests/run")
        Return LocalNonLoopbackIP()
    End Function

    ''' <summary>
    ''' A client connected to the address and port, retried while the listener starts.
    ''' </summary>
    Function ConnectedClient(ByVal ip As IPAddress, ByVal iPort As Integer) As TcpClient
        Dim client As New TcpClient
        Assert.True(WaitUntil(Function()
                                  Try
                                      client.Connect(ip, iPort)
                                  Catch ex As SocketException
                                  End Try
                                  Return client.Connected
                              End Function))
        Return client
    End Function

    Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Function Latin(ByVal bData() As Byte) As String
        Return Text.Encoding.GetEncoding(28591).GetString(bData)
    End Function

    ''' <summary>
    ''' Reads from the client until the text read ends with sEnd or the time runs out.
    ''' </summary>
    Function ReadUntil(ByVal client As TcpClient, ByVal sEnd As String) As String
        Dim sRead As String = ""
        Dim bBuff(1023) As Byte
        client.ReceiveTimeout = 10000
        Do Until sRead.EndsWith(sEnd)
            Dim iCount As Integer = client.GetStream.Read(bBuff, 0, bBuff.Length)
            If iCount = 0 Then Exit Do
            sRead &= Latin(bBuff.Take(iCount).ToArray)
        Loop
        Return sRead
    End Function

    Sub Send(ByVal client As TcpClient, ByVal ParamArray bData() As Byte)
        client.GetStream.Write(bData, 0, bData.Length)
    End Sub

    Function Bytes(ByVal sData As String) As Byte()
        Return Text.Encoding.GetEncoding(28591).GetBytes(sData)
    End Function
End Module

''' <summary>
''' The program, copied to a folder of its own with its settings replaced, run by mono.
''' </summary>
Friend Class RunningProgram
    Implements IDisposable
    Public ReadOnly Folder As String
    Private ReadOnly m_Process As Process
    Private ReadOnly m_Output As New Text.StringBuilder

    Sub New(ByVal settings As Dictionary(Of String, String), Optional ByVal sPlugin As String = Nothing)
        Dim sBin As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48"))
        Folder = IO.Path.Combine(IO.Path.GetTempPath(), "edl-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        For Each sFile As String In IO.Directory.GetFiles(sBin)
            IO.File.Copy(sFile, IO.Path.Combine(Folder, IO.Path.GetFileName(sFile)))
        Next
        If sPlugin IsNot Nothing Then IO.File.Copy(sPlugin, IO.Path.Combine(Folder, IO.Path.GetFileName(sPlugin)))
        Dim sConfig As String = IO.Path.Combine(Folder, "eDataLoader.exe.config")
        Dim xConfig As XDocument = XDocument.Load(sConfig)
        For Each kv In settings
            xConfig.Descendants("setting").First(Function(x) x.@name = kv.Key).Element("value").Value = kv.Value
        Next
        xConfig.Save(sConfig)
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(Folder, "eDataLoader.exe") & """")
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        m_Process = New Process With {.StartInfo = psi}
        AddHandler m_Process.OutputDataReceived, AddressOf Received
        AddHandler m_Process.ErrorDataReceived, AddressOf Received
        m_Process.Start()
        m_Process.BeginOutputReadLine()
        m_Process.BeginErrorReadLine()
    End Sub

    Private Sub Received(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        If e.Data Is Nothing Then Return
        SyncLock m_Output
            m_Output.AppendLine(e.Data)
        End SyncLock
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock m_Output
                Return m_Output.ToString
            End SyncLock
        End Get
    End Property

    Function WaitFor(ByVal sText As String, Optional ByVal iSeconds As Integer = 30) As Boolean
        Return WaitUntil(Function() Output.Contains(sText), iSeconds)
    End Function

    ''' <summary>
    ''' Closes standard input, as Enter does, and returns the exit code.
    ''' </summary>
    Function Finish() As Integer
        m_Process.StandardInput.Close()
        Assert.True(m_Process.WaitForExit(30000), "the program did not end:" & vbLf & Output)
        m_Process.WaitForExit()
        Return m_Process.ExitCode
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Process.HasExited Then m_Process.Kill()
        IO.Directory.Delete(Folder, True)
    End Sub
End Class

REM Class for each and every connection
REM
Option Explicit On
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Public Class clsLink
  REM to be processed and transmitted using it's own thread
  Friend clsLinker As Object
  Friend t As Threading.Thread
  Friend WithEvents tmr As System.Timers.Timer
  Friend m_Sock As Socket
  Public Err As System.Exception = Nothing
  Public MessagesIn As System.Collections.Queue
  Public MessagesOut As System.Collections.Queue
  Private m_Parent As clsLinker
  Private m_TC As clsTimeCalc
  Private m_State As ctlState = ctlState.Starting
  Private m_localIPEndPoint As System.Net.IPEndPoint
  Private m_remoteIPEndPoint As System.Net.IPEndPoint
  Private m_Polarity As ctlPolarity
  Private m_Role As ctlRole
  Private m_StartAction As ctlStartAction = ctlStartAction.Unknown
  Private m_MaxPending As Integer = 20
  Private m_UniqueID As String = ""
  Private m_WaitOnShutDown As Integer = 10
  Private m_Interval As Integer = 500
  Private m_IntervalLow As Integer = 1000
  Private m_IntervalHigh As Integer = 100
  Private m_IntervalQuanta As Integer = 100
  Private m_BufferBlockSize As Integer = 128
  Private m_Greeting As String = ""
  Private m_RemoteKey As String = "unknown"
  Private m_RBuff As Text.StringBuilder
  Private m_SBuff As Text.StringBuilder
  Private ptSock As Socket
  Private ptIPEP As System.Net.IPEndPoint
  Private Const LM_BUFFCHAR As Byte = 180 REM ASCII code for the LM_BUFFCHAR character
  Private Const LM_BUFFCHAR_B As Byte = LM_BUFFCHAR - 100
  Private Const LM_ENDER As Byte = 181 REM ASCII code for the LM_ENDER character
  Private Const LM_ENDER_B As Byte = LM_ENDER - 100
  Public Property BufferBlockSize As Integer
    Get
      Return m_BufferBlockSize
    End Get
    Set(value As Integer)
      m_BufferBlockSize = value
    End Set
  End Property
  Public Property WaitOnShutDown As Integer
    Get
      Return m_WaitOnShutDown
    End Get
    Set(value As Integer)
      m_WaitOnShutDown = value
    End Set
  End Property
  Public Property Interval As Integer
    Get
      Return m_Interval
    End Get
    Set(value As Integer)
      m_Interval = value
    End Set
  End Property

  Public Property IntervalLow As Integer
    Get
      Return m_IntervalLow
    End Get
    Set(value As Integer)
      m_IntervalLow = value
    End Set
  End Property

  Public Property IntervalHigh As Integer
    Get
      Return m_IntervalHigh
    End Get
    Set(value As Integer)
      m_IntervalHigh = value
    End Set
  End Property

  Public Property IntervalQuanta As Integer
    Get
      Return m_IntervalQuanta
    End Get
    Set(value As Integer)
      m_IntervalQuanta = value
    End Set
  End Property
  Public ReadOnly Property UniqueID As String
    Get
      Return m_UniqueID
    End Get
  End Property
  Public Property MaxPending As Integer
    Get
      Return m_MaxPending
    End Get
    Set(ByVal value As Integer)
      m_MaxPending = value
      If m_Sock.Connected Then m_Sock.Disconnect(True)
      If m_Sock.IsBound Then m_Sock.Listen(value)
    End Set
  End Property
  Public ReadOnly Property State As ctlState
    Get
      Return m_State
    End Get
  End Property
  Public ReadOnly Property Parent As clsLinker
    Get
      Return m_Parent
    End Get
  End Property
  Public ReadOnly Property localIPEndPoint As System.Net.IPEndPoint
    Get
      Return m_localIPEndPoint
    End Get
  End Property
  Public ReadOnly Property remoteIPEndPoint As System.Net.IPEndPoint
    Get
      Return m_remoteIPEndPoint
    End Get
  End Property
  Public Property Greeting As String
    Get
      Return m_Greeting
    End Get
    Set(value As String)
      m_Greeting = value
    End Set
  End Property

  Public Property RemoteKey As String
    Get
      Return m_RemoteKey
    End Get
    Set(value As String)
      m_RemoteKey = value
    End Set
  End Property
  Private Function pAccept(ByRef s As Socket) As Boolean
    REM Wrapper For pAccept()
    On Error GoTo L0
    If m_Sock Is Nothing Then Return False
    If m_Sock.IsBound = False Then Return False
    REM only a pending connection is taken, so the cycle goes on when there is none
    If Not m_Sock.Poll(0, SelectMode.SelectRead) Then Return False
    s = m_Sock.Accept
    If s IsNot Nothing Then Return True
L0:
    Return False
  End Function
  Public Function PerformListen() As Double
    REM does not check m_Role, so check that before using this
    REM returns the number of links added
    Dim sock As Socket
    Dim rValue As Double
    If m_Sock Is Nothing Then Return 0
    If m_Sock.IsBound = False Then Return 0
    rValue = 0
    Try
      While pAccept(sock)
        m_Parent.linkAdd(sock, ctlRole.Link, ctlPolarity.In, m_Greeting)
        rValue += 1
      End While
    Catch ex As Exception
      Console.WriteLine(t.Name & " ERROR: " & ex.Message)
    End Try
    Return rValue
  End Function
  Public Function PerformRead() As Double
    REM does not check m_Role, so check that before using this
    REM this performs server RECEIVE processing
    Dim bytes As Byte()
    Dim Count As Integer
    Dim Flags As SocketFlags
    If m_Sock Is Nothing Then Return 0
    If Not (m_Sock.IsBound Or m_Sock.Connected) Then Return 0
    PerformRead = 0
    Try
      Flags = SocketFlags.None
      While PerformReceive(bytes, Count, Flags) > 0
        REM Add the Raw Buffer (converted from ASCII bytes)
        m_RBuff.Append(BytesToString(bytes, Count))
        PerformRead += 1
      End While
    Catch ex As Exception
      Console.WriteLine(t.Name & " ERROR: " & ex.Message)
    End Try
  End Function
  Public Function PerformReadParse() As Double
    Dim iLastEnd As Integer = 0
    PerformReadParse = 0
    REM this opertaion slices the size in the RECEIVE packets
    REM that are ready to be processed into the MessagesIn queue
    Dim b As Integer
    Dim i As Integer, iEnd As Integer
    Try
      If m_RBuff.Length > 0 Then
        iEnd = -1
        i = 0
        Do
          b = AscW(m_RBuff(i))

          If b = LM_ENDER Then
            If i > iEnd + 1 Then
              MessagesIn.Enqueue(BufferIn(m_RBuff.ToString(iEnd + 1, i - iEnd - 1)))
            End If
            iEnd = i
            iLastEnd = i + 1
            PerformReadParse += 1
          End If
          i += 1
        Loop Until i >= m_RBuff.Length
      End If
    Catch ex As Exception
      Console.WriteLine(t.Name & " ERROR: " & ex.Message)
    End Try
    Try
      If iLastEnd > 0 Then
        m_RBuff.Remove(0, iLastEnd)
      End If    REM remove processed bytes
    Catch ex As Exception
      Console.WriteLine(t.Name & " ERROR: " & ex.Message)
    End Try
  End Function
  Private Function PerformReceive(ByRef bytes As Byte(), ByRef count As Integer, ByRef flags As SocketFlags) As Integer
    REM get bytes from m_Sock and returns the count
    On Error GoTo L0
    If m_Sock Is Nothing Then Return 0
    If Not (m_Sock.IsBound Or m_Sock.Connected) Then Return 0
    If m_Sock.Available > 0 Then
      ReDim bytes(0 To m_Sock.Available - 1)
      count = m_Sock.Receive(bytes, flags)
    Else
      count = 0
    End If
    Return count
L0:
    REM not connected?
    Return 0
  End Function
  Public Function PerformWrite() As Double
    REM write data stored in m_SBuff
    Dim iBytesTransmitted As Integer
    PerformWrite = 0
    iBytesTransmitted = 0
    If m_Sock Is Nothing Then Return PerformWrite
    If Not (m_Sock.IsBound Or m_Sock.Connected) Then Return PerformWrite
    Try
      Dim bBuff() As Byte = StringToBytes(m_SBuff.ToString)
      Dim iBuffUb As Integer = UBound(bBuff)
      Dim iFlags = SocketFlags.None
      If iBuffUb >= 0 Then
        If iBuffUb >= 0 Then
          Dim iPos As Integer
          Dim iCount As Integer
          iPos = 0
          iCount = 0
          While iPos <= iBuffUb
            If iPos + m_BufferBlockSize > iBuffUb Then
              iCount = iBuffUb - iPos + 1
            Else
              iCount = m_BufferBlockSize
            End If
            m_Sock.Send(bBuff, iPos, iCount, iFlags)
            iBytesTransmitted += iCount
            PerformWrite += 1
            iPos += m_BufferBlockSize
          End While
        Else
          m_Sock.Send(bBuff, iBuffUb + 1, iFlags)
          m_SBuff.Remove(0, iBuffUb + 1)
          PerformWrite += 1
        End If

      Else
        REM nothing to send
      End If
    Catch ex As Exception
      Console.WriteLine(t.Name & " ERROR: " & ex.Message)
    End Try
    Try
      m_SBuff.Remove(0, iBytesTransmitted)
    Catch ex As Exception
      Console.WriteLine(t.Name & " ERROR: " & ex.Message)
    End Try
  End Function
  Public Function PerformWriteParse() As Double
    Dim sX As String
    PerformWriteParse = 0
    Try
      While PerformWriteParseM(sX)
        m_SBuff.Append(BufferOut(sX))
        m_SBuff.Append(Chr(LM_ENDER))
        PerformWriteParse += 1
      End While
    Catch ex As Exception
      Console.WriteLine(t.Name & " ERROR: " & ex.Message)
    End Try
  End Function
  Private Function PerformWriteParseM(ByRef sMsg As String) As Boolean
    On Error GoTo L0

    REM BUG 20060906 This function was creating an infinite loop.
    REM              Added an On Error GoTo L0 and the L0 Return statement

    If MessagesOut.Count > 0 Then
      REM BUG 20060914 Changed this to DEQUEUE from PEEK
      sMsg = MessagesOut.Dequeue.ToString
    Else
      sMsg = ""
    End If

    REM BUG 20110529 Changed len(sMsg) > -1 -to- len(sMsg) > 0
    REM This change allows sMsg to be empty -or- Null
    If Len(sMsg) > 0 Then Return True

L0:
    Return False
  End Function
  REM *this code section has all pf the related configuration
  REM  settings for the state-logic the will drive the application
  REM
  Public Property Polarity() As ctlPolarity
    Get
      Return m_Polarity
    End Get
    Set(ByVal value As ctlPolarity)
      m_Polarity = value
    End Set
  End Property
  Public Property Role() As ctlRole
    Get
      Return m_Role
    End Get
    Set(ByVal value As ctlRole)
      m_Role = value
    End Set
  End Property
  Private Sub ThreadExec()
    REM this section is the primary executive of the Thread
    REM the state-logic
    Select m_State
      Case ctlState.Error : tsError()
      Case ctlState.Plunge : t.Abort()
      Case ctlState.Running : tsRun()
      Case ctlState.ShuttingDown, ctlState.ShuttingDownBegin : tsShutDown()
      Case ctlState.ShuttingDownQuery : tsShutDownQuery()
      Case ctlState.Starting : tsStart()
    End Select
  End Sub
  Private Sub MyRun()
    REM sets up the event-pacing timer for states after startup
    REM and sets the next running state
    If tmr Is Nothing Then tmr = New Timers.Timer(m_Interval)
    tmr.Interval = m_Interval
    tmr.AutoReset = False
    tmr.Enabled = True
    tmr.Start()
  End Sub
  Private Sub CalculateInterval(ByVal dActions As Double)
    REM this routine checks to see how many actions were taken for the
    REM corresponding thread and dynamically decides if the interval
    REM needs to be raised, lowered or left as is.
    REM
    REM dActions is the actions taken by a given cycle
    m_TC.Queue(dActions)
    REM get 5 actions average
    dActions = m_TC.AggregateFromQuery("{RUNNINGAVERAGE:beg:end:complete}")
    If dActions > 1 Then If m_Interval > m_IntervalHigh Then m_Interval -= m_IntervalQuanta
    If dActions < 0.5 Then If m_Interval < m_IntervalLow Then m_Interval += m_IntervalQuanta
  End Sub
  REM below are the state subs called by the ThreadExec() method
  REM based upon the state-logic value m_State
  REM
  Private Sub tsError()
    REM this is the last catch on the state-logic
    REM if there the state-logic falls thru here, then there has
    REM been a fatal error somewhere that the program cannot recover from
    REM the error contained in the global Err is rendered and
    REM then a shutdown is begun.
    REM
    Console.WriteLine("ERROR=" & Err.Message)
    tsShutDown()
  End Sub
  Private Sub tsRun()
    REM this state normally runs a two part cycle during normal operations
    REM 1. Check for Exit state-logic
    REM 2. Perform designated task described by the Role property
    REM THEN the state-logic is reset based upon the interval timer
    REM the intervals timer admittedly could get handed back to a singular state-logic
    REM to help simplify thing for now this design was much easier to effect/implement
    REM all the Perform...... routines can only run their tasks ONCE per cycle
    REM it is anticipated that one's code (especially in a complex state) will
    REM set the mode to running after doing its clean up
    REM
    REM below is the number of actions that a particular link has completed
    REM during a given execution cycle.
    REM this value is used to dynamically adjust the interval value for efficiency
    Dim dActions As Double = 0
    REM
    REM During the running state, it is decided where the program will flow
    REM next based upon the success or falure of the program to perform
    REM its specified function and whether or not something is requesting
    REM that the application be shutdown
    REM
    REM Do the Running task, as needed
    REM
    Try
      Select Case m_Role
        Case ctlRole.Link
          dActions += PerformRead()
          dActions += PerformReadParse()
          dActions += PerformWriteParse()
          dActions += PerformWrite()
        Case ctlRole.Listener
          dActions += PerformListen()
      End Select
      REM
      REM
      CalculateInterval(dActions)
    Catch ex As Exception
      Err = ex
      m_State = ctlState.Error
    End Try
    MyRun()
  End Sub
  Private Sub tsShutDown()
    REM it starts the state change to shutdown
    REM
    REM when all ready to shutdown, the state-lojic is set to
    REM a wait shutdown to complete condition
    REM
    m_State = ctlState.ShuttingDown
    REM gracefully close the socket
    If m_Sock.IsBound Or m_Sock.Connected Then
      m_Sock.Close(m_WaitOnShutDown)
    End If
    If Not (tmr Is Nothing) Then
      tmr.Close()
      tmr.Dispose()
      tmr = Nothing
    End If
    REM Finally change the state to offline
    m_State = ctlState.Offline
  End Sub
  Private Sub tsShutDownQuery()
    REM this sub tests and sees if the shutdown procedure has been completed
    REM
    If m_Sock.IsBound = False Then
      m_State = ctlState.Offline
    End If
  End Sub
  Private Sub tsStart()
    REM this state starts the link by either listening at the
    REM specified port in the ptIPEP property or
    REM by connecting to the specified IPEndPoint
    REM or by accepting the socket given by the listener
    REM
    REM this code runs only once
    REM when the state property is set to ctlState.Starting
    REM
    Try
      Select Case m_StartAction
        Case ctlStartAction.Accept
          Console.WriteLine(t.Name & " Accepting: " & ptSock.RemoteEndPoint.ToString)
          m_Sock.Close()
          m_Sock = ptSock
          If m_Greeting.Length > 0 Then MessagesOut.Enqueue(m_Greeting)
        Case ctlStartAction.Connect
          Console.WriteLine(t.Name & " Connecting To: " & ptIPEP.ToString)
          m_Sock.Connect(ptIPEP)
        Case ctlStartAction.Listen
          Console.WriteLine(t.Name & " Listening On: " & ptIPEP.ToString)
          m_Sock.Bind(ptIPEP)
          m_Sock.Listen(Me.MaxPending)
          REM
          REM as soon as the app starts the listener
          REM it must change the state of this listener thread to running
          REM or it will be stuck
      End Select
      REM move the state from 'starting' to 'running'
      m_State = ctlState.Running
      MyRun()
    Catch ex As Exception
      Err = ex
      m_State = ctlState.Error
    End Try
    MyRun()
  End Sub
  Private Sub tmr_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles tmr.Elapsed
    REM stop the event pacing timer
    REM this instantly drops into ThreadExec() to begin processing
    REM
    If tmr Is Nothing Then Exit Sub
    tmr.Enabled = False
    ThreadExec()
  End Sub
  Public Shared Function BufferIn(ByVal sData As String) As String
    REM REPLACE the combined special ASCII character sequences with the original
    REM corrected set of ASCII Control Characters and return the string
    REM
    sData = sData.Replace(Chr(LM_BUFFCHAR) & "Q", Chr(LM_ENDER))
    sData = sData.Replace(Chr(LM_BUFFCHAR) & "P", Chr(LM_BUFFCHAR))
    Return sData
  End Function
  Public Shared Function BufferOut(ByVal sData As String) As String
    REM REPLACE the LM_ENDER and LM_BUFFCHAR characters in the string passed to this function
    REM with special combinations of ASCII characters and return the string
    REM
    REM The first remapping converts all occourences of LM_BUFFCHAR in the substring to a
    REM combination of LM_BUFFCHAR and "P"
    REM
    REM The second remapping converts all occourences of LM_ENDER to a
    REM combination of LM_BUFFCHAR and "Q"

    sData = sData.Replace(Chr(LM_BUFFCHAR), Chr(LM_BUFFCHAR) & "P")
    sData = sData.Replace(Chr(LM_ENDER), Chr(LM_BUFFCHAR) & "Q")
    Return sData
  End Function
  Public Shared Function BytesToString(ByVal Data() As Byte, ByVal max As Integer) As String
    REM takes a Byte Array and returns a string for processing
    ReDim Preserve Data(max - 1)
    Dim sb As New System.Text.StringBuilder("")
    For i As Integer = 0 To max - 1
      sb.Append(Chr(Data(i)))
    Next
    Return sb.ToString
  End Function
  Public Shared Function StringToBytes(ByVal data As String) As Byte()
    REM returns a byte array set to the ASCII bytes in the data stream
    Dim iChar As Integer
    Dim ubData As Integer = Len(data) - 1
    Dim bData(ubData) As Byte
    For iChar = 0 To ubData
      bData(iChar) = Asc(Mid(data, iChar + 1, 1))
    Next
    StringToBytes = bData
  End Function
  REM
  REM Class Constructor and Destructor
  REM
  REM
  REM COMMON Constructor instructions
  REM this sub is called for all overloaded constructors
  REM
  Private Sub MyNew(ByRef parent As clsLinker, ByVal role As ctlRole, ByVal polarity As ctlPolarity)

    Me.MessagesIn = New Collections.Queue
    Me.MessagesOut = New Collections.Queue
    m_Parent = parent
    m_Role = role
    m_Polarity = polarity
    m_State = ctlState.Starting
    m_Interval = parent.Interval
    m_IntervalLow = parent.IntervalLow
    m_IntervalHigh = parent.IntervalHigh
    m_IntervalQuanta = parent.IntervalQuanta
    m_WaitOnShutDown = parent.WaitOnShutDown
    m_BufferBlockSize = parent.BufferBlockSize
    m_SBuff = New Text.StringBuilder(128)
    m_RBuff = New Text.StringBuilder(512)
    m_TC = New clsTimeCalc("diminsions={[array]:revolving:5:nothing:sum:sum:sum:sum:sum}{[value]:revolving:nothing:sum:sum:sum:sum:sum} autoqueue", 0)
    t = New Threading.Thread(New ThreadStart(AddressOf ThreadExec))
    t.IsBackground = True
    t.Name = "LINK THREAD <UniqueID=" & Me.m_UniqueID & ">"
    REM starts execution of the above defined thread
    t.Start()
  End Sub
  Public Sub Shutdown()
    REM the calling task will perform the clanup as defined by the app
    REM as it needs to and then calls this sub to tell the thread that it is
    REM all ready to be shutdown
    m_State = ctlState.ShuttingDownBegin
  End Sub
  Private Sub MyShutdown()
    On Error Resume Next
    REM cleanup closing all of the application to free ALL safely kost maximum
    REM resources AND
    REM Stop running the thread
    If Not (tmr Is Nothing) Then
      tmr.Enabled = False
      tmr.Close()
      tmr.Dispose()
      tmr = Nothing
    End If
    REM
    REM CORRECT SHUTDOWN
    REM
    If Not (m_TC Is Nothing) Then
      m_TC.Clear()
      m_TC = Nothing
    End If
    REM the general shutdown of the socket
    If Not (m_Sock Is Nothing) Then
      m_Sock.Close()
      MessagesIn.Clear()
      MessagesIn = Nothing
      MessagesOut.Clear()
      MessagesOut = Nothing
      m_Sock = Nothing
    End If
    If Not (m_RBuff Is Nothing) Then m_RBuff = Nothing
    If Not (m_SBuff Is Nothing) Then m_SBuff = Nothing

    REM the general shutdown of the thread
    If Not (t Is Nothing) Then
      t.Abort()
      t = Nothing
    End If
  End Sub
  REM
  REM this clsLink is created from a serverside
  REM ie when a client connects to the server
  REM
  Public Sub New(ByRef parent As clsLinker, ByVal role As ctlRole, ByVal polarity As ctlPolarity, ByRef sock As Socket, Optional ByVal sGreeting As String = "")

    m_UniqueID = Date.Now.Ticks.ToString

    REM applying the greeting that folows the connect process
    m_Greeting = sGreeting

    REM set up the socket
    REM accepting client
    m_Sock = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

    REM we know this is when we are accepting a connection from a client
    REM on the server side of the connection
    m_StartAction = ctlStartAction.Accept

    REM set the stage for the thread
    ptSock = sock
    MyNew(parent, role, polarity)
  End Sub
  REM
  REM this clsLink is created as a listener
  REM ie when it waits for connections from remote hosts
  REM
  Public Sub New(ByRef parent As clsLinker, ByVal role As ctlRole, ByVal polarity As ctlPolarity, ByVal localEP As IPEndPoint, Optional ByVal sGreeting As String = "")
    REM PARSING THE PARAMETERS INTO CLASS PARAMETERS
    REM this is the most minimal that you can create a
    REM class and still pass a constructor
    m_UniqueID = Date.Now.Ticks.ToString

    REM applying the greeting that folows the connect process
    m_Greeting = sGreeting

    REM set up the socket and the startaction before the thread is started
    m_Sock = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
    m_StartAction = ctlStartAction.Listen

    REM set the stage for the thread
    ptIPEP = localEP

    REM start the process of loading and testing assertions...
    MyNew(parent, role, polarity)
  End Sub
  REM
  REM this clsLink is created from a the client (of the LINKER : the parent)
  REM ie when the client wants to start a new output link, etc...
  REM
  Public Sub New(ByRef parent As clsLinker, ByVal role As ctlRole, ByVal polarity As ctlPolarity, ByVal hostname As String, ByVal port As Integer)
    REM parse to the class constructors
    REM this is the most minimal that you can create a
    REM class and still pass a constructor
    m_UniqueID = Date.Now.Ticks.ToString

    REM set up the socket
    REM connecting client
    m_Sock = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

    REM set the startaction value to connect before the thread is started
    m_StartAction = ctlStartAction.Connect
    REM set the stage for the thread
    ptIPEP = New IPEndPoint(Array.Find(Dns.GetHostAddresses(hostname), Function(a) a.AddressFamily = AddressFamily.InterNetwork), port)

    REM start the process of loading and testing assertions...
    MyNew(parent, role, polarity)
  End Sub
End Class

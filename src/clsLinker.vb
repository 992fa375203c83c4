REM clsLinker.vb
REM
REM Class to manage multiple clsLink threads
REM
Option Explicit On
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Public Class clsLinker
  Friend clsThread As Object REM clsThread - A clsLinker qualifies as a thread.
  Protected Links As Generic.List(Of clsLink) REM an Array of clsLink's
  Private LinkCount As Integer = 0
  Private cFreeLinks As Generic.List(Of Integer) REM a Collection of indexes to Free Links in cLinks
  Private m_Port As Integer = 1412
  Private m_WaitOnShutDown As Integer = 10
  Private m_Interval As Integer = 500
  Private m_IntervalLow As Integer = 1000
  Private m_IntervalHigh As Integer = 100
  Private m_IntervalQuanta As Integer = 100
  Private m_bufferblocksize As Integer = 128
  Public Property BufferBlockSize As Integer
    Get
      Return m_bufferblocksize
    End Get
    Set(value As Integer)
      m_bufferblocksize = value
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
  Public Property WaitOnShutDown As Integer
    Get
      Return m_WaitOnShutDown
    End Get
    Set(value As Integer)
      m_WaitOnShutDown = value
    End Set
  End Property
  Public Function linkAdd(ByRef sock As Socket, Optional ByVal role As ctlRole = ctlRole.Link, Optional ByVal polarity As ctlPolarity = ctlPolarity.In, Optional ByVal sGreeting As String = "") As Integer
    REM Adds a clsLink to the client's clsLink array.
    REM Return the Array index to the new Client.
    Dim NewClient As New clsLink(Me, role, polarity, sock, sGreeting)
    Links.Add(NewClient)
    Return Links.IndexOf(NewClient)
  End Function
  Public Function linkAdd(ByVal localEP As System.Net.IPEndPoint, Optional ByVal role As ctlRole = ctlRole.Listener, Optional ByVal polarity As ctlPolarity = ctlPolarity.In, Optional ByVal sGreeting As String = "") As Integer
    REM Adds a clsLink to the client's clsLink array.
    REM Return the Array index to the new Client.
    Dim NewClient As New clsLink(Me, role, polarity, localEP, sGreeting)
    Links.Add(NewClient)
    Return Links.IndexOf(NewClient)
  End Function
  Public Function linkAdd(ByVal hostname As String, ByVal port As Integer, Optional ByVal role As ctlRole = ctlRole.Link, Optional ByVal polarity As ctlPolarity = ctlPolarity.Out) As Integer
    REM Adds a clsLink to the client's clsLink array.
    REM Return the Array index to the new Client.
    Dim NewClient As New clsLink(Me, role, polarity, hostname, port)
    Links.Add(NewClient)
    Return Links.IndexOf(NewClient)
  End Function
  Public Sub linkClear()
    REM Shutdown all clients, clear the Array
    On Error Resume Next
    While Links.Count > 0 : linkRemove(Links.Count - 1) : End While
  End Sub
  Public Function GetLinkCount() As Integer
    Return Links.Count
  End Function
  Public Sub GetLink(ByVal index As Integer, ByRef Link As clsLink)
    REM Return the requested clsLink.
    On Error Resume Next
    Link = Links.Item(index)
  End Sub
  Public Function linkIndex(ByRef L As clsLink) As Integer
    REM Return the Array Index of the clsLink
    Return Links.IndexOf(L)
  End Function
  Public Sub linkRemove(ByVal index As Integer)
    REM Removes a client from the Array.
    REM Sets the Shutdown flag, It is up to the ASYNC_WORKER to do the clean up
    On Error Resume Next
    If index >= 0 And index < Links.Count Then
      Links.Item(index).m_Sock.Close()
      Links.RemoveAt(index)
      cFreeLinks.Add(index)
    End If
  End Sub
  REM this relates to the original property initialization method using
  REM a service routine! and FriendNew
  REM However was not ever implemented for fear of never ending loops that
  REM could not have been easily debugged.  replaced with a series of constructors
  REM that keep the memory allocaations at a minimum conserving memory and preserving
  REM resources.
  Friend Sub FriendInit(ByVal ip As IPAddress, ByVal listenPort As Integer, Optional ByVal sGreeting As String = "")
    cFreeLinks = New Generic.List(Of Integer)
    Links = New Generic.List(Of clsLink)
    linkAdd(New IPEndPoint(ip, listenPort), ctlRole.Listener, ctlPolarity.Null, sGreeting)
  End Sub
  REM The below is the clas constructor
  Public Sub New()
  End Sub
  REM when using this constructor,
  REM this Thread listens for commands from the client AND the
  REM designate ListenPort, it is the parent thread
  REM AND these commands control new entries/changes
  REM to the Links collection
  Public Sub New(ByVal listenPort As Integer)
    REM listens on the local non-loopback address at the given port
    REM
    cFreeLinks = New Generic.List(Of Integer)
    Links = New Generic.List(Of clsLink)
    linkAdd(New IPEndPoint(LocalNonLoopbackIP(), listenPort), ctlRole.Listener, ctlPolarity.Null, "")
  End Sub
  Public Sub New(ByVal ip As IPAddress, ByVal listenPort As Integer, Optional ByVal sGreeting As String = "")
    REM here only the local listener class is set up to create the parent thread and everything below
    REM with no clientclass, no child clases are created on instantiation.  They are all created in FriendInit(),
    REM unless later the ClientClass is added
    REM with 1 clsLink
    FriendInit(ip, listenPort, sGreeting)
  End Sub
End Class

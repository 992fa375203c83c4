' Wraps a MySqlConnection with stored connection settings and mirrors the connection's state
' changes into its own state and events. colMYSQL_Tables subscribes to those events. On Connected
' it fills a cached list of table names with SHOW TABLES, and on Disconnected it empties the list.
' Reads refill the cache lazily whenever it is not current. Add and Remove issue CREATE and DROP
' statements and update the cached list alongside them.
Imports MySql.Data.MySqlClient
Public Class clsMYSQL_Table
    Friend clsMYSQL
    Friend colMYSQL_Tables
    Public Parent As colMYSQL_Tables
    Protected m_Name As String
    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property
    ''' <summary>
    ''' When bReal is True, the table forces the owning clsMYSQL (Parent.Parent) to connect if it is
    ''' not Connected. During FetchTables the connection is already open, so no reconnect happens
    ''' there.
    ''' </summary>
    Public Sub New(ByRef p As colMYSQL_Tables, Optional ByVal sName As String = "", Optional ByVal bReal As Boolean = True)
        Parent = p
        m_Name = sName
        If bReal AndAlso Not Parent.Parent.State = cmsState.Connected Then
            Parent.Parent.Connect()
        End If
    End Sub
End Class

Public Class colMYSQL_Tables
    Friend clsMYSQL
    Friend clsMYSQL_Table

    Public WithEvents Parent As clsMYSQL

    ''' <summary>
    ''' This is False until FetchTables finishes and again after ClearCache. Count, GetIndex and
    ''' both Item properties check it and refetch first.
    ''' </summary>
    Private bUpToDate As Boolean = False
    ''' <summary>
    ''' The state moves to Loading when the connection opens, to Ready after a fetch, to StandBy on
    ''' ClearCache and to Offline on disconnect.
    ''' </summary>
    Private m_State As cmsDataState = cmsDataState.Offline
    Public ReadOnly Property State As cmsDataState
        Get
            Return m_State
        End Get
    End Property

    ''' <summary>
    ''' Holds pairs of table name and table object in fetch or insertion order, and a pair's
    ''' position is the index used by Item and Remove.
    ''' </summary>
    Private m_Tables As List(Of KeyValuePair(Of String, clsMYSQL_Table))

    ''' <summary>
    ''' Returns the new entry's index, or -1 on any error. With bReal False the pair is never added
    ''' to the list, so IndexOf gives -1. The entry is cached only once the CREATE has run, and the
    ''' name is quoted as in Remove.
    ''' </summary>
    Protected Function Add(ByVal sName As String, ByVal bReal As Boolean) As Integer
        On Error GoTo L0
        ' The table object is built before the CREATE runs, so with bReal True its constructor may
        ' open the connection first.
        Dim cKVP As New KeyValuePair(Of String, clsMYSQL_Table)(sName, New clsMYSQL_Table(Me, sName, bReal))
        If bReal Then
            Dim comm As MySqlCommand = Parent.msql.CreateCommand
            comm.CommandType = CommandType.Text
            ' Doubling backticks keeps the name inside the quoted identifier, so a`b becomes
            ' `a``b`.
            comm.CommandText = "CREATE TABLE IF NOT EXISTS `" & Replace(sName, "`", "``") & "`"
            comm.ExecuteNonQuery()
            m_Tables.Add(cKVP)
        End If
        ' The pair holds a freshly created table object, so IndexOf finds the entry just appended
        ' at position Count - 1.
        Return m_Tables.IndexOf(cKVP)
L0:
        Return -1
    End Function
    Public Function Add(ByVal sName As String) As Integer
        Return Add(sName, True)
    End Function

    ''' <summary>
    ''' Empties the list and marks it stale, so the next read runs SHOW TABLES again.
    ''' </summary>
    Public Function ClearCache() As Boolean
        On Error GoTo L0
        m_State = cmsDataState.StandBy
        bUpToDate = False
        m_Tables.Clear()
        Return True
L0:
        Return False
    End Function
    Public Function Count() As Integer
        If Not bUpToDate Then FetchTables()
        Return m_Tables.Count
    End Function
    ''' <summary>
    ''' Scans linearly and returns the first pair whose key equals sName, or -1 when there is none.
    ''' </summary>
    Public Function GetIndex(ByVal sName As String) As Integer
        If Not bUpToDate Then FetchTables()
        Dim iCount As Integer = m_Tables.Count
        If iCount > 0 Then
            For i As Integer = 0 To iCount - 1
                Dim cKVP As KeyValuePair(Of String, clsMYSQL_Table) = m_Tables(i)
                If cKVP.Key = sName Then Return i
            Next
        End If
        Return -1
    End Function
    Default Public ReadOnly Property Item(ByVal index As Integer) As clsMYSQL_Table
        Get
            If Not bUpToDate Then FetchTables()
            Return m_Tables(index).Value
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal sName As String) As clsMYSQL_Table
        Get
            If Not bUpToDate Then FetchTables()
            ' An unknown name gives index -1, and the List indexer then throws.
            Return m_Tables(GetIndex(sName)).Value
        End Get
    End Property
    ''' <summary>
    ''' Returns the ExecuteNonQuery result for a real drop, 1 for a cache-only removal, or -1 on any
    ''' error. The cached entry is removed before the DROP statement executes.
    ''' </summary>
    Protected Function Remove(ByVal index As Integer, ByVal bReal As Boolean) As Integer
        On Error GoTo L0
        If Not bUpToDate Then FetchTables()
        If bReal Then
            Dim comm As MySqlCommand = Parent.msql.CreateCommand
            comm.CommandType = CommandType.Text
            comm.CommandText = "DROP TABLE IF EXISTS `" & Replace(m_Tables(index).Key, "`", "``") & "`"
            m_Tables.Remove(m_Tables(index))
            Return comm.ExecuteNonQuery()
        Else
            m_Tables.Remove(m_Tables(index))
            Return 1
        End If
L0:
        Return -1
    End Function
    Public Function Remove(ByVal index As Integer) As Integer
        Return Remove(index, True)
    End Function
    Protected Function Remove(ByVal sName As String, ByVal bReal As Boolean) As Integer
        On Error GoTo L0
        ' An unknown name yields index -1, which makes the inner call fail and return -1.
        Return Remove(GetIndex(sName), bReal)
L0:
        Return -1
    End Function


    ''' <summary>
    ''' Appends one entry per row, taken from the first column, without emptying the list first.
    ''' Callers rely on ClearCache or on a fresh list to avoid repeats.
    ''' </summary>
    Protected Sub FetchTables()

        Dim comm As MySqlCommand = Parent.msql.CreateCommand
        comm.CommandType = CommandType.Text
        ' Parent.Database reads the live connection's database, not the value stored by the
        ' setter.
        comm.CommandText = "SHOW TABLES FROM `" & Replace(Parent.Database, "`", "``") & "`"
        Dim reader As MySqlDataReader = comm.ExecuteReader
        Dim cKVP As KeyValuePair(Of String, clsMYSQL_Table)
        While reader.Read() = True
            If reader(0) <> Nothing Then
                cKVP = New KeyValuePair(Of String, clsMYSQL_Table)(reader(0).ToString, New clsMYSQL_Table(Me, reader(0).ToString, True))
                m_Tables.Add(cKVP)
            End If
        End While
        reader.Close()
        ' The cache is marked current and Ready only after every row has been read and the reader
        ' is closed.
        bUpToDate = True
        m_State = cmsDataState.Ready
    End Sub

    ''' <summary>
    ''' This runs from inside msql.Open through StateChange, so the table list is loaded before
    ''' Connect returns.
    ''' </summary>
    Private Sub Parent_Connected() Handles Parent.Connected
        m_State = cmsDataState.Loading
        FetchTables()
    End Sub
    Private Sub Parent_Disconnected() Handles Parent.Disconnected
        ' ClearCache sets StandBy, and the next line overrides it with Offline.
        ClearCache()
        m_State = cmsDataState.Offline
    End Sub
    Public Sub New(ByRef p As clsMYSQL)
        Parent = p
        m_Tables = New List(Of KeyValuePair(Of String, clsMYSQL_Table))
    End Sub
End Class

Public Class clsMYSQL
    Friend clsMYSQL_Table
    Friend colMYSQL_Tables
    Public WithEvents msql As MySqlConnection

    Protected m_Server As String = "localhost"
    Protected m_Port As Integer = 3306
    Protected m_Database As String = ""
    Protected m_Username As String = ""
    Protected m_Password As String = ""

    ''' <summary>
    ''' This is public, so outside code can change it directly; otherwise it follows the connection
    ''' through msql_StateChange.
    ''' </summary>
    Public m_State As cmsState = cmsState.Disconnected

    ''' <summary>
    ''' Constructed during field initialisation with Me, so the collection's WithEvents Parent
    ''' receives this instance's events.
    ''' </summary>
    Public Tables As New colMYSQL_Tables(Me)

    Public Event Connected()
    Public Event Connecting()
    Public Event Disconnected()
    Public Event Executing()
    Public Event Fetching()
    Property Server As String
        Get
            Return m_Server
        End Get
        Set(ByVal value As String)
            m_Server = value
        End Set
    End Property
    Property Port As Integer
        Get
            Return m_Port
        End Get
        Set(ByVal value As Integer)
            m_Port = value
        End Set
    End Property
    Property Database As String
        Get
            ' The getter reports the open connection's database, while the setter only stores the
            ' name for the next Connect.
            Return msql.Database
        End Get
        Set(ByVal value As String)
            m_Database = value
        End Set
    End Property
    Property Username As String
        Get
            Return m_Username
        End Get
        Set(ByVal value As String)
            m_Username = value
        End Set
    End Property
    Property Password As String
        Get
            Return m_Password
        End Get
        Set(ByVal value As String)
            m_Password = value
        End Set
    End Property

    Public ReadOnly Property State As cmsState
        Get
            Return m_State
        End Get
    End Property

    ''' <summary>
    ''' Each argument left at Nothing or -1 falls back to the stored setting, and any supplied one
    ''' overwrites it for later calls. For example, Connect("dbhost") keeps port 3306 and the stored
    ''' credentials. Returns False if anything fails.
    ''' </summary>
    Public Function Connect(Optional ByVal sServer As String = Nothing, Optional ByVal iPort As Integer = -1, Optional ByVal sDatabase As String = Nothing, Optional ByVal sUsername As String = Nothing, Optional ByVal sPassword As String = Nothing) As Boolean
        On Error GoTo L0
        If sServer Is Nothing Then sServer = m_Server Else m_Server = sServer
        If iPort < 0 Then iPort = m_Port Else m_Port = iPort
        If sDatabase Is Nothing Then sDatabase = m_Database Else m_Database = sDatabase
        If sUsername Is Nothing Then sUsername = m_Username Else m_Username = sUsername
        If sPassword Is Nothing Then sPassword = m_Password Else m_Password = sPassword
        ' The values are concatenated as given, so a semicolon inside one of them changes how the
        ' string splits into keys.
        msql.ConnectionString = "Server=" & sServer & ";Port=" & iPort.ToString & ";Database=" & sDatabase & ";Uid=" & sUsername & ";Pwd=" & sPassword & ";"
        msql.Open()
        Return True
L0:
        Return False
    End Function
    Public Function Disconnect() As Boolean
        On Error GoTo L0
        msql.Close()
        Return True
L0:
        Return False
    End Function

    ''' <summary>
    ''' Executing and Fetching only raise events and leave m_State unchanged.
    ''' </summary>
    Private Sub msql_StateChange(ByVal sender As Object, ByVal e As System.Data.StateChangeEventArgs) Handles msql.StateChange
        Select Case msql.State
            Case ConnectionState.Broken
                ' Closing a broken connection fires StateChange again with Closed, which sets
                ' Disconnected and raises the event.
                msql.Close()
            Case ConnectionState.Closed
                m_State = cmsState.Disconnected
                RaiseEvent Disconnected()
            Case ConnectionState.Connecting
                m_State = cmsState.Connecting
                RaiseEvent Connecting()
            Case ConnectionState.Executing
                RaiseEvent Executing()
            Case ConnectionState.Fetching
                RaiseEvent Fetching()
            Case ConnectionState.Open
                m_State = cmsState.Connected
                RaiseEvent Connected()

        End Select
    End Sub
End Class

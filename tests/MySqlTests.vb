Imports MySql.Data.MySqlClient
Imports Xunit

''' <summary>
''' These tests need a live MySQL server on localhost:3306 holding the test database.
''' </summary>
Public Class MySqlTests
    Public Shared ReadOnly ConnectionString As String = "Server=localhost;Port=3306;Database=" & DbName & ";Uid=" & DbUser & ";Pwd=" & DbPassword & ";"

    ''' <summary>
    ''' Asks information_schema directly, so the answer doesn't depend on clsMYSQL's table cache.
    ''' </summary>
    Private Shared Function ServerHasTable(ByVal sName As String) As Boolean
        Using conn As New MySqlConnection(ConnectionString)
            conn.Open()
            Dim comm As MySqlCommand = conn.CreateCommand
            comm.CommandText = "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = @db AND table_name = @name"
            comm.Parameters.AddWithValue("@db", DbName)
            comm.Parameters.AddWithValue("@name", sName)
            Return CInt(comm.ExecuteScalar()) > 0
        End Using
    End Function

    Private Shared Sub Execute(ByVal sSql As String)
        Using conn As New MySqlConnection(ConnectionString)
            conn.Open()
            Dim comm As MySqlCommand = conn.CreateCommand
            comm.CommandText = sSql
            comm.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub ConnectFillsTheCacheAndTablesFollowTheServer()
        ' Sets the start state so the test can run again: alpha exists, gamma and price-log don't.
        Execute("CREATE TABLE IF NOT EXISTS alpha (id INT); DROP TABLE IF EXISTS gamma, `price-log`")
        Dim sEvents As New List(Of String)
        Dim ms As New clsMYSQL
        AddHandler ms.Connecting, Sub() sEvents.Add("Connecting")
        AddHandler ms.Connected, Sub() sEvents.Add("Connected")
        AddHandler ms.Disconnected, Sub() sEvents.Add("Disconnected")
        ' Connect works through the MySqlConnection set in msql, so a fresh one is given first.
        ms.msql = New MySqlConnection
        ' The omitted second argument is the port, left at its default; a successful Connect
        ' raises Connecting then Connected and nothing else.
        Assert.True(ms.Connect("localhost", , DbName, DbUser, DbPassword))
        Assert.Equal({"Connecting", "Connected"}, sEvents)
        Assert.Equal(cmsState.Connected, ms.State)
        Assert.Equal(cmsDataState.Ready, ms.Tables.State)

        Dim iCount As Integer = ms.Tables.Count
        Dim iAlpha As Integer = ms.Tables.GetIndex("alpha")
        Assert.InRange(iAlpha, 0, iCount - 1)
        Assert.Equal("alpha", ms.Tables.Item(iAlpha).Name)
        Assert.Equal("alpha", ms.Tables.Item("alpha").Name)
        ' GetIndex returns -1 for a name that isn't cached.
        Assert.Equal(-1, ms.Tables.GetIndex("missing"))

        ' The server makes no table without columns, and the cache stays as it was.
        Assert.Equal(-1, ms.Tables.Add("gamma"))
        Assert.Equal(-1, ms.Tables.GetIndex("gamma"))
        Execute("CREATE TABLE `price-log` (id INT)")
        ' Adding a table that already exists on the server appends it at the end of the cache and
        ' returns its new index; the hyphen in its name must survive the statement.
        Assert.Equal(iCount, ms.Tables.Add("price-log"))
        Assert.Equal("price-log", ms.Tables.Item(iCount).Name)
        Assert.True(ms.Tables.ClearCache())
        ' ClearCache refills from the server, which now has the one extra table.
        Assert.Equal(iCount + 1, ms.Tables.Count)
        ' Remove returns 0 here and drops the table on the server as well as from the cache.
        Assert.Equal(0, ms.Tables.Remove(ms.Tables.GetIndex("price-log")))
        Assert.False(ServerHasTable("price-log"))
        Assert.Equal(-1, ms.Tables.GetIndex("price-log"))

        Assert.True(ms.Disconnect())
        Assert.Equal("Disconnected", sEvents.Last)
        Assert.Equal(cmsState.Disconnected, ms.State)
        ' Disconnect takes the table cache offline along with the connection.
        Assert.Equal(cmsDataState.Offline, ms.Tables.State)
    End Sub

    <Fact>
    Public Sub ConnectToAPortWithNoServerFails()
        Dim ms As New clsMYSQL
        ms.msql = New MySqlConnection
        ' FreePort returns a port with no listener, so Connect returns False.
        Assert.False(ms.Connect("localhost", FreePort(), DbName, DbUser, DbPassword))
        Assert.NotEqual(cmsState.Connected, ms.State)
    End Sub
End Class

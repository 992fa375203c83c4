Imports System.Net.Sockets
Imports MySql.Data.MySqlClient
Imports Xunit

''' <summary>
''' Each test runs the built program as its own process through RunningProgram and judges it by its
''' output and exit code.
''' </summary>
Public Class ProgramTests

    Private Shared Function NoDatabase() As Dictionary(Of String, String)
        ' MySQL is pointed at a free port where nothing listens, so the program runs with no
        ' database connection.
        Return New Dictionary(Of String, String) From {{"MySQLServer", "localhost"}, {"MySQLPort", FreePort().ToString}}
    End Function

    <Fact>
    Public Sub StartsLoadsPluginsAndEndsOnEnter()
        Using p As New RunningProgram(NoDatabase(), PluginTests.PluginFile)
            ' Finish closes standard input, which ends the program, and 0 means it shut down
            ' normally.
            Assert.Equal(0, p.Finish())
            Dim sOut As String = p.Output
            ' Each startup and shutdown line must appear, including the ports 1412 and 3254 of the
            ' two threads and the loaded plugin rule.
            For Each sLine As String In {"Initializing eDataLoader...", "Initializing Aggregations...", "Initializing Threads...", "Initializing Thread Controller...", ":1412", ":3254", "Loading Plugins...", "Plugin Aggregation ""SUMOFSQUARES""", "Connecting to MySQL...", "Unloading Plugins...", "Removing Aggregations...", "Killing Threads..."}
                Assert.Contains(sLine, sOut)
            Next
            ' With no connection, no table is ever listed.
            Assert.DoesNotContain("Table ", sOut)
        End Using
    End Sub

    <Theory>
    <InlineData(1412, "Controller")>
    <InlineData(3254, "HistoricSync")>
    Public Sub ThreadPrintsEachFramedMessage(ByVal iPort As Integer, ByVal sName As String)
        Using p As New RunningProgram(NoDatabase())
            ' The threads listen on the machine's own address, which ProgramAddress gives only
            ' inside the test namespace.
            Dim client As TcpClient = ConnectedClient(ProgramAddress(), iPort)
            Send(client, Bytes("ping" & Chr(181) & "a" & Chr(180) & "Qb" & Chr(181)))
            Assert.True(p.WaitFor(sName & ">" & vbTab & "ping"), p.Output)
            ' The escaped second message is printed decoded, with Chr(181) back in place of its
            ' escape.
            Assert.True(p.WaitFor(sName & ">" & vbTab & "a" & ChrW(181) & "b"), p.Output)
            ' The client is closed before Finish so the program can end with no link open.
            client.Close()
            Assert.Equal(0, p.Finish())
        End Using
    End Sub

    <Fact>
    Public Sub ListsEveryTableOnceTheMessageBoxIsClosed()
        ' The server's own table list is read first, so the program's count and names can be
        ' checked against it.
        Dim sTables As New List(Of String)
        Using conn As New MySqlConnection(MySqlTests.ConnectionString)
            conn.Open()
            Dim comm As MySqlCommand = conn.CreateCommand
            comm.CommandText = "CREATE TABLE IF NOT EXISTS alpha (id INT); CREATE TABLE IF NOT EXISTS beta (id INT)"
            comm.ExecuteNonQuery()
            comm.CommandText = "SHOW TABLES"
            Using reader As MySqlDataReader = comm.ExecuteReader
                While reader.Read
                    sTables.Add(reader.GetString(0))
                End While
            End Using
        End Using
        Dim settings As New Dictionary(Of String, String) From {{"MySQLServer", "localhost"}, {"MySQLPort", "3306"}, {"MySQLDatabase", DbName}, {"MySQLUsername", DbUser}, {"MySQLPassword", DbPassword}}
        Using p As New RunningProgram(settings)
            ' On connecting, the program shows a message box; xdotool finds its visible window,
            ' focuses the first match and presses Return, polling until "MySQL Connection
            ' Established" is printed.
            Assert.True(WaitUntil(Function()
                                      Dim sWindow As String = Xdotool("search --onlyvisible --name eDataLoader").Trim
                                      If sWindow.Length > 0 Then Xdotool("windowfocus --sync " & sWindow.Split(vbLf)(0) & " key Return")
                                      Return p.Output.Contains("MySQL Connection Established")
                                  End Function, 30), "the message box was not shown and closed:" & vbLf & p.Output)
            ' The count in brackets must equal the number of tables the server reported.
            Assert.True(p.WaitFor("Fetching Tables...[" & sTables.Count & "]"), p.Output)
            For Each sTable As String In sTables
                Assert.True(p.WaitFor("Table """ & sTable & """ found."), p.Output)
            Next
            Assert.Equal(0, p.Finish())
        End Using
    End Sub

    Private Shared Function Xdotool(ByVal sArgs As String) As String
        Dim psi As New ProcessStartInfo("xdotool", sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using proc As Process = Process.Start(psi)
            ' Standard output is read to the end before WaitForExit, so a full pipe can't block
            ' xdotool.
            Xdotool = proc.StandardOutput.ReadToEnd
            proc.WaitForExit()
        End Using
    End Function
End Class

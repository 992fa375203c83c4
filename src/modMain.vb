' Main registers a fixed set of aggregation objects in the global Aggregations collection, each
' under its own Key(). It then adds a controller thread and a historic sync thread to Threads,
' loads plugins and opens a MySQL connection through ms, whose Connecting and Connected events
' write progress to the console. Main then blocks until a console line is entered and tears down
' plugins, aggregations and threads in that order. LoadCTCStockFile parses pipe-delimited quote
' lines and files each close price into nested day, hour, half-hour and minute-within-half lists
' of a caller-supplied object.
Imports MySql.Data.MySqlClient
Imports System.Threading
Imports System.IO

Module modMain

    ''' <summary>
    ''' WithEvents is what lets the Handles clauses on ms_Connected and ms_Connecting bind to this
    ''' instance.
    ''' </summary>
    Dim WithEvents ms As New clsMYSQL

    ''' <summary>
    ''' Module-level and public, so these collections are shared by the whole program; Main creates
    ''' both, and clears and releases Aggregations at shutdown.
    ''' </summary>
    Public Aggregations As colAggregations
    Public Threads As colThreader


    Public dTest As Double = 0


    ''' <summary>
    ''' Returns the full paths of the *.dat files directly inside sPath, not in subfolders. With no
    ''' matches, ReDim to -1 yields an empty array.
    ''' </summary>
    Private Function GetFiles(ByVal sPath As String) As String()
        Dim i As Integer

        Dim sFiles() As String
        Dim colFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(sPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.dat")
        With colFiles
            i = 0
            ReDim sFiles(.Count - 1)
            For Each sFileTmp As String In colFiles

                ' Copies by position with counter i rather than using sFileTmp; both walk the same
                ' collection in order.
                sFiles(i) = .Item(i)
                i += 1

            Next

        End With
        Return sFiles

    End Function
    ''' <summary>
    ''' Reads the whole file into memory at once, and only the Close value of each record is stored
    ''' into tc.
    ''' </summary>
    Public Sub LoadCTCStockFile(ByRef tc As clsTimeCalc, ByVal filename As String)
        Dim qTemperary As New clsQuote

        ' A value of -1 marks that no record has been seen yet, so the first record never counts
        ' as a change.
        Dim iLastDay As Double = -1
        Dim iLastHour As Double = -1
        Dim iLastHalfHour As Double = -1
        Dim iLastQuarterHour As Double = -1

        Dim iDayIndex As Integer = 0
        Dim iHourIndex As Integer = 0
        Dim iHalfHourIndex As Integer = 0
        Dim iQuarterHourIndex As Integer = 0

        Dim bDayChange As Boolean = False
        Dim bHourChange As Boolean = False
        Dim bHalfHourChange As Boolean = False
        Dim bQuarterHourChange As Boolean = False

        For Each sTmp As String In IO.File.ReadAllLines(filename)

            If sTmp.Length > 0 Then

                Dim sRecord() As String = Split(sTmp, "|")

                ' UBound above 4 means at least six fields, so shorter lines are skipped and extra
                ' fields are ignored.
                If UBound(sRecord) > 4 Then

                    ' One quote object is reused for every line, and CDbl throws on a non-numeric
                    ' field, which aborts the whole load.
                    qTemperary.SetAll(sRecord(0), CDbl(sRecord(1)), CDbl(sRecord(2)), CDbl(sRecord(3)), CDbl(sRecord(4)), CDbl(sRecord(5)))

                    ' The day index grows whenever the day of month differs from the previous
                    ' record, so records on the 3rd, 3rd and 4th get indices 0, 0 and 1.
                    If Not iLastDay = qTemperary.Timestamp.Day Then

                        If Not iLastDay = -1 Then
                            iDayIndex += 1
                            bDayChange = True
                        End If

                        iLastDay = qTemperary.Timestamp.Day

                    End If

                    If Not iLastHour = qTemperary.Timestamp.Hour Then
                        If Not iLastHour = -1 Then
                            iHourIndex += 1
                            bHourChange = True
                        End If
                        iLastHour = qTemperary.Timestamp.Hour

                    End If

                    ' The half value is 0 for minutes 0 to 29 and 1 for minutes 30 to 59.
                    If iLastHalfHour <> IIf(qTemperary.Timestamp.Minute > 29, 1, 0) Then

                        If Not iLastHalfHour = -1 Then
                            iHalfHourIndex = IIf(qTemperary.Timestamp.Minute > 29, 1, 0)
                            bHalfHourChange = True
                        End If
                        iLastHalfHour = IIf(qTemperary.Timestamp.Minute > 29, 1, 0)

                    End If


                    If Not iLastQuarterHour = qTemperary.Timestamp.Minute Then

                        If Not iLastQuarterHour = -1 Then
                            iQuarterHourIndex += 1
                            bQuarterHourChange = True
                        End If
                        ' Stores the minute within its half hour, so minute 47 gives 47 - 30 = 17.
                        iLastQuarterHour = (qTemperary.Timestamp.Minute - IIf(qTemperary.Timestamp.Minute > 29, 30, 0))

                    End If

                    ' A coarser change resets the finer trackers to 0.
                    If bDayChange Then iLastHour = 0
                    If bDayChange Or bHourChange Then iLastHalfHour = 0
                    If bDayChange Or bHourChange Or bHalfHourChange Then iLastQuarterHour = 0

                    If iDayIndex > 5 Then
                        MsgBox("eep")
                    End If

                    ' The storage indices are recomputed from the timestamp itself, so a 14:47
                    ' quote goes to hour 14, half 1, slot 17.
                    iHourIndex = qTemperary.Timestamp.Hour
                    iHalfHourIndex = IIf(qTemperary.Timestamp.Minute > 29, 1, 0)
                    iQuarterHourIndex = (qTemperary.Timestamp.Minute - IIf(qTemperary.Timestamp.Minute > 29, 30, 0))

                    ' Only the day position comes from the running counter, and the value is set
                    ' through the innermost list's indexer with argument -1.
                    tc.List(iDayIndex).List(iHourIndex).List(iHalfHourIndex).List(iQuarterHourIndex)(-1) = qTemperary.Close

                End If

            End If

        Next

    End Sub


    Sub Main()

        Console.WriteLine("Initializing eDataLoader...")

        Console.WriteLine("Initializing Aggregations...")
        ' load all on-board aggregations
        Aggregations = New colAggregations
        Dim agg As clsAggregation
        With Aggregations
            agg = New aggAverageAntiMode
            .Add(agg.Key(), agg)
            agg = New aggAverageMedian
            .Add(agg.Key(), agg)
            agg = New aggAverageMode
            .Add(agg.Key(), agg)
            agg = New aggAverageWeightedMedian
            .Add(agg.Key(), agg)
            agg = New aggClose
            .Add(agg.Key(), agg)
            agg = New aggDistinct
            .Add(agg.Key(), agg)
            agg = New aggHigh
            .Add(agg.Key(), agg)
            agg = New aggHighAntiMode
            .Add(agg.Key(), agg)
            agg = New aggHighMedian
            .Add(agg.Key(), agg)
            agg = New aggHighMode
            .Add(agg.Key(), agg)
            agg = New aggHighWeightedMedian
            .Add(agg.Key(), agg)
            agg = New aggLow
            .Add(agg.Key(), agg)
            agg = New aggLowAntiMode
            .Add(agg.Key(), agg)
            agg = New aggLowMedian
            .Add(agg.Key(), agg)
            agg = New aggLowMode
            .Add(agg.Key(), agg)
            agg = New aggLowWeightedMedian
            .Add(agg.Key(), agg)
            agg = New aggMean
            .Add(agg.Key(), agg)
            agg = New aggMultiply
            .Add(agg.Key(), agg)
            agg = New aggOpen
            .Add(agg.Key(), agg)
            agg = New aggRunningAverage
            .Add(agg.Key(), agg)
            agg = New aggSum
            .Add(agg.Key(), agg)

        End With

        Console.WriteLine("Initializing Threads...")
        Threads = New colThreader

        Console.WriteLine("Initializing Thread Controller...")
        ' load standard threads
        Dim t As clsThread
        ' The controller is added first, then the historic sync thread, which receives the Threads
        ' collection itself.
        t = New trdController 'up, controller (obviously :-p)
        Threads.Add(t)
        t = New trdHistoricSync(Threads, "HistoricSync")
        Threads.Add(t)

        Console.WriteLine("Loading Plugins...")
        Dim pCollection As New colPlugins

        pCollection.populateAvailable("")

        ' A new MySqlConnection is assigned before Connect, and the server, port, database and
        ' credentials come from My.Settings.
        ms.msql = New MySqlConnection
        ms.Connect(My.Settings.MySQLServer, My.Settings.MySQLPort, My.Settings.MySQLDatabase, My.Settings.MySQLUsername, My.Settings.MySQLPassword)

        ' wait for shutdown
        Console.ReadLine()
        ' Console.ReadLine returns once a line is entered, and that begins this teardown.
        Console.WriteLine("Unloading Plugins...")

        pCollection.clearLoaded()

        Console.WriteLine("Removing Aggregations...")
        Aggregations.Clear()
        Aggregations = Nothing

        ' After the threads are cleared, End stops the process immediately.
        Console.WriteLine("Killing Threads...")
        Threads.Clear()

        End

    End Sub

    ''' <summary>
    ''' Prints the table count, then each table's name in index order.
    ''' </summary>
    Private Sub ms_Connected() Handles ms.Connected

        MsgBox(1)


        Console.Write("MySQL Connection Established...Fetching Tables...")

        Dim iTableCount As Integer = ms.Tables.Count()
        Dim iTableIndex As Integer = 0

        Console.WriteLine("[" & iTableCount.ToString & "]")

        ' The guard is needed because Do...Loop While runs its body once before testing. With a
        ' count of 0 it would otherwise read table 0, which does not exist.
        If iTableCount > 0 Then
            Do
                Console.WriteLine("Table """ & ms.Tables.Item(iTableIndex).Name & """ found.")

                ' Table indices run from 0 to the count less one.
                iTableIndex += 1
            Loop While iTableIndex < iTableCount
        End If

    End Sub

    Private Sub ms_Connecting() Handles ms.Connecting
        Console.WriteLine("Connecting to MySQL...")
    End Sub

End Module

''' <summary>
''' Runs Downloader as the example host does, on a fresh database made from src/schema.sql, against
''' the quote-site stand-in serving a data file written by each test. Day n is n days before today.
''' </summary>
Public Class DownloaderTests
    Private Shared ReadOnly dataFile As String = Path.GetTempFileName()
    Private Shared ReadOnly port As Integer = QuoteSite.Server.Start(0, dataFile)
    ''' <summary>
    ''' xUnit constructs the class for each test, so each test gets its own fresh database file made
    ''' in the constructor.
    ''' </summary>
    Private ReadOnly db As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
    Private ReadOnly log As New List(Of String)
    Private completed As Integer, aborted As Integer

    Public Sub New()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
        example.Program.CreateDatabase(db)
    End Sub

    ''' <summary>
    ''' D(0) is today, D(1) yesterday, and so on.
    ''' </summary>
    Private Shared Function D(ByVal n As Integer) As Date
        Return Today.AddDays(-n)
    End Function

    ''' <summary>A code and its days from day oldest to day newest; day n closes at base + 5 + n.</summary>
    Private Shared Function Stock(ByVal code As String, ByVal oldest As Integer, ByVal newest As Integer, Optional ByVal base As Integer = 100) As IEnumerable(Of String)
        ' The index 998407 gets an empty market suffix and every other code gets ".t". Range
        ' yields newest..oldest and Reverse writes the oldest day first. For example,
        ' Stock("1301", 5, 0) writes days 5 down to 0, with day 0 closing at 100+5+0 = 105.
        Return {"code," & code & ",銘柄" & code & ",東証1部,100," & If(code = "998407", "", ".t")}.Concat(
            Enumerable.Range(newest, oldest - newest + 1).Reverse().Select(Function(n) String.Format("day,{0},{1:yyyy-MM-dd},{2},{3},{4},{5},{6}", code, D(n), base + n, base + 10 + n, base - 10 + n, base + 5 + n, 1000 + n)))
    End Function

    ''' <summary>
    ''' Overwrites the whole file, so a second Data call replaces the first one's days rather than
    ''' adding to them.
    ''' </summary>
    Private Shared Sub Data(ByVal ParamArray parts As IEnumerable(Of String)())
        File.WriteAllLines(dataFile, parts.SelectMany(Function(p) p))
    End Sub

    Private Sub Run(ByVal startDate As Date, Optional ByVal deleteStartDate As Date = Nothing, Optional ByVal threads As Integer = 1,
                    Optional ByVal abortOn As String = Nothing, Optional ByVal dbPath As String = Nothing)
        Dim dl As New Downloader()
        dl.dbPath = If(dbPath, db)
        dl.numOfThreads = threads
        ' With two tries allowed, an unreachable site yields exactly two retry lines and then the
        ' overflow line.
        dl.retryMax = 2
        ' Several tests call Run twice, so the log and counts only describe the latest run.
        log.Clear() : completed = 0 : aborted = 0
        AddHandler dl.LogAdded, Sub(line)
                                    ' The lock keeps the list whole should LogAdded be raised from
                                    ' more than one thread at once.
                                    SyncLock log
                                        log.Add(line)
                                    End SyncLock
                                    ' Aborting from inside the handler stops the run right at the
                                    ' first log line containing the marker.
                                    If abortOn IsNot Nothing AndAlso line.Contains(abortOn) Then dl.Abort()
                                End Sub
        AddHandler dl.Completed, Sub() completed += 1
        AddHandler dl.Aborted, Sub() aborted += 1
        Dim dlgt As New Downloader.AsyncDelegate(AddressOf dl.BeginDiffDownload)
        ' The counts checked afterwards are those raised by the time BeginDiffDownload returns.
        ' The assert fails if it has not returned within 60 seconds.
        Assert.True(dlgt.BeginInvoke(startDate, deleteStartDate, Nothing, Nothing).AsyncWaitHandle.WaitOne(60000))
    End Sub

    Private Function Scalar(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Dim conn As New OleDbConnection
        conn.ConnectionString = "Data source=" & db
        conn.Open()
        Dim cmd As New OleDbCommand(sql, conn)
        For Each v In values
            cmd.Parameters.AddWithValue("v", v)
        Next
        Try
            Return cmd.ExecuteScalar()
        Finally
            conn.Close()
        End Try
    End Function

    <Fact>
    Public Sub FirstDownloadStoresQuotesAndHistory()
        ' 1333 has no day 0, so it did not trade on the latest day.
        Data(Stock("998407", 5, 0), Stock("1301", 5, 0), Stock("1333", 5, 1))
        Run(D(10), threads:=3)
        Assert.Equal({1, 0}, {completed, aborted})
        Assert.Contains("直近立会日: " & D(0).ToShortDateString, log)
        Assert.Contains("前立会日: " & D(1).ToShortDateString, log)
        Assert.Equal(3, CInt(Scalar("select count(*) from 銘柄")))
        Assert.Equal("1301.t", Scalar("select 拡張子付コード from 銘柄 where コード='1301'"))
        ' History from startDate to the previous trading day, and the latest day copied from the quote.
        Assert.Equal(6, CInt(Scalar("select count(*) from 日足 where コード='1301'")))
        ' Day 0 closes at 100+5+0 = 105.
        Assert.Equal(105, CInt(Scalar("select 終値 from 日足 where コード='1301' and 日付=?", D(0))))
        Assert.Equal(6, CInt(Scalar("select count(*) from 日足 where コード='998407'")))
        ' A code that did not trade on the latest day keeps its own quote date and gets no copy.
        Assert.Equal(D(1), CDate(Scalar("select 日付 from 銘柄 where コード='1333'")))
        ' Days 5..1 make 5 rows.
        Assert.Equal(5, CInt(Scalar("select count(*) from 日足 where コード='1333'")))
    End Sub

    <Fact>
    Public Sub LaterRunFetchesOnlyDaysAfterTheLastStored()
        ' The first run stores through day 2. The second adds day 1 from history and day 0 from
        ' the quote.
        Data(Stock("998407", 5, 2), Stock("1301", 5, 2))
        Run(D(10))
        Data(Stock("998407", 5, 0), Stock("1301", 5, 0))
        Run(D(10))
        Assert.Equal(1, completed)
        Assert.Contains("[1] 時系列情報取得(コード: 1301.t, 期間: " & D(1).ToShortDateString & "～" & D(1).ToShortDateString & ")", log)
        Assert.Equal(D(0), CDate(Scalar("select 日付 from 銘柄 where コード='1301'")))
        ' Six rows over six distinct dates means no day was stored twice.
        Assert.Equal(6, CInt(Scalar("select count(*) from 日足 where コード='1301'")))
        Assert.Equal(6, CInt(Scalar("select count(distinct 日付) from 日足 where コード='1301'")))
    End Sub

    <Fact>
    Public Sub DeleteStartDateFetchesThoseDaysAgain()
        Data(Stock("998407", 5, 0), Stock("1301", 5, 0))
        Run(D(10))
        ' The base rises to 200, so refetched days differ from those kept.
        Data(Stock("998407", 5, 0, 200), Stock("1301", 5, 0, 200))
        Run(D(10), D(2))
        Assert.Equal(1, completed)
        ' Day 3 lies before the delete date and keeps 100+5+3 = 108, while day 2 is refetched as
        ' 200+5+2 = 207.
        Assert.Equal(108, CInt(Scalar("select 終値 from 日足 where コード='1301' and 日付=?", D(3))))
        Assert.Equal(207, CInt(Scalar("select 終値 from 日足 where コード='1301' and 日付=?", D(2))))
        Assert.Equal(6, CInt(Scalar("select count(*) from 日足 where コード='1301'")))
    End Sub

    <Fact>
    Public Sub SplitsSetTheAdjustmentFactor()
        ' 1301 has no row on its split date, so the next day's row takes it. 1332 splits on the quote date.
        Data(Stock("998407", 5, 0), Stock("1301", 5, 0).Where(Function(l) Not l.Contains(D(3).ToString("yyyy-MM-dd"))),
             {"split,1301," & D(3).ToString("yyyy-MM-dd") & ",2"}, Stock("1332", 5, 0), {"split,1332," & D(0).ToString("yyyy-MM-dd") & ",4"})
        Run(D(10))
        ' The ratio 2 gives a factor of 1/2 on day 2, the first stored day after the split.
        Assert.Equal(0.5, CDbl(Scalar("select 調整係数 from 日足 where コード='1301' and 日付=?", D(2))))
        Assert.Equal(1, CInt(Scalar("select count(*) from 日足 where 調整係数<>0 and コード='1301'")))
        ' 1301's split is not on the quote date, so the code row keeps 0. 1332's ratio 4 on day 0
        ' gives 1/4 on both its code row and its day-0 row.
        Assert.Equal(0, CDbl(Scalar("select 調整係数 from 銘柄 where コード='1301'")))
        Assert.Equal(0.25, CDbl(Scalar("select 調整係数 from 銘柄 where コード='1332'")))
        Assert.Equal(0.25, CDbl(Scalar("select 調整係数 from 日足 where コード='1332' and 日付=?", D(0))))
    End Sub

    <Fact>
    Public Sub HistoryLongerThanAPageIsReadPageByPage()
        Data(Stock("998407", 1, 0), Stock("1301", 60, 0))
        Run(D(70))
        Assert.Equal(1, completed)
        Assert.Equal(61, CInt(Scalar("select count(distinct 日付) from 日足 where コード='1301'")))
    End Sub

    <Fact>
    Public Sub AbortStopsTheRunAndRaisesAbortedOnce()
        Data(Stock("998407", 5, 0), Stock("1301", 5, 0))
        ' While the quotes are fetched, a free worker slot is waited for.
        Run(D(10), threads:=2, abortOn:="1301～1350")
        Assert.Equal({0, 1}, {completed, aborted})
        ' The run stopped before the latest trading day was logged.
        Assert.DoesNotContain(log, Function(l) l.StartsWith("直近立会日"))
        ' In the last worker, the end of the run is waited for.
        Run(D(10), threads:=2, abortOn:="現在値情報コピー(コード: 998407")
        Assert.Equal({0, 1}, {completed, aborted})
    End Sub

    <Fact>
    Public Sub DatabaseThatCannotBeOpenedIsLoggedAndAborts()
        ' The parent directory does not exist, so opening the database fails.
        Run(D(10), dbPath:=Path.Combine(db & ".missing", "kdb.db"))
        Assert.Equal({0, 1}, {completed, aborted})
        ' Exactly one log line, the failure, is written before Aborted.
        Assert.NotEmpty(Assert.Single(log))
    End Sub

    <Fact>
    Public Sub UnreachableSiteAbortsAfterRetryMaxTries()
        Data(Stock("998407", 5, 0))
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        Run(D(10))
        Assert.Equal({0, 1}, {completed, aborted})
        ' These are the only retry lines, and they come in this order.
        Assert.Equal({"[1] リトライ1回目", "[1] リトライ2回目", "[1] リトライ回数オーバ"}, log.Where(Function(l) l.Contains("リトライ")))
    End Sub

    <Fact>
    Public Sub CodeWithoutHistoryStoresNoHistoryAndTheRunGoesOn()
        ' 1301 first trades on the latest day, so its history page says データはありません.
        Data(Stock("998407", 5, 0), Stock("1301", 0, 0), Stock("1332", 5, 0))
        Run(D(10))
        Assert.Equal(1, completed)
        Assert.Contains(log, Function(l) l.Contains("時系列情報取得(コード: 1301.t"))
        ' 1301 has no day before day 0, so its history page is empty.
        Assert.Equal(0, CInt(Scalar("select count(*) from 日足 where コード='1301' and 日付<?", D(0))))
        ' 1332, after 1301, still gets its usual 6 rows.
        Assert.Equal(6, CInt(Scalar("select count(*) from 日足 where コード='1332'")))
    End Sub

End Class

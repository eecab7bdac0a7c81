' Downloads stock quotes from web pages into a Jet database. Current quotes for batches of codes
' go to the 銘柄 table, and daily price history goes to the 日足 table. BeginDiffDownload drives three
' steps on the caller's thread. First it dispatches GetDetailInfo for each code batch onto pool
' threads. Next it derives the latest and previous trading days from the NIKKEI_AVE row. Last it
' dispatches GetTimeSeriesInfo for every stored 銘柄 row, filling history from the last stored day
' onward. Workers are tracked in arArray slots that WaitForFreeSlot and WaitForAllWorkers poll,
' and all of them share one OleDb connection and its prepared commands under SyncLock conn. A
' failure in any worker sets the shared aborting flag, so the dispatcher drains the slots and
' raises Aborted instead of Completed.
Imports System.Threading
Imports System.Net
Imports System.Data.OleDb
Imports System.Text
Imports System.IO

Public Class Downloader

#Region "イベント"
    ''' <summary>
    ''' Raised once, at the end of BeginDiffDownload, after every step has finished with aborting
    ''' unset; it runs on the thread that called BeginDiffDownload.
    ''' </summary>
    Public Event Completed()
    ''' <summary>
    ''' Every raise is in BeginDiffDownload or in the wait methods it calls, so handlers run on the
    ''' thread that called BeginDiffDownload, not on a worker thread.
    ''' </summary>
    Public Event Aborted()
    ''' <summary>
    ''' Also raised from worker pool threads, so handlers can run concurrently and off the caller's
    ''' thread; worker messages carry a "[n]" slot prefix, where n is 0 for the synchronous index
    ''' fetch.
    ''' </summary>
    Public Event LogAdded(ByVal log As String)

    ''' <summary>
    ''' Its parameter list matches BeginDiffDownload's.
    ''' </summary>
    Public Delegate Sub AsyncDelegate(ByVal startDate As Date, ByVal deleteStartDate As Date)

#End Region

#Region "メンバ変数"
    ''' <summary>日経平均コード</summary>
    Private Const NIKKEI_AVE As String = "998407"

    ''' <summary>
    ''' Chooses how many code batches the first step requests: 175 (i = 0..174) when True, otherwise
    ''' 15 (i = 0..14).
    ''' </summary>
    Public licensed As Boolean
    ''' <summary>
    ''' Sets the number of worker slots in arArray and, plus one, the HTTP connection limit. It must
    ''' be at least 1; with 0, WaitForFreeSlot never finds a slot and polls until aborting is set.
    ''' </summary>
    Public numOfThreads As Integer = 1
    ''' <summary>
    ''' Used twice: as the attempt count for each download in GetHTML and as the count of parse
    ''' retries in GetDetailInfo. One batch can therefore make up to retryMax × retryMax requests.
    ''' With 0, GetHTML fails at once and sets aborting.
    ''' </summary>
    Public retryMax As Integer = 10
    ''' <summary>
    ''' Supplies both the Jet data source and the file whose length the size check reads.
    ''' </summary>
    Public dbPath As String
    ''' <summary>
    ''' Set by Abort, by any worker after retries run out or an exception, and by the database size
    ''' check. GetHTML, GetTimeSeriesInfo and WaitForFreeSlot poll it.
    ''' </summary>
    Private aborting As Boolean = False

    ''' <summary>
    ''' Shared by the dispatcher and every worker. Worker uses and the row loop's uses are wrapped
    ''' in SyncLock conn, and the dispatcher uses it unlocked only between steps, when no worker is
    ''' running. The prepared commands share their parameter collections, so values must be set and
    ''' executed inside the same lock.
    ''' </summary>
    Private conn As OleDbConnection

    ''' <summary>
    ''' The six commands are built once in New against conn and prepared again at the start of each
    ''' run; GetDetailInfo uses the 銘柄 ones and GetTimeSeriesInfo the 日足 ones.
    ''' </summary>
    Private cmdDetailInfoSelect As OleDbCommand
    Private cmdDetailInfoInsert As OleDbCommand
    Private cmdDetailInfoUpdate As OleDbCommand
    Private cmdTimeSeriesInfoSelect As OleDbCommand
    Private cmdTimeSeriesInfoInsert As OleDbCommand
    Private cmdTimeSeriesInfoUpdate As OleDbCommand

    ''' <summary>
    ''' Holds one IAsyncResult per worker slot. Nothing means the slot has not been used in this
    ''' run, and a completed result marks the slot free for reuse.
    ''' </summary>
    Private arArray As IAsyncResult()

#End Region

    ''' <summary>
    ''' OleDb binds "?" placeholders by position, not by name, so each Add sequence must follow the
    ''' placeholder order of its SQL. The names serve only for lookup through Item, which is why
    ''' code comes last in both update commands, matching the where clause. conn gets its connection
    ''' string only in BeginDiffDownload.
    ''' </summary>
    Public Sub New(Optional ByVal l As Boolean = False)
        licensed = l
        conn = New OleDbConnection

        '*************************************************************************************************
        '株価四本値情報の現在値情報を格納するためのコマンドオブジェクトを作成する
        '*************************************************************************************************
        cmdDetailInfoSelect = New OleDbCommand("select 日付 from 銘柄 where コード=?", conn)
        cmdDetailInfoSelect.Parameters.Add("code", OleDbType.VarChar, 16)

        cmdDetailInfoInsert = New OleDbCommand("insert into 銘柄 " & _
                                               "(コード, 名称, 市場, 拡張子付コード, 単元株数, 日付, 始値, 高値, 安値, 終値, 出来高, 調整係数) " & _
                                               "values (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)", _
                                               conn)
        With cmdDetailInfoInsert.Parameters
            .Add("code", OleDbType.VarChar, 16)
            .Add("name", OleDbType.VarChar, 64)
            .Add("market", OleDbType.VarChar, 32)
            .Add("fullcode", OleDbType.VarChar, 16)
            .Add("unit", OleDbType.Integer)
            .Add("date", OleDbType.Date)
            .Add("valstart", OleDbType.BigInt)
            .Add("valhigh", OleDbType.BigInt)
            .Add("vallow", OleDbType.BigInt)
            .Add("valend", OleDbType.BigInt)
            .Add("sell", OleDbType.BigInt)
            .Add("divide", OleDbType.Double)
        End With

        cmdDetailInfoUpdate = New OleDbCommand("update 銘柄 set 名称=?, 市場=?, 拡張子付コード=?, 単元株数=?, " & _
                                               "日付=?, 始値=?, 高値=?, 安値=?, 終値=?, 出来高=?, 調整係数=? " & _
                                               "where コード=?", conn)
        With cmdDetailInfoUpdate.Parameters
            .Add("name", OleDbType.VarChar, 64)
            .Add("market", OleDbType.VarChar, 32)
            .Add("fullcode", OleDbType.VarChar, 16)
            .Add("unit", OleDbType.Integer)
            .Add("date", OleDbType.Date)
            .Add("valstart", OleDbType.BigInt)
            .Add("valhigh", OleDbType.BigInt)
            .Add("vallow", OleDbType.BigInt)
            .Add("valend", OleDbType.BigInt)
            .Add("sell", OleDbType.BigInt)
            .Add("divide", OleDbType.Double)
            .Add("code", OleDbType.VarChar, 16)
        End With
        '*************************************************************************************************

        '*************************************************************************************************
        '株価四本値情報の時系列情報を格納するためのコマンドオブジェクトを作成する
        '*************************************************************************************************
        cmdTimeSeriesInfoSelect = New OleDbCommand("select コード from 日足 where コード=? And 日付=?", conn)
        With cmdTimeSeriesInfoSelect.Parameters
            .Add("code", OleDbType.VarChar, 16)
            .Add("dataDate", OleDbType.Date)
        End With

        cmdTimeSeriesInfoInsert = New OleDbCommand("insert into 日足 (コード, 日付, 始値, 高値, 安値, 終値, 出来高, 調整係数) " & _
                                                   "values (?, ?, ?, ?, ?, ?, ?, ?)", conn)
        With cmdTimeSeriesInfoInsert.Parameters
            .Add("code", OleDbType.VarChar, 16)
            .Add("dataDate", OleDbType.Date)
            .Add("valstart", OleDbType.BigInt)
            .Add("valhigh", OleDbType.BigInt)
            .Add("vallow", OleDbType.BigInt)
            .Add("valend", OleDbType.BigInt)
            .Add("sell", OleDbType.BigInt)
            .Add("divide", OleDbType.Double)
        End With

        cmdTimeSeriesInfoUpdate = New OleDbCommand("update 日足 set 始値=?, 高値=?, 安値=?, 終値=?, 出来高=?, 調整係数=? " & _
                                                   "where コード=? and 日付=?", conn)
        With cmdTimeSeriesInfoUpdate.Parameters
            .Add("valstart", OleDbType.BigInt)
            .Add("valhigh", OleDbType.BigInt)
            .Add("vallow", OleDbType.BigInt)
            .Add("valend", OleDbType.BigInt)
            .Add("sell", OleDbType.BigInt)
            .Add("divide", OleDbType.Double)
            .Add("code", OleDbType.VarChar, 16)
            .Add("dataDate", OleDbType.Date)
        End With
        '*************************************************************************************************

    End Sub

    ''' <summary>
    ''' Only sets the flag. Workers notice it when their next GetHTML returns or at their own
    ''' checks, and the dispatcher notices it at its next WaitForFreeSlot or WaitForAllWorkers.
    ''' BeginDiffDownload clears the flag at its start, so calling Abort before a run has no effect.
    ''' </summary>
    Public Sub Abort()
        aborting = True
    End Sub

    ''' <summary>
    ''' Polls every 10 ms and returns the lowest slot index that is unused or whose call has
    ''' completed. Once aborting is set, it stops handing out slots, waits until every started call
    ''' has completed, raises Aborted and returns -1; callers treat -1 as the signal to leave.
    ''' </summary>
    Public Function WaitForFreeSlot() As Integer
        Dim i As Integer, allDone As Boolean
        Do
            If aborting Then Exit Do

            For i = 0 To numOfThreads - 1
                If arArray(i) Is Nothing OrElse arArray(i).IsCompleted Then
                    Return i
                End If
            Next

            Thread.Sleep(10)
        Loop

        ' Reached only through the abort exit above, so no new work is started while the running
        ' calls finish.
        Do
            allDone = True
            For i = 0 To numOfThreads - 1
                If arArray(i) IsNot Nothing AndAlso arArray(i).IsCompleted = False Then
                    allDone = False
                End If
            Next

            Thread.Sleep(10)
        Loop Until allDone = True

        RaiseEvent Aborted()
        Return -1
    End Function

    ''' <summary>
    ''' Polls every 10 ms until no slot holds an incomplete call, sleeping at least once. It then
    ''' raises Aborted and returns False if a worker or Abort set the flag, and returns True
    ''' otherwise.
    ''' </summary>
    Public Function WaitForAllWorkers() As Boolean
        Dim i As Integer, allDone As Boolean

        Do
            allDone = True
            For i = 0 To numOfThreads - 1
                If arArray(i) IsNot Nothing AndAlso arArray(i).IsCompleted = False Then
                    allDone = False
                End If
            Next

            Thread.Sleep(10)
        Loop Until allDone = True

        If aborting Then
            RaiseEvent Aborted()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Blocks the caller until all steps finish or an abort is drained. The caller passes
    ''' deleteStartDate to request the delete; leaving it at the Date default skips it.
    ''' </summary>
    Public Sub BeginDiffDownload(ByVal startDate As Date, ByVal deleteStartDate As Date)
        Dim i As Integer, j As Integer
        Dim codeNumber As Integer
        Dim lastStoredDate As Date, latestTradingDate As Date, endDate As Date, previousTradingDate As Date, latestDate As Object, dataStartDate As Date
        Dim listOfCodes As List(Of String)
        Dim dlgtGDI As GetDetailInfoDelegate
        Dim dlgtGTSI As GetTimeSeriesInfoDelegate
        Dim ex As Exception

        Dim cmd As OleDbCommand

        ' Cleared so that an abort from a previous run does not stop this one.
        aborting = False

        ' Fresh slots are sized from the current numOfThreads on each run.
        ReDim arArray(numOfThreads - 1)
        For i = 0 To numOfThreads - 1
            arArray(i) = Nothing
        Next

        ' Lets each worker have its own HTTP connection, plus one more. Idle connections are
        ' dropped after 30000 ms, which is 30 seconds.
        System.Net.ServicePointManager.DefaultConnectionLimit = numOfThreads + 1
        System.Net.ServicePointManager.MaxServicePointIdleTime = 30000

        Try
            conn.ConnectionString = _
                "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & dbPath
            conn.Open()
        Catch ex
            RaiseEvent LogAdded(ex.Message)
            RaiseEvent Aborted()
            Return
        End Try

        Try
            ' Date's Nothing is its default value, so the delete runs only when the caller
            ' supplies a date. It removes history for every code on or after that date, and the
            ' max-date queries below then restart each code from its remaining last stored day.
            If deleteStartDate <> Nothing Then
                RaiseEvent LogAdded(deleteStartDate.ToShortDateString & "以降の過去データを削除中...")
                cmd = New OleDbCommand("delete from 日足 where 日付>=?", conn)
                cmd.Parameters.AddWithValue("dataDate", deleteStartDate)
                cmd.ExecuteNonQuery()
            End If

            ' Prepared once conn is open; the workers reuse these prepared statements for every
            ' row they write.
            cmdDetailInfoSelect.Prepare()
            cmdDetailInfoInsert.Prepare()
            cmdDetailInfoUpdate.Prepare()
            cmdTimeSeriesInfoSelect.Prepare()
            cmdTimeSeriesInfoInsert.Prepare()
            cmdTimeSeriesInfoUpdate.Prepare()

            ' First step. Batch 0 holds only the index code. Batch i ≥ 1 holds up to 50
            ' consecutive codes starting at 1301 + (i − 1) × 50, so i = 1 gives 1301–1350 and i =
            ' 14 gives 1951–2000. When licensed, i = 174 starts at 9951, and the 9999 cap stops it
            ' after 49 codes.
            For i = 0 To IIf(licensed, 174, 14)
                listOfCodes = New List(Of String)
                If i = 0 Then '先頭には日経平均を入れておく
                    listOfCodes.Add(NIKKEI_AVE)
                Else
                    For j = 0 To 49
                        codeNumber = 1301 + ((i - 1) * 50) + j
                        If codeNumber > 9999 Then Exit For
                        ' codeNumber is an Integer; adding it to the list converts it to its
                        ' decimal string.
                        listOfCodes.Add(codeNumber)
                    Next
                End If

                ' Blocks until a slot frees. A negative value means an abort has already been
                ' drained and Aborted raised, so the sub just leaves, and Finally closes conn.
                j = WaitForFreeSlot()
                If j < 0 Then
                    Exit Sub
                End If

                dlgtGDI = New GetDetailInfoDelegate(AddressOf GetDetailInfo)
                ' Runs GetDetailInfo on a pool thread and logs it as slot j + 1, so log prefixes
                ' read [1] to [numOfThreads]. The Boolean result is not collected; a failure
                ' reaches the dispatcher only through aborting.
                arArray(j) = dlgtGDI.BeginInvoke(listOfCodes, startDate, j + 1, Nothing, Nothing)
            Next

            ' Every batch must have written its 銘柄 rows before the queries below read them.
            If WaitForAllWorkers() = False Then
                Exit Sub
            End If

            ' Must run after WaitForAllWorkers so batch 0 has written the index row. ExecuteScalar
            ' returns Nothing when the row does not exist.
            cmd = New OleDbCommand("select 日付 from 銘柄 where コード=?", conn)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("code", NIKKEI_AVE)
            latestDate = cmd.ExecuteScalar()
            If latestDate Is Nothing Then
                Throw New Exception("直近立会日が算出できませんでした")
            End If
            latestTradingDate = latestDate
            ' Starts from the calendar day before the latest trading day. The max query after the
            ' index history update turns this into a real trading day.
            previousTradingDate = latestTradingDate.AddDays(-1)

            RaiseEvent LogAdded("直近立会日: " & latestTradingDate.ToShortDateString)

            'DBに登録済みであればその日を、無ければstartDate
            lastStoredDate = Nothing
            ' max() over no matching rows returns one DBNull rather than Nothing, which is why
            ' IsDBNull is checked below. This command is kept and reused, by parameter name, for
            ' every code in the third step.
            cmd.CommandText = "select max(日付) from 日足 where コード=? and 日付<=?"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("code", OleDbType.VarChar, 16).Value = NIKKEI_AVE
            cmd.Parameters.Add("date", OleDbType.Date).Value = latestTradingDate
            cmd.Prepare()
            latestDate = cmd.ExecuteScalar()
            If IsDBNull(latestDate) Then
                dataStartDate = startDate
            Else
                lastStoredDate = latestDate
                ' Resumes on the day after the stored maximum so that stored history is not
                ' requested again; if the stored maximum is a Friday, the fetch starts on
                ' Saturday.
                dataStartDate = lastStoredDate.AddDays(1)
            End If

            ' Index history is brought up to date synchronously first. The max query below then
            ' lands on a real trading day, e.g. latest day Monday → previousTradingDate Sunday →
            ' stored max Friday.
            If dataStartDate <= previousTradingDate Then
                ' Called synchronously, with fullcode defaulting to the plain code and thread
                ' number 0. False means the flag is set; no wait method runs here, so Aborted is
                ' raised directly.
                If GetTimeSeriesInfo(NIKKEI_AVE, dataStartDate, previousTradingDate) = False Then
                    RaiseEvent Aborted()
                    Exit Sub
                End If
            End If

            ' Same command, with the code still NIKKEI_AVE; only the date bound changes.
            cmd.Parameters("date").Value = previousTradingDate
            latestDate = cmd.ExecuteScalar()
            If IsDBNull(latestDate) Then
                Throw New Exception("前立会日が算出できませんでした")
            End If
            ' Now holds the last day with index history on or before the calendar day before the
            ' latest trading day.
            previousTradingDate = latestDate

            RaiseEvent LogAdded("前立会日: " & previousTradingDate.ToShortDateString)

            '銘柄コードが取得できたら(最新)日足を取得してDBへ登録
            Dim sconn As New OleDbConnection
            sconn.ConnectionString = conn.ConnectionString
            sconn.Open()
            Try
                ' FileInfo caches the length, so Refresh is called before each check to read the
                ' current size.
                Dim fInfo As New IO.FileInfo(dbPath)
                ' Visits every 銘柄 row, including the index row and any rows from earlier runs that
                ' the first step did not refresh.
                Dim scmd As New OleDbCommand("select * from 銘柄 order by コード", sconn)
                Dim sReader As OleDbDataReader = scmd.ExecuteReader

                Dim code As String, fullcode As String, reco As Object
                Dim latestInfo As TimeSeriesInfo

                While sReader.Read
                    code = sReader("コード")
                    fullcode = sReader("拡張子付コード")

                    ' Workers are already running on conn, so the reused cmd must take the same
                    ' lock.
                    SyncLock conn
                        cmd.Parameters("code").Value = code
                        cmd.Parameters("date").Value = previousTradingDate
                        reco = cmd.ExecuteScalar
                    End SyncLock

                    ' With stored history, the next fetch starts on the day after its last stored
                    ' day up to previousTradingDate; a code with no history starts at the caller's
                    ' startDate.
                    If IsDBNull(reco) = False Then
                        lastStoredDate = reco
                        dataStartDate = lastStoredDate.AddDays(1)
                    Else
                        dataStartDate = startDate
                    End If

                    ' History is requested up to the row's quote date, capped at
                    ' previousTradingDate. The latest trading day is never taken from the history
                    ' pages; it is copied from this row through latestInfo. When the quote date
                    ' falls before dataStartDate, GetTimeSeriesInfo skips the history request.
                    ' This includes the default date stored when the quote read "---".
                    endDate = sReader("日付")
                    If endDate > previousTradingDate Then endDate = previousTradingDate

                    fInfo.Refresh()
                    ' Jet database files cannot grow past 2 GB. Setting aborting here makes the
                    ' following WaitForFreeSlot drain the workers and return -1.
                    If (fInfo.Length > 2000000000) Then
                        ' 2,000,000,000 bytes stays below 2³¹ = 2,147,483,648, which leaves room
                        ' for the writes of workers already running.
                        aborting = True
                        RaiseEvent LogAdded("DBファイルのサイズが2GBを超過しました。最適化後、再度収集を実行してください")
                    End If

                    i = WaitForFreeSlot()
                    If i < 0 Then
                        Exit Sub
                    End If

                    dlgtGTSI = New GetTimeSeriesInfoDelegate(AddressOf GetTimeSeriesInfo)
                    ' Built from the 銘柄 row's current values. It is handed over only when the row
                    ' has a positive close dated on the latest trading day, so a code without a
                    ' trade that day gets history only.
                    latestInfo = New TimeSeriesInfo
                    latestInfo.dataDate = sReader("日付")
                    latestInfo.valend = sReader("終値")

                    If latestInfo.valend > 0 And latestInfo.dataDate = latestTradingDate Then
                        latestInfo.valstart = sReader("始値")
                        latestInfo.valhigh = sReader("高値")
                        latestInfo.vallow = sReader("安値")
                        latestInfo.sell = sReader("出来高")
                        latestInfo.divide = sReader("調整係数")

                        arArray(i) = dlgtGTSI.BeginInvoke(code, dataStartDate, endDate, latestInfo, fullcode, i + 1, Nothing, Nothing)
                    Else
                        arArray(i) = dlgtGTSI.BeginInvoke(code, dataStartDate, endDate, Nothing, fullcode, i + 1, Nothing, Nothing)
                    End If
                End While

                ' Every row has been dispatched by this point; the wait below covers the calls
                ' that are still running.
                sReader.Close()

                If WaitForAllWorkers() = False Then
                    Exit Sub
                End If

            Finally
                sconn.Close()
            End Try

            ' Reached only when both wait methods reported no abort and no exception occurred.
            RaiseEvent Completed()

        Catch ex
            ' Covers exceptions on this thread, including the two "could not compute" throws
            ' above; workers report their own errors through LogAdded and aborting.
            RaiseEvent LogAdded(ex.Message)
            RaiseEvent Aborted()
            Exit Sub
        Finally
            ' Runs on every exit path, including the Exit Sub calls taken after an abort.
            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Makes up to retryMax download attempts, one second apart, and fills buf with the page text.
    ''' When every attempt fails, it sets aborting for all threads and returns False.
    ''' </summary>
    Private Function GetHTML(ByRef buf As String, ByVal URL As String, ByVal threadNo As Integer) As Boolean
        Dim attempt As Integer

        For attempt = 0 To retryMax - 1
            Try
                Dim wc As New WebClient
                ' Each attempt uses a new WebClient and decodes the raw bytes as EUC-JP.
                buf = Encoding.GetEncoding("euc-jp").GetString(wc.DownloadData(URL))
                ' Line breaks are removed so that the start and end markers searched later can
                ' match text that spanned lines.
                buf = buf.Replace(vbCr, "").Replace(vbLf, "")
                ' A successful download still returns False once another thread has set aborting,
                ' which makes the caller stop.
                If aborting Then Return False
                Return True
            Catch ex As Exception
                RaiseEvent LogAdded("[" & threadNo & "] " & ex.Message)
            End Try

            Thread.Sleep(1000)

            RaiseEvent LogAdded("[" & threadNo & "] リトライ" & attempt + 1 & "回目")
        Next

        RaiseEvent LogAdded("[" & threadNo & "] リトライ回数オーバ")
        aborting = True
        Return False
    End Function

#Region "銘柄情報を取得"
    Private Delegate Function GetDetailInfoDelegate(ByVal codeList As List(Of String), ByVal startDate As Date, ByVal threadNo As Integer) As Boolean

    ''' <summary>
    ''' Requests one quote page for every code in codeList and walks it entry by entry. For each
    ''' entry it inserts or updates one 銘柄 row, keyed by the code read from the page rather than
    ''' from codeList. A parse or database error retries the whole page, up to retryMax times,
    ''' before setting aborting. threadNo is 0 when it is not given.
    ''' </summary>
    Private Function GetDetailInfo(ByVal codeList As List(Of String), ByVal startDate As Date, Optional ByVal threadNo As Integer = Nothing) As Boolean
        '現在値情報(現在値、板寄せ、日付、出来高、終値、始値、高値、安値、単元株数、分割)の取得
        Dim URL As String, code As String = ""
        URL = "http://quote.yahoo.co.jp/q?"
        For Each code In codeList
            ' For codes 1301 and 1302, the URL ends "q?s=1301&s=1302&d=c".
            URL &= "s=" & code & "&"
        Next
        URL &= "d=c"
        Dim buf As String, cnt As Integer
        cnt = 0
        ' Each pass is one full attempt: download, then parse the whole page.
        Do
            If codeList.Count > 1 Then
                RaiseEvent LogAdded("[" & threadNo & "] 現在値情報取得(コード: " & codeList(0) & "～" & codeList(codeList.Count - 1) & ")")
            Else
                RaiseEvent LogAdded("[" & threadNo & "] 現在値情報取得(コード: " & codeList(0) & ")")
            End If

            buf = ""
            If GetHTML(buf, URL, threadNo) = False Then
                Return False
            End If

            Try
                Dim str As String, index As Integer
                str = "" : index = 0
                ' The page's own date is the base for dating quotes that show a time or a date
                ' without a year.
                If Search(str, index, buf, "現在の日時：<b>", "<") = False Then
                    Throw New Exception("現在の日時を取得できません")
                End If

                Dim pageDate As Date = CDate(str).Date
                Dim code2 As String, market As String, name As String
                Dim quoteDate As Date, valstart As Integer, valhigh As Integer, vallow As Integer
                Dim valend As Integer, sell As Integer, unit As Integer, divide As Double
                Dim fullcode As String
                ' One pass per quote entry. index only moves forward, so the fields must be read
                ' in page order. The loop ends normally when no further name marker is found.
                Do
                    '銘柄名を取得
                    name = ""
                    If Search(name, index, buf, "&nbsp;<b>", "<") = False Then Exit Do

                    '市場を取得
                    market = ""
                    If Search(market, index, buf, "【</b>", "：") = False Then
                        Throw New Exception("市場を取得できません")
                    End If

                    '拡張子を含めたコードを取得
                    If Search(code2, index, buf, ">", "<") = False Then
                        Throw New Exception("コードを取得できません")
                    End If

                    '現在値日時を取得
                    quoteDate = Nothing
                    If Search(str, index, buf, "取引値<br>", "<") = False Then
                        Throw New Exception("取引値日時を取得できません(コード: " & code2 & ")")
                    End If
                    ' A value containing ":" is a time of day, so the quote is from today. "---"
                    ' means no trade, and quoteDate stays Date.MinValue.
                    If str.IndexOf(":") < 0 Then
                        If str.IndexOf("---") < 0 Then
                            ' A parsed date that lands after the page date is taken as last
                            ' year's. For example, a page dated in early January with a quote
                            ' reading late December gives a December date in the current year,
                            ' which is moved back one year.
                            quoteDate = CDate(str)
                            'データの年度が繰り上がっているかどうか
                            If quoteDate > pageDate Then quoteDate = quoteDate.AddYears(-1)
                        End If
                    Else
                        quoteDate = pageDate
                    End If

                    '現在値を取得
                    valend = 0
                    If Search(str, index, buf, "<b>", "<") = False Then
                        Throw New Exception("取引値を取得できません(コード: " & code2 & ")")
                    Else
                        ' A value that is "---" or contains "(" leaves valend at 0.
                        If str.IndexOf("---") < 0 And str.IndexOf("(") < 0 Then
                            valend = CInt(str)
                        End If
                    End If

                    '出来高を取得
                    sell = 0
                    If Search(str, index, buf, "出来高<br>", "<") = False Then
                        Throw New Exception("出来高を取得できません(コード: " & code2 & ")")
                    Else
                        If str.IndexOf("---") < 0 Then
                            sell = CInt(str)
                        End If
                    End If

                    '始値を取得
                    valstart = 0
                    If Search(str, index, buf, "始値<br>", "<") = False Then
                        Throw New Exception("始値を取得できません(コード: " & code2 & ")")
                    Else
                        If str.IndexOf("---") < 0 Then
                            valstart = CInt(str)
                        End If
                    End If

                    '高値・安値を取得
                    valhigh = 0 : vallow = 0
                    ' High and low are read only when an opening price was parsed; otherwise they
                    ' stay 0, and the next search moves forward past their labels.
                    If valstart > 0 Then
                        If Search(str, index, buf, "高値<br>", "<") = False Then
                            Throw New Exception("高値を取得できません(コード: " & code2 & ")")
                        Else
                            valhigh = CInt(str)
                        End If

                        If Search(str, index, buf, "安値<br>", "<") = False Then
                            Throw New Exception("安値を取得できません(コード: " & code2 & ")")
                        Else
                            vallow = CInt(str)
                        End If
                    End If

                    '単元株数を取得
                    unit = 0
                    If Search(str, index, buf, "単元株数<br>", "<") = False Then
                        Throw New Exception("単元株数を取得できません(コード: " & code2 & ")")
                    Else
                        ' A value ending in "株" gives 1 when it is "---" and otherwise the number
                        ' before "株", so "100株" gives 100. Any other text leaves unit at 0.
                        If str.EndsWith("株") Then
                            unit = 1
                            If str.IndexOf("---") < 0 Then
                                unit = CInt(str.Substring(0, str.Length - 1))
                            End If
                        End If
                    End If

                    '分割を取得
                    divide = 0
                    If Search(str, index, buf, "left nowrap><small", "</small") = False Then
                        Throw New Exception("分割情報を取得できません(コード: " & code2 & ")")
                    Else
                        ' A value containing "なし" leaves divide at 0, meaning no split.
                        If str.IndexOf("なし") < 0 Then
                            '置換された簡略htmlをパース
                            str = "</b" & str

                            'データの日付から調整係数を取得
                            Dim calc As String, ti As Integer, splitDate As Date
                            ti = 0
                            ' Walks the split entries. Each date is read between "</b>" and "<b>"
                            ' with commas and <br> removed. When a date equals quoteDate, the
                            ' ratio between ":" and "]" gives divide = 1 / ratio, so "2" gives
                            ' 0.5. A date that cannot be parsed throws, and the page is retried.
                            Do
                                calc = ""
                                If Search(calc, ti, str, "</b>", "<b>") = False Then Exit Do
                                calc = calc.Replace(",", "").Replace("<br>", "")

                                splitDate = CDate(calc)
                                If quoteDate = splitDate Then
                                    If Search(calc, ti, str, ":", "]") = False Then
                                        Throw New Exception("分割比を取得できません(コード: " & code2 & ")")
                                    Else
                                        divide = 1 / CDbl(calc)
                                        Exit Do
                                    End If
                                End If
                            Loop
                        End If
                    End If

                    '拡張子付コードを取得
                    fullcode = ""
                    ' Read from the first "?s=" link after the split block, up to the next "&".
                    If Search(fullcode, index, buf, "?s=", "&") = False Then
                        Throw New Exception("拡張子付コードを取得できません")
                    End If

                    'DBへ登録
                    SyncLock conn
                        cmdDetailInfoSelect.Parameters("code").Value = code2
                        ' ExecuteScalar returns Nothing only when no row has this code; a row
                        ' whose date is null still counts as existing and is updated.
                        If cmdDetailInfoSelect.ExecuteScalar Is Nothing Then
                            With cmdDetailInfoInsert.Parameters
                                .Item("code").Value = code2
                                .Item("name").Value = name
                                .Item("market").Value = market
                                .Item("fullcode").Value = fullcode
                                .Item("unit").Value = unit
                                .Item("date").Value = quoteDate
                                .Item("valstart").Value = valstart
                                .Item("valhigh").Value = valhigh
                                .Item("vallow").Value = vallow
                                .Item("valend").Value = valend
                                .Item("sell").Value = sell
                                .Item("divide").Value = divide
                            End With
                            cmdDetailInfoInsert.ExecuteNonQuery()
                        Else
                            With cmdDetailInfoUpdate.Parameters
                                .Item("code").Value = code2
                                .Item("name").Value = name
                                .Item("market").Value = market
                                .Item("fullcode").Value = fullcode
                                .Item("unit").Value = unit
                                .Item("date").Value = quoteDate
                                .Item("valstart").Value = valstart
                                .Item("valhigh").Value = valhigh
                                .Item("vallow").Value = vallow
                                .Item("valend").Value = valend
                                .Item("sell").Value = sell
                                .Item("divide").Value = divide
                            End With
                            cmdDetailInfoUpdate.ExecuteNonQuery()
                        End If
                    End SyncLock
                Loop

                ' Reached when no more name markers are found, including a page that has none at
                ' all.
                Return True

            Catch ex As Exception
                RaiseEvent LogAdded(String.Format("[{0}] 現在値情報取得エラー: {1}", threadNo, ex.Message))
            End Try

            ' Only parse and database errors reach this point, because download failures have
            ' already returned.
            cnt += 1
            If cnt >= retryMax Then
                RaiseEvent LogAdded(String.Format("[{0}] 現在値情報取得リトライ回数オーバ", threadNo))
                aborting = True
                Return False
            Else
                RaiseEvent LogAdded(String.Format("[{0}] 現在値情報取得リトライ{1}回目", threadNo, cnt))
            End If
        Loop
    End Function

#End Region

#Region "株価四本値日足を取得"
    ''' <summary>
    ''' Holds one daily bar. A divide of 0 means no split adjustment applies to that day.
    ''' </summary>
    Private Class TimeSeriesInfo
        Public dataDate As Date, valstart As Integer, valhigh As Integer, vallow As Integer, valend As Integer, sell As Integer, divide As Double
    End Class

    Private Delegate Function GetTimeSeriesInfoDelegate(ByVal code As String, ByVal startDate As Date, ByVal endDate As Date, ByVal latestInfo As TimeSeriesInfo, ByVal fullcode As String, ByVal threadNo As Integer) As Boolean

    ''' <summary>
    ''' Fetches daily history for code from startDate to endDate, 50 rows per page. It applies the
    ''' split notices to matching rows, inserts all the rows, then inserts or updates latestInfo's
    ''' bar. When startDate is after endDate, it goes straight to latestInfo. Any exception sets
    ''' aborting.
    ''' </summary>
    Private Function GetTimeSeriesInfo(ByVal code As String, ByVal startDate As Date, ByVal endDate As Date, Optional ByVal latestInfo As TimeSeriesInfo = Nothing, _
                                       Optional ByVal fullcode As String = Nothing, Optional ByVal threadNo As Integer = Nothing) As Boolean
        '***********************************************************************************************
        '株価四本値日足を取得する
        '***********************************************************************************************
        Try
            If startDate <= endDate Then
                ' For the synchronous index call fullcode is not given, so the plain code goes
                ' into the URL.
                If fullcode Is Nothing Then fullcode = code

                '重複日が無いよう、スタート日を取得日のgetEndDate+1日とする
                Dim baseURL As String, rowOffset As Integer
                ' The start year, month and day go into c, a and b, and the end ones into f, d and
                ' e. The row offset is appended after y=, giving 0, 50, 100 and so on for
                ' successive pages.
                baseURL = "http://table.yahoo.co.jp/t?c=" & startDate.Year & "&a=" & startDate.Month & "&b=" & startDate.Day & _
                                                      "&f=" & endDate.Year & "&d=" & endDate.Month & "&e=" & endDate.Day & "&s=" & fullcode & "&y="

                rowOffset = 0 : Dim str As String
                str = ""

                RaiseEvent LogAdded("[" & threadNo & "] 時系列情報取得(コード: " & fullcode & ", 期間: " & startDate.ToShortDateString & "～" & endDate.ToShortDateString & ")")

                Dim list = New List(Of TimeSeriesInfo), infoi As TimeSeriesInfo, index As Integer, ix As Integer, rowIndex As Integer
                Do
                    If GetHTML(str, baseURL & rowOffset, threadNo) = False Then
                        Return False
                    End If

                    index = 0
                    Dim str2 As String = "", buf As String = ""

                    ix = 0
                    Do
                        ' Each data row runs from this marker to "</tr". At most 50 rows are taken
                        ' per page, matching the 50-row step of rowOffset.
                        If Search(str2, index, str, "ff""><td><small", "</tr") = False Then Exit Do
                        rowIndex = 0

                        If Search(buf, rowIndex, str2, ">", "<") = False Then
                            Throw New Exception(ix & "行目: 日付を取得できません")
                        End If
                        infoi = New TimeSeriesInfo
                        ' The string is converted to a Date on assignment; text that is not a date
                        ' throws and aborts.
                        infoi.dataDate = buf

                        If Search(buf, rowIndex, str2, "<td><small>", "<") = False Then
                            Throw New Exception(ix & "行目: 始値を取得できません")
                        End If
                        infoi.valstart = CInt(buf)

                        If Search(buf, rowIndex, str2, "<td><small>", "<") = False Then
                            Throw New Exception(ix & "行目: 高値を取得できません")
                        End If
                        infoi.valhigh = CInt(buf)

                        If Search(buf, rowIndex, str2, "<td><small>", "<") = False Then
                            Throw New Exception(ix & "行目: 安値を取得できません")
                        End If
                        infoi.vallow = CInt(buf)

                        If Search(buf, rowIndex, str2, "<small><b>", "<") = False Then
                            Throw New Exception(ix & "行目: 終値を取得できません")
                        End If
                        infoi.valend = CInt(buf)

                        ' A missing volume cell gives a volume of 0 instead of failing.
                        If Search(buf, rowIndex, str2, "<td><small>", "<") = False Then
                            infoi.sell = 0
                        Else
                            infoi.sell = CInt(buf)
                        End If

                        infoi.divide = 0

                        list.Add(infoi)
                        ix += 1
                    Loop While ix <= 49

                    ' An empty first page is accepted only when it says there is no data, and then
                    ' nothing is inserted. An empty later page is an error, because a "next" link
                    ' led to it.
                    If list.Count = 0 Then
                        If rowOffset > 0 Then Throw New Exception("2ページ目以降の要求でデータがありません")
                        If (str.IndexOf("データはありません") >= 0) Then
                            Exit Do
                        Else
                            Throw New Exception("データがないことを示すページを取得できません")
                        End If
                    End If

                    index = 0
                    ' For each split notice, the list is scanned from its last item back to its
                    ' first, and the first row dated on or after the split date is chosen. The
                    ' ratio between "->" and "株" then divides that row: the first split sets 1 /
                    ' ratio and later splits divide again, so ratios 2 and 5 give 0.5 and then
                    ' 0.1. When no row matches, the ratio is read but dropped.
                    Do
                        If Search(buf, index, str, "><font size=-1>", "<") = False Then Exit Do

                        infoi = Nothing
                        For ix = list.Count - 1 To 0 Step -1
                            infoi = list.Item(ix)
                            If CDate(buf) <= infoi.dataDate Then Exit For
                            infoi = Nothing
                        Next

                        If Search(buf, index, str, "->", "株") = False Then
                            Throw New Exception("分割比が取得できません")
                        End If

                        If infoi IsNot Nothing Then
                            If infoi.divide = 0 Then
                                infoi.divide = 1 / CDbl(buf)
                            Else
                                infoi.divide = infoi.divide / CDbl(buf)
                            End If
                        End If
                    Loop

                    ' A page without a "next" link is the last; otherwise the next page is
                    ' requested.
                    If Search(buf, index, str, ">次の", "<") = False Then Exit Do

                    rowOffset += 50

                    ' Every page that has a next page must hold exactly 50 rows, so after p full
                    ' pages the list holds 50 × p rows, e.g. 50 after the first page.
                    If list.Count <> rowOffset Then
                        Throw New Exception("データ数が合致しません")
                    End If
                Loop

                ' Nothing is written if a stop was requested while pages were downloading.
                If aborting Then Return False

                'DBへ登録
                SyncLock conn
                    ' Rows are inserted in reverse list order with no existence check;
                    ' BeginDiffDownload starts each range one day past the stored maximum so that
                    ' these rows are new.
                    For ix = list.Count - 1 To 0 Step -1
                        infoi = list.Item(ix)
                        With cmdTimeSeriesInfoInsert.Parameters
                            .Item("code").Value = code
                            .Item("dataDate").Value = infoi.dataDate
                            .Item("valstart").Value = infoi.valstart
                            .Item("valhigh").Value = infoi.valhigh
                            .Item("vallow").Value = infoi.vallow
                            .Item("valend").Value = infoi.valend
                            .Item("sell").Value = infoi.sell
                            .Item("divide").Value = infoi.divide
                        End With
                        cmdTimeSeriesInfoInsert.ExecuteNonQuery()
                    Next
                End SyncLock
            End If

            '最新日付の現在値があればDBへ登録
            If aborting Then Return False

            ' The latest day's bar is inserted or updated by code and date, so a second run on the
            ' same trading day replaces it.
            If Not latestInfo Is Nothing Then
                RaiseEvent LogAdded("[" & threadNo & "] 現在値情報コピー(コード: " & fullcode & ", 日付: " & latestInfo.dataDate.ToShortDateString & ")")

                SyncLock conn
                    cmdTimeSeriesInfoSelect.Parameters("code").Value = code
                    cmdTimeSeriesInfoSelect.Parameters("dataDate").Value = latestInfo.dataDate
                    If cmdTimeSeriesInfoSelect.ExecuteScalar Is Nothing Then
                        With cmdTimeSeriesInfoInsert.Parameters
                            .Item("code").Value = code
                            .Item("dataDate").Value = latestInfo.dataDate
                            .Item("valstart").Value = latestInfo.valstart
                            .Item("valhigh").Value = latestInfo.valhigh
                            .Item("vallow").Value = latestInfo.vallow
                            .Item("valend").Value = latestInfo.valend
                            .Item("sell").Value = latestInfo.sell
                            .Item("divide").Value = latestInfo.divide
                        End With
                        cmdTimeSeriesInfoInsert.ExecuteNonQuery()
                    Else
                        With cmdTimeSeriesInfoUpdate.Parameters
                            .Item("code").Value = code
                            .Item("dataDate").Value = latestInfo.dataDate
                            .Item("valstart").Value = latestInfo.valstart
                            .Item("valhigh").Value = latestInfo.valhigh
                            .Item("vallow").Value = latestInfo.vallow
                            .Item("valend").Value = latestInfo.valend
                            .Item("sell").Value = latestInfo.sell
                            .Item("divide").Value = latestInfo.divide
                        End With
                        cmdTimeSeriesInfoUpdate.ExecuteNonQuery()
                    End If
                End SyncLock
            End If

        Catch ex As Exception
            ' Any exception here sets aborting, so the dispatcher stops handing out work and
            ' drains the other workers.
            RaiseEvent LogAdded("[" & threadNo & "] " & ex.Message)
            aborting = True
            Return False
        End Try

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Finds skey at or after index and returns the text between the end of skey and the next ekey.
    ''' index is left at the ekey position, not past it. For example, buf "a&lt;b&gt;12&lt;c" with
    ''' skey "&lt;b&gt;" and ekey "&lt;" from 0 gives "12" and index 6. On failure, value and index
    ''' are unchanged.
    ''' </summary>
    Private Shared Function Search(ByRef value As String, ByRef index As Integer, ByVal buf As String, ByVal skey As String, ByVal ekey As String) As Boolean
        'index以降にあるskey～ekeyで検索し、valueを返す
        Dim st As Integer, ed As Integer
        st = buf.IndexOf(skey, index)
        If st < 0 Then Return False
        st = st + skey.Length
        ed = buf.IndexOf(ekey, st)
        If ed < 0 Then Return False
        index = ed
        value = buf.Substring(st, ed - st)
        Return True
    End Function

End Class

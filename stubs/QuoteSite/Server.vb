' Stand-in for the quote site that kdb's Downloader reads (quote.yahoo.co.jp/q for current quotes,
' table.yahoo.co.jp/t for daily history), which serves these pages no more. It listens on
' 127.0.0.1 and is reached as an HTTP proxy, so the URLs in Downloader stay as written. Each page
' is computed from the price data file on every request, EUC-JP encoded, shaped as Downloader reads
' it. The data file (CSV, # starts a comment):
'   code,<code>,<name>,<market>,<unit, or --- for none>,<market suffix, e.g. .t; empty for the index>
'   day,<code>,<yyyy-MM-dd>,<open>,<high>,<low>,<close>,<volume>
'   split,<code>,<yyyy-MM-dd>,<ratio>
' The site's current date is the newest day in the file.
' Usage: mono QuoteSite.exe <port> <data file>
Public Module Server

    Private Class Stock
        Public Fields As String()
        Public Days As New SortedDictionary(Of Date, String())
        Public Splits As New SortedDictionary(Of Date, String)
    End Class

    Sub Main(ByVal args As String())
        Start(args(0), args(1))
        Console.WriteLine("quote site on 127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Starts serving in the background and returns the port (port 0 takes a free one).</summary>
    Public Function Start(ByVal port As Integer, ByVal dataFile As String) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim client = listener.AcceptTcpClient()
                                    ThreadPool.QueueUserWorkItem(Sub() Handle(client, dataFile))
                                Loop
                            End Sub)
        t.IsBackground = True
        t.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Handle(ByVal client As TcpClient, ByVal dataFile As String)
        Try
            Using stream = client.GetStream(), reader As New StreamReader(stream, Encoding.ASCII)
                Dim url As New Uri(reader.ReadLine().Split(" "c)(1))
                While reader.ReadLine() <> ""
                End While
                Dim q = url.Query.TrimStart("?"c).Split("&"c).Select(Function(kv) kv.Split("="c)).ToList()
                Dim data = Load(dataFile)
                Dim page = If(url.AbsolutePath = "/q", QuotePage(data, q.Where(Function(kv) kv(0) = "s").Select(Function(kv) kv(1))),
                              HistoryPage(data, q.ToDictionary(Function(kv) kv(0), Function(kv) kv(1))))
                Dim body = Encoding.GetEncoding("euc-jp").GetBytes("<html><body>" & page & "</body></html>")
                Dim head = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/html; charset=EUC-JP" & vbCrLf &
                                                   "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        Finally
            client.Close()
        End Try
    End Sub

    Private Function Load(ByVal dataFile As String) As Dictionary(Of String, Stock)
        Dim data As New Dictionary(Of String, Stock)
        For Each line In File.ReadAllLines(dataFile)
            Dim f = line.Split(","c)
            Select Case f(0)
                Case "code" : data(f(1)) = New Stock With {.Fields = f}
                Case "day" : data(f(1)).Days(Date.Parse(f(2), CultureInfo.InvariantCulture)) = f.Skip(3).ToArray()
                Case "split" : data(f(1)).Splits(Date.Parse(f(2), CultureInfo.InvariantCulture)) = f(3)
            End Select
        Next
        Return data
    End Function

    Private Function Ymd(ByVal d As Date) As String
        Return d.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>現在の日時, then a block for each requested code that the file holds.</summary>
    Private Function QuotePage(ByVal data As Dictionary(Of String, Stock), ByVal codes As IEnumerable(Of String)) As String
        Dim today = data.Values.SelectMany(Function(s) s.Days.Keys).Max()
        Dim sb As New StringBuilder("現在の日時：<b>" & Ymd(today) & " 15:00</b><table>")
        For Each code In codes.Where(Function(c) data.ContainsKey(c))
            Dim s = data(code), f = s.Fields
            sb.Append("<tr><td>&nbsp;<b>" & f(2) & "</b><b>【</b>" & f(3) & "：<b>" & code & "</b>】</td>")
            If s.Days.Count = 0 Then
                sb.Append("<td>取引値<br>---</td><td><b>---</b></td><td>出来高<br>---</td><td>始値<br>---</td>")
            Else
                Dim last = s.Days.Last(), v = last.Value
                Dim time = If(last.Key = today, "15:00", last.Key.Month & "/" & last.Key.Day)
                sb.Append("<td>取引値<br>" & time & "</td><td><b>" & v(3) & "</b></td><td>出来高<br>" & v(4) & "</td><td>始値<br>" & v(0) &
                          "</td><td>高値<br>" & v(1) & "</td><td>安値<br>" & v(2) & "</td>")
            End If
            Dim splits = String.Join("<br>", s.Splits.Select(Function(sp) Ymd(sp.Key) & "<b>[1:" & sp.Value & "]</b>"))
            sb.Append("<td>単元株数<br>" & f(4) & "株</td><td left nowrap><small>" & If(splits = "", "なし", splits) & "</small></td>")
            sb.Append("<td><a href=""http://table.yahoo.co.jp/t?s=" & code & f(5) & "&g=d"">時系列</a></td></tr>")
        Next
        Return sb.ToString() & "</table>"
    End Function

    ''' <summary>
    ''' The code's days from c/a/b to f/d/e, newest first, 50 from offset y; a split marker on the page
    ''' that holds the first day on or after the split; a link to the next page when more rows remain.
    ''' </summary>
    Private Function HistoryPage(ByVal data As Dictionary(Of String, Stock), ByVal q As Dictionary(Of String, String)) As String
        Dim s = data.Values.FirstOrDefault(Function(x) x.Fields(1) & x.Fields(5) = q("s"))
        Dim from As New Date(q("c"), q("a"), q("b")), till As New Date(q("f"), q("d"), q("e")), y As Integer = q("y")
        If s Is Nothing Then Return "データはありません"
        Dim rows = s.Days.Keys.Where(Function(d) d >= from AndAlso d <= till).Reverse().ToList()
        If rows.Count = 0 Then Return "データはありません"
        Dim sb As New StringBuilder("<table>")
        For Each d In rows.Skip(y).Take(50)
            Dim v = s.Days(d)
            sb.Append("<tr bgcolor=""#ffffff""><td><small>" & Ymd(d) & "</small></td><td><small>" & v(0) & "</small></td><td><small>" & v(1) &
                      "</small></td><td><small>" & v(2) & "</small></td><td><small><b>" & v(3) & "</b></small></td><td><small>" & v(4) & "</small></td></tr>")
        Next
        For Each sp In s.Splits.Where(Function(x) x.Key >= from AndAlso x.Key <= till)
            Dim i = rows.FindLastIndex(Function(d) d >= sp.Key)
            If i >= y AndAlso i < y + 50 Then sb.Append("<tr><td><font size=-1>" & Ymd(sp.Key) & "</font></td><td>分割: 1株->" & sp.Value & "株</td></tr>")
        Next
        sb.Append("</table>")
        If rows.Count > y + 50 Then sb.Append("<a href=""/t?s=" & q("s") & "&y=" & (y + 50) & """>次の50件</a>")
        Return sb.ToString()
    End Function

End Module

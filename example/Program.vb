' The start: a short host program for kdb's Downloader. It creates the database from src/schema.sql
' when the file does not exist yet, prints every log line, and runs the download as a host does.
' A line typed on standard input (Enter) aborts the run. Exit code 0 on Completed, 1 on Aborted.
' Usage: mono example.exe <database> <start date> [<date to delete stored history from> [<workers>]]
Public Module Program

    Function Main(ByVal args As String()) As Integer
        If Not File.Exists(args(0)) AndAlso Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(args(0)))) Then CreateDatabase(args(0))

        Dim dl As New Downloader()
        dl.dbPath = args(0)
        If args.Length > 3 Then dl.numOfThreads = args(3)
        Dim done As New ManualResetEvent(False), exitCode As Integer = 0
        AddHandler dl.LogAdded, Sub(log) Console.WriteLine(log)
        AddHandler dl.Completed, Sub()
                                     Console.WriteLine("Completed")
                                     done.Set()
                                 End Sub
        AddHandler dl.Aborted, Sub()
                                   Console.WriteLine("Aborted")
                                   exitCode = 1
                                   done.Set()
                               End Sub

        Dim deleteStartDate As Date = Nothing
        If args.Length > 2 AndAlso args(2) <> "" Then deleteStartDate = CDate(args(2))
        Dim dlgt As New Downloader.AsyncDelegate(AddressOf dl.BeginDiffDownload)
        dlgt.BeginInvoke(CDate(args(1)), deleteStartDate, Nothing, Nothing)

        Dim input As New Thread(Sub()
                                    If Console.ReadLine() IsNot Nothing Then dl.Abort()
                                End Sub)
        input.IsBackground = True
        input.Start()
        done.WaitOne()
        Return exitCode
    End Function

    ''' <summary>Creates the tables of src/schema.sql, which the build copies beside the program.</summary>
    Public Sub CreateDatabase(ByVal path As String)
        Dim conn As New OleDbConnection
        conn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & path
        conn.Open()
        For Each sql In File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")).Split(";"c)
            If sql.Trim() <> "" Then Call New OleDbCommand(sql, conn).ExecuteNonQuery()
        Next
        conn.Close()
    End Sub

End Module

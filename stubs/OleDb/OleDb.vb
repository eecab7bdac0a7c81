' Stand-in for the Jet OLE DB provider (System.Data.OleDb), which can't be had off Windows.
' It holds only the members that kdb's Downloader calls and hands the work on to SQLite through
' Mono.Data.Sqlite, on the file named by "Data source=" in the connection string. As with OleDb,
' ? placeholders bind by position in the order the parameters were added; the names only serve
' lookups. Dates are stored as text that sorts by date and come back as Date.
Namespace System.Data.OleDb

    Public Enum OleDbType
        [Double] = 5
        [Date] = 7
        [Integer] = 3
        BigInt = 20
        VarChar = 200
    End Enum

    Public Class OleDbConnection
        Public Property ConnectionString As String
        Friend Db As SqliteConnection

        Public Sub Open()
            Dim path = Regex.Match(ConnectionString, "data source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Db = New SqliteConnection("Data Source=" & path)
            Db.Open()
        End Sub

        Public Sub Close()
            If Db IsNot Nothing Then Db.Close()
            Db = Nothing
        End Sub
    End Class

    Public Class OleDbParameter
        Public ParameterName As String
        Public Value As Object
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly List As New List(Of OleDbParameter)

        Public Function Add(ByVal name As String, ByVal type As OleDbType, Optional ByVal size As Integer = 0) As OleDbParameter
            Dim p As New OleDbParameter With {.ParameterName = name}
            List.Add(p)
            Return p
        End Function

        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As OleDbParameter
            Dim p = Add(name, OleDbType.VarChar)
            p.Value = value
            Return p
        End Function

        Public Sub Clear()
            List.Clear()
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As OleDbParameter
            Get
                Return List.Find(Function(p) p.ParameterName = name)
            End Get
        End Property
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection
        Private ReadOnly conn As OleDbConnection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            CommandText = sql
            conn = connection
        End Sub

        ' SQLite prepares each statement when it runs.
        Public Sub Prepare()
        End Sub

        Private Function Make() As SqliteCommand
            Dim c As New SqliteCommand(CommandText, conn.Db)
            For Each p In Parameters.List
                Dim v = If(TypeOf p.Value Is Date, CDate(p.Value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), p.Value)
                c.Parameters.Add(New SqliteParameter With {.Value = v})
            Next
            Return c
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using c = Make()
                Return c.ExecuteNonQuery()
            End Using
        End Function

        ' Nothing when no row comes back.
        Public Function ExecuteScalar() As Object
            Dim r = ExecuteReader()
            If r.Rows.Count = 0 Then Return Nothing
            Return r.Rows(0)(0)
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Using c = Make(), r = c.ExecuteReader()
                Return New OleDbDataReader(r)
            End Using
        End Function
    End Class

    ''' <summary>Reads all rows up front, so it holds no lock while other connections write.</summary>
    Public Class OleDbDataReader
        Private ReadOnly names As New List(Of String)
        Friend ReadOnly Rows As New List(Of Object())
        Private pos As Integer = -1

        Friend Sub New(ByVal r As SqliteDataReader)
            For i = 0 To r.FieldCount - 1
                names.Add(r.GetName(i))
            Next
            While r.Read()
                Dim row(r.FieldCount - 1) As Object
                For i = 0 To r.FieldCount - 1
                    row(i) = r.GetValue(i)
                    Dim d As Date
                    If TypeOf row(i) Is String AndAlso Date.TryParseExact(row(i), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then row(i) = d
                Next
                Rows.Add(row)
            End While
        End Sub

        Public Function Read() As Boolean
            pos += 1
            Return pos < Rows.Count
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Rows(pos)(names.IndexOf(name))
            End Get
        End Property

        Public Sub Close()
        End Sub
    End Class

End Namespace

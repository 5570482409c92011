' SQL Server stand-in for the project's tests and runs (a stand-in, not the real server): runs T-SQL on one SQLite file per database.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>The column types the stand-in sends back.</summary>
Public Enum ColType
    Int
    BigInt
    Bit
    Float
    NVarChar
    DateTime
    VarBinary
End Enum

''' <summary>One statement's outcome: columns and rows for a SELECT; Count is the row count, -1 when there is none to report.</summary>
Public Class ResultSet
    Public Names As String()
    Public Types As ColType()
    Public Rows As New List(Of Object())
    Public Count As Long = -1
End Class

''' <summary>An error as SQL Server would number and word it; the client gets it as a SqlException.</summary>
Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

''' <summary>One client's state: its database (an open SQLite connection).</summary>
Public Class Session
    Implements IDisposable

    ' Dates are stored as this text so that comparing the text orders them.
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private Const Opt As RegexOptions = RegexOptions.IgnoreCase
    Private ReadOnly Folder As String
    Public ReadOnly Database As String
    Private ReadOnly Conn As SqliteConnection

    ' The ordered rewrites from T-SQL to SQLite; they see the statement with its literals masked.
    ' Index maintenance: ALTER INDEX ... REBUILD/REORGANIZE is REINDEX; the catalogue views come from sqlite_schema
    ' (object and index ids are root pages), and index_physical_stats from the dbstat table: page_count counts the
    ' leaf pages, avg_fragmentation_in_percent those (in key order) not following the one before on disk.
    ' The database master key is the table sys_master_key in the database's file; its password is not kept.
    Private Shared ReadOnly Rewrites As String(,) = {
        {"\[?\b(BIG)?INT\]?\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT"},
        {"\b(N?VARCHAR|VARBINARY)\s*\(\s*MAX\s*\)", "$1"},
        {"\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()"},
        {"\bISNULL\s*\(", "IFNULL("},
        {"\b(master\.)?sys\.databases\b", "temp.sys_databases"},
        {"^ALTER\s+INDEX\s+(\S+)\s+ON\s+\S+\s+(REBUILD|REORGANIZE)\b[\s\S]*", "REINDEX $1"},
        {"^CREATE\s+MASTER\s+KEY\b[\s\S]*", "CREATE TABLE sys_master_key (CreatedUtc DATETIME)"},
        {"\bsys\.symmetric_keys\b", "(SELECT '##MS_DatabaseMasterKey##' AS name FROM sqlite_schema WHERE name = 'sys_master_key')"},
        {"\bsys\.tables\b", "(SELECT rootpage AS object_id, name FROM sqlite_schema WHERE type = 'table')"},
        {"\bsys\.indexes\b", "(SELECT t.rootpage AS object_id, x.rootpage AS index_id, x.name FROM sqlite_schema x JOIN sqlite_schema t ON t.name = x.tbl_name AND t.type = 'table' WHERE x.type = 'index')"},
        {"\bsys\.dm_db_index_physical_stats\s*\((?:[^()]|\([^()]*\))*\)",
         "(SELECT t.rootpage AS object_id, x.rootpage AS index_id, 'IN_ROW_DATA' AS alloc_unit_type_desc, COUNT(*) AS page_count, 100.0 * TOTAL(d.pageno <> d.prev + 1) / COUNT(*) AS avg_fragmentation_in_percent " &
         "FROM (SELECT name, pageno, LAG(pageno) OVER (PARTITION BY name ORDER BY path) AS prev FROM dbstat WHERE pagetype = 'leaf') d " &
         "JOIN sqlite_schema x ON x.name = d.name JOIN sqlite_schema t ON t.name = x.tbl_name AND t.type = 'table' GROUP BY d.name)"}}

    ''' <summary>Opens the database; master has no file and no tables of its own.</summary>
    Public Sub New(folder As String, database As String, create As Boolean)
        Me.Folder = folder
        Dim source = ":memory:"
        If Not IsMaster(database) Then
            source = PathOf(database)
            If Not create AndAlso Not File.Exists(source) Then
                Throw New SqlError(911, $"Database '{database}' does not exist. Make sure that the name is entered correctly.")
            End If
        End If
        Conn = New SqliteConnection("Data Source=" & source & ";Version=3;")
        Conn.Open()
        Me.Database = If(IsMaster(database), "master", database)
    End Sub

    Private Shared Function IsMaster(name As String) As Boolean
        Return String.IsNullOrEmpty(name) OrElse String.Equals(name, "master", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function PathOf(name As String) As String
        If name = "" OrElse name.StartsWith(".") OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Throw New SqlError(911, $"Database '{name}' does not exist. Make sure that the name is entered correctly.")
        End If
        Return Path.Combine(Folder, name & ".sqlite")
    End Function

    ''' <summary>Runs a batch statement by statement. On an error, results holds what ran before it.</summary>
    Public Sub Execute(sql As String, params As Dictionary(Of String, Object), results As List(Of ResultSet))
        Dim literals As New List(Of String)
        For Each statement In Mask(sql, literals).Split(";"c)
            If statement.Trim() = "" Then Continue For
            Try
                results.Add(Run(statement.Trim(), literals, params))
            Catch ex As SqliteException
                ' Mono puts "SQLite error" on a line of its own before SQLite's message.
                Throw New SqlError(50000, Regex.Replace(ex.Message, "^SQLite error\s*", ""))
            End Try
        Next
    End Sub

    ' String literals and quoted names become \u0001n\u0002 markers so that no rewrite touches them;
    ' comments are dropped; N'...' loses its N, as SQLite's strings are already Unicode.
    Private Shared Function Mask(sql As String, literals As List(Of String)) As String
        Dim sb As New StringBuilder()
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            Dim pair = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
            If c = "'"c OrElse c = """"c Then
                Dim j = i
                Do
                    j = sql.IndexOf(c, j + 1)
                    If j < 0 OrElse j + 1 >= sql.Length OrElse sql(j + 1) <> c Then Exit Do
                    j += 1
                Loop
                If j < 0 Then j = sql.Length - 1
                Dim n = sb.Length
                If c = "'"c AndAlso n > 0 AndAlso Char.ToUpperInvariant(sb(n - 1)) = "N"c AndAlso (n = 1 OrElse Not (Char.IsLetterOrDigit(sb(n - 2)) OrElse sb(n - 2) = "_"c)) Then sb.Length -= 1
                sb.Append(ChrW(1)).Append(literals.Count).Append(ChrW(2))
                literals.Add(sql.Substring(i, j - i + 1))
                i = j + 1
            ElseIf pair = "--" Then
                i = sql.IndexOf(ControlChars.Lf, i)
                If i < 0 Then i = sql.Length
                sb.Append(" "c)
            ElseIf pair = "/*" Then
                i = sql.IndexOf("*/", i + 2)
                i = If(i < 0, sql.Length, i + 2)
                sb.Append(" "c)
            Else
                sb.Append(c)
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Function Run(code As String, literals As List(Of String), params As Dictionary(Of String, Object)) As ResultSet
        Dim m = Regex.Match(code, "^CREATE\s+DATABASE\s+\[?([^\]\s]+)\]?", Opt)
        If m.Success Then
            Dim name = m.Groups(1).Value
            Dim file = PathOf(name)
            If IsMaster(name) OrElse IO.File.Exists(file) Then Throw New SqlError(1801, $"Database '{name}' already exists. Choose a different database name.")
            ' An empty file is an empty SQLite database.
            IO.File.WriteAllBytes(file, New Byte() {})
            Return New ResultSet()
        End If

        For k = 0 To Rewrites.GetLength(0) - 1
            code = Regex.Replace(code, Rewrites(k, 0), Rewrites(k, 1), Opt)
        Next
        If code.Contains("temp.sys_databases") Then RefreshDatabases()

        Dim result As New ResultSet()
        Dim text = Regex.Replace(code, "\x01(\d+)\x02", Function(x) literals(CInt(x.Groups(1).Value)))
        Using cmd As New SqliteCommand(text, Conn)
            For Each p In If(params, New Dictionary(Of String, Object))
                If Regex.IsMatch(code, "(?<![\w@])" & Regex.Escape(p.Key) & "(?!\w)", Opt) Then cmd.Parameters.AddWithValue(p.Key, Bindable(p.Value))
            Next
            Using r = cmd.ExecuteReader()
                Dim n = r.FieldCount
                If n = 0 Then
                    ' SQLite keeps the last DML's count through other statements, so only DML reports one.
                    If Regex.IsMatch(code, "^(INSERT|UPDATE|DELETE|REPLACE)\b", Opt) Then result.Count = r.RecordsAffected
                    Return result
                End If
                result.Names = Enumerable.Range(0, n).Select(Function(i) r.GetName(i)).ToArray()
                Dim declared = Enumerable.Range(0, n).Select(Function(i) r.GetDataTypeName(i)).ToArray()
                ' All rows are read first, so that a column without a declared type can take its type from its values.
                While r.Read()
                    Dim row(n - 1) As Object
                    For i = 0 To n - 1
                        ' Mono converts by the declared type; a value that it cannot convert (other text in a DATETIME column) is taken as text.
                        Try
                            row(i) = r.GetValue(i)
                        Catch ex As FormatException
                            row(i) = r.GetString(i)
                        End Try
                    Next
                    result.Rows.Add(row)
                End While
                result.Count = result.Rows.Count
                result.Types = Enumerable.Range(0, n).Select(Function(i) TypeOfColumn(declared(i), result.Rows, i)).ToArray()
            End Using
        End Using
        Return result
    End Function

    ' Dates go in as text in DateFormat; SQLite has no boolean.
    Private Shared Function Bindable(value As Object) As Object
        If TypeOf value Is Date Then Return CDate(value).ToString(DateFormat, CultureInfo.InvariantCulture)
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        Return value
    End Function

    ' sys.databases lists master and the files in the data folder, from a temporary table of this connection.
    Private Sub RefreshDatabases()
        Using cmd As New SqliteCommand("CREATE TEMP TABLE IF NOT EXISTS sys_databases (name NVARCHAR); DELETE FROM temp.sys_databases", Conn)
            cmd.ExecuteNonQuery()
        End Using
        Dim names = {"master"}.Concat(Directory.GetFiles(Folder, "*.sqlite").Select(Function(f) Path.GetFileNameWithoutExtension(f)))
        For Each name In names
            Using cmd As New SqliteCommand("INSERT INTO temp.sys_databases (name) VALUES (@name)", Conn)
                cmd.Parameters.AddWithValue("@name", name)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' The declared type picks the column type; an expression column follows its values.
    Private Shared Function TypeOfColumn(declared As String, rows As List(Of Object()), i As Integer) As ColType
        Select Case Regex.Match(declared.ToUpperInvariant(), "^\w*").Value
            Case "" ' no declared type
            Case "INT", "INTEGER", "SMALLINT", "TINYINT" : Return ColType.Int
            Case "BIGINT" : Return ColType.BigInt
            Case "BIT" : Return ColType.Bit
            Case "FLOAT", "REAL", "DOUBLE" : Return ColType.Float
            Case "DATETIME", "DATE", "DATETIME2", "SMALLDATETIME" : Return ColType.DateTime
            Case "VARBINARY", "BINARY", "BLOB", "IMAGE" : Return ColType.VarBinary
            Case Else : Return ColType.NVarChar
        End Select
        Dim kinds = rows.Select(Function(r) r(i)).Where(Function(v) Not IsDBNull(v)).Select(Function(v) v.GetType()).Distinct().ToList()
        If kinds.Count = 0 Then Return ColType.NVarChar
        ' Whole numbers that fit are int, as SQL Server types COUNT(*), MAX(an int column) and literals,
        ' so that GetInt32 reads them; larger ones are bigint.
        If kinds.All(Function(t) t Is GetType(Long)) Then
            Return If(rows.All(Function(r) IsDBNull(r(i)) OrElse (CLng(r(i)) >= Integer.MinValue AndAlso CLng(r(i)) <= Integer.MaxValue)), ColType.Int, ColType.BigInt)
        End If
        If kinds.All(Function(t) t Is GetType(Long) OrElse t Is GetType(Double)) Then Return ColType.Float
        If kinds.All(Function(t) t Is GetType(Byte())) Then Return ColType.VarBinary
        Return ColType.NVarChar
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn?.Dispose()
    End Sub
End Class

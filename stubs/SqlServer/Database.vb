' Stand-in for SQL Server, used to run the program here (no SQL Server can be had on this machine).
' One SQLite file per database name (DIR/<name>.db), created from the T-SQL schema (and sample rows) on first
' use. Statements run one at a time under a lock per database; results are read whole, then typed and converted
' as SQL Server would return them. The column types of tables and views are kept in the table _catalog.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Class Param
    Public Name As String       ' as sent, with @
    Public Type As String       ' canonical T-SQL type; Nothing when sent without a value (Nothing in .NET)
    Public Value As Object      ' DBNull.Value for NULL
End Class

Friend Class Result
    Public Cols As List(Of ColInfo)     ' Nothing when the statement returns no rows
    Public Rows As List(Of Object())
    Public Count As Long
    Public HasCount As Boolean
    Public CurCmd As Integer
End Class

Friend Class BatchResult
    Public ReadOnly Results As New List(Of Result)
    Public [Error] As SqlError
End Class

Friend Class Database
    Public Shared DataDir, SchemaFile, SampleFile, SchemaOnlySuffix As String
    Public Shared Log As Boolean
    Private Shared ReadOnly Opened As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly conn As SqliteConnection
    Private ReadOnly catalog As New Dictionary(Of String, List(Of ColInfo))

    ''' <summary>The database of that name, created (schema, then sample rows) when its file does not exist.</summary>
    Public Shared Function Open(name As String) As Database
        SyncLock Opened
            Dim db As Database = Nothing
            If Opened.TryGetValue(name, db) Then Return db
            Dim file = Path.Combine(DataDir, String.Concat(name.Split(Path.GetInvalidFileNameChars())) & ".db")
            Dim isNew = Not IO.File.Exists(file)
            db = New Database(file)
            If isNew Then
                Try
                    db.Create(SchemaOnlySuffix IsNot Nothing AndAlso name.EndsWith(SchemaOnlySuffix, StringComparison.OrdinalIgnoreCase))
                Catch
                    db.conn.Dispose()
                    IO.File.Delete(file)
                    Throw
                End Try
            End If
            Opened(name) = db
            Return db
        End SyncLock
    End Function

    Private Sub New(file As String)
        conn = New SqliteConnection("Data Source=" & file)
        conn.Open()
        Exec("CREATE TABLE IF NOT EXISTS _catalog (obj TEXT, ord INTEGER, name TEXT, type TEXT, ident INTEGER)")
        Using cmd As New SqliteCommand("SELECT obj, name, type, ident FROM _catalog ORDER BY obj, ord", conn), r = cmd.ExecuteReader()
            While r.Read()
                Dim obj = r.GetString(0)
                If Not catalog.ContainsKey(obj) Then catalog(obj) = New List(Of ColInfo)
                catalog(obj).Add(New ColInfo(r.GetString(1), If(r.IsDBNull(2), Nothing, r.GetString(2))) With {.Identity = r.GetInt64(3) <> 0})
            End While
        End Using
    End Sub

    Private Sub Exec(sql As String)
        Using cmd As New SqliteCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Applies the schema and the sample file (T-SQL batches separated by GO lines) in one transaction.</summary>
    Private Sub Create(schemaOnly As Boolean)
        Exec("BEGIN")
        For Each file In {SchemaFile, If(schemaOnly, Nothing, SampleFile)}.Where(Function(f) f IsNot Nothing)
            For Each batch In Regex.Split(IO.File.ReadAllText(file), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                Dim r = Run(batch, New List(Of Param))
                If r.Error IsNot Nothing Then
                    Exec("ROLLBACK")
                    Throw New SqlError(r.Error.Number, $"{Path.GetFileName(file)}: {r.Error.Message}")
                End If
            Next
        Next
        Exec("COMMIT")
    End Sub

    ''' <summary>Runs a T-SQL batch; stops at the first error, which is returned with the results before it.</summary>
    Public Function Run(sql As String, prms As IList(Of Param)) As BatchResult
        Dim res As New BatchResult
        SyncLock Me
            Dim tr As Translator = Nothing
            Try
                Dim types As New Dictionary(Of String, String)
                For Each x In prms : types(Fold(x.Name)) = x.Type : Next
                tr = New Translator(sql, catalog, types)
                Do
                    Dim st = tr.NextStatement()
                    If st Is Nothing Then Exit Do
                    If Log Then Console.Error.WriteLine("sqlite> " & st.Sql)
                    res.Results.Add(Execute(st, prms))
                Loop
            Catch ex As SqlError
                res.Error = ex
            Catch ex As SqliteException
                res.Error = If(SqlFunctions.Pending, FromSqlite(tr.Respell(ex.Message.Split(ChrW(10)).Last().Trim())))
            Catch ex As Exception
                res.Error = New SqlError(50000, ex.Message)
            End Try
        End SyncLock
        If res.Error IsNot Nothing Then Console.Error.WriteLine($"error {res.Error.Number}: {res.Error.Message}{vbLf}  in: {sql.Trim()}")
        Return res
    End Function

    Private Function Execute(st As Stmt, prms As IList(Of Param)) As Result
        If st.Kind = StmtKind.NoOp Then Return New Result
        SqlFunctions.Pending = Nothing
        Using cmd As New SqliteCommand(st.Sql, conn)
            For Each n In st.Params
                cmd.Parameters.AddWithValue(Translator.ParamName(n), ToSqlite(prms.First(Function(x) Fold(x.Name) = n)))
            Next
            Select Case st.Kind
                Case StmtKind.Query
                    Dim rows As New List(Of Object())
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            Dim row(r.FieldCount - 1) As Object
                            r.GetValues(row)
                            rows.Add(row)
                        End While
                    End Using
                    SqlFunctions.Raise()
                    Dim cols = st.Cols.Select(Function(c, i) New ColInfo(c.Name, If(c.Type, TypeOfValues(rows, i)))).ToList()
                    For Each row In rows
                        For i = 0 To cols.Count - 1
                            row(i) = ConvertOut(row(i), cols(i).Type)
                            If TypeOf row(i) Is String AndAlso CStr(row(i)).Length > 4000 Then cols(i).Type = "nvarchar(max)"
                        Next
                    Next
                    Return New Result With {.Cols = cols, .Rows = rows, .Count = rows.Count, .HasCount = True, .CurCmd = st.CurCmd}
                Case StmtKind.Change
                    Exec("SAVEPOINT stmt")
                    Try
                        Dim n = cmd.ExecuteNonQuery()
                        SqlFunctions.Raise()
                        Exec("RELEASE stmt")
                        Return New Result With {.Count = n, .HasCount = True, .CurCmd = st.CurCmd}
                    Catch
                        Exec("ROLLBACK TO stmt")
                        Exec("RELEASE stmt")
                        Throw
                    End Try
            End Select
            cmd.ExecuteNonQuery()   ' Define: the object, then its columns in the catalog
        End Using
        catalog(st.Obj) = st.Cols
        For i = 0 To st.Cols.Count - 1
            Using cmd As New SqliteCommand("INSERT INTO _catalog VALUES (@o, @i, @n, @t, @k)", conn)
                cmd.Parameters.AddWithValue("@o", st.Obj)
                cmd.Parameters.AddWithValue("@i", i)
                cmd.Parameters.AddWithValue("@n", st.Cols(i).Name)
                cmd.Parameters.AddWithValue("@t", If(st.Cols(i).Type, CObj(DBNull.Value)))
                cmd.Parameters.AddWithValue("@k", If(st.Cols(i).Identity, 1, 0))
                cmd.ExecuteNonQuery()
            End Using
        Next
        Return New Result
    End Function

    ''' <summary>A parameter value as bound in SQLite: datetimes as canonical text, whole numbers as integers
    ''' (so that they also match numbers stored in text columns).</summary>
    Private Shared Function ToSqlite(prm As Param) As Object
        Dim v = prm.Value
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Select Case Base(prm.Type)
            Case "datetime" : Return DateText(CDate(v))
            Case "nvarchar", "varbinary" : Return v
            Case "bit" : Return If(CBool(v), 1L, 0L)
        End Select
        Dim d = System.Convert.ToDouble(v)
        If Math.Floor(d) = d AndAlso Math.Abs(d) < 1.0E+15 Then Return CLng(d)
        Return d
    End Function

    ''' <summary>An SQLite error message as the SQL Server error it stands for.</summary>
    Private Shared Function FromSqlite(m As String) As SqlError
        Dim x As Match = Regex.Match(m, "^no such (table|column): (.*)$")
        If x.Success AndAlso x.Groups(1).Value = "table" Then Return New SqlError(208, $"Invalid object name '{x.Groups(2).Value}'.")
        If x.Success AndAlso x.Groups(2).Value.Contains(".") Then Return New SqlError(4104, $"The multi-part identifier ""{x.Groups(2).Value}"" could not be bound.")
        If x.Success Then Return New SqlError(207, $"Invalid column name '{x.Groups(2).Value}'.")
        x = Regex.Match(m, "^ambiguous column name: (.*)$")
        If x.Success Then Return New SqlError(209, $"Ambiguous column name '{x.Groups(1).Value}'.")
        x = Regex.Match(m, "^NOT NULL constraint failed: (.*)\.(.*)$")
        If x.Success Then Return New SqlError(515, $"Cannot insert the value NULL into column '{x.Groups(2).Value}', table '{x.Groups(1).Value}'; column does not allow nulls.")
        If m.StartsWith("UNIQUE constraint failed") Then Return New SqlError(2627, $"Violation of PRIMARY KEY or UNIQUE constraint: cannot insert duplicate key ({m.Substring(25)}).")
        x = Regex.Match(m, "^near ""(.*)"": syntax error$")
        If x.Success Then Return New SqlError(102, $"Incorrect syntax near '{x.Groups(1).Value}'.")
        Return New SqlError(50000, m)
    End Function
End Class

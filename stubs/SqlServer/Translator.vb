' Stand-in for SQL Server, used to run the program here (no SQL Server can be had on this machine).
' T-SQL -> SQLite translation: a recursive-descent parser over the tokens that writes SQLite SQL as it parses and
' types every expression as SQL Server would (column types from the catalog, parameter types from the RPC).
' Identifiers are folded (width/case/kana, see Names.Fold) so that every spelling names one object; result
' columns keep the query's spelling. Types decide '+' (number or text), datetime comparisons (both sides made
' canonical datetime text), text<->number conversions and the case-insensitive collation JCI.
Imports System.Text

''' <summary>
''' NextStatement is called again and again on one Translator. Each call moves the shared token
''' cursor p to a statement boundary and returns a Stmt with its SQLite text, result columns and the
''' folded parameter names it used. Nothing marks the end of the batch. Parsing descends from the
''' statement parsers through ParseExpr's precedence levels to ParsePrimary. Each level returns SQL
''' paired with a type, which Align, Coerce and Convert use to add TSQL_DT, TSQL_NUM or COLLATE JCI
''' wrappers, while Scope chains carry table columns into subqueries.
''' </summary>
Friend Enum StmtKind
    Query       ' returns rows
    Change      ' INSERT / UPDATE / DELETE: returns a row count
    Define      ' CREATE TABLE / VIEW: adds to the catalog
    NoOp        ' SET, USE, transaction statements
End Enum

Friend Class Stmt
    Public Kind As StmtKind
    Public Sql As String
    Public CurCmd As Integer            ' TDS CurCmd of the DONE token (193 SELECT, 195 INSERT, 196 DELETE, 197 UPDATE)
    Public Cols As List(Of ColInfo)     ' Query: result columns; Define: columns of the created object
    Public Obj As String                ' Define: folded name of the object created
    Public Params As New List(Of String) ' folded names of the parameters used
End Class

Friend Class Source
    Public ReadOnly Name As String      ' folded alias or table name
    Public ReadOnly Cols As List(Of ColInfo)

    Public Sub New(name As String, cols As List(Of ColInfo))
        Me.Name = name
        Me.Cols = cols
    End Sub
End Class

''' <summary>The tables of a query level (and, through Parent, of enclosing levels for correlated subqueries).</summary>
Friend Class Scope
    Public ReadOnly Parent As Scope
    Public ReadOnly Sources As New List(Of Source)

    Public Sub New(parent As Scope)
        Me.Parent = parent
    End Sub

    Public Function Find(name As String) As Source
        Dim s = Sources.FirstOrDefault(Function(x) x.Name = name)
        Return If(s, Parent?.Find(name))
    End Function

    Public Function Lookup(qualifier As String, column As String) As ColInfo
        For Each s In Sources
            If qualifier Is Nothing OrElse s.Name = qualifier Then
                Dim c = s.Cols.FirstOrDefault(Function(x) x.Norm = column)
                If c IsNot Nothing Then Return c
            End If
        Next
        Return Parent?.Lookup(qualifier, column)
    End Function
End Class

Friend Class Translator
    Private Structure Ex
        Public Sql As String
        Public Type As String   ' canonical T-SQL type, Nothing when unknown (NULL)
        Public Name As String   ' the column name as spelled, for a bare column reference

        Public Sub New(sql As String, type As String, Optional name As String = Nothing)
            Me.Sql = sql
            Me.Type = type
            Me.Name = name
        End Sub
    End Structure

    Private Class Query
        Public Sql As String
        Public Cols As List(Of ColInfo)
    End Class

    Private Shared ReadOnly Reserved As New HashSet(Of String)((
        "ADD ALL ALTER AND ANY AS ASC BEGIN BETWEEN BY CASE CHECK COLLATE COMMIT CONSTRAINT CONVERT CREATE CROSS " &
        "DEFAULT DELETE DESC DISTINCT DROP ELSE END ESCAPE EXCEPT EXISTS FOREIGN FROM FULL GROUP HAVING IDENTITY IN " &
        "INNER INSERT INTERSECT INTO IS JOIN KEY LEFT LIKE NOT NULL ON OR ORDER OUTER PRIMARY REFERENCES RIGHT " &
        "ROLLBACK SAVE SELECT SET TABLE THEN TOP UNION UNIQUE UPDATE USE VALUES VIEW WHEN WHERE WITH").Split(" "c))
    Private Shared ReadOnly StatementStart As String() =
        {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "BEGIN", "COMMIT", "ROLLBACK", "SAVE", "SET", "USE"}
    Private Shared ReadOnly CompareOps As String() = {"=", "<>", "!=", "<", ">", "<=", ">=", "!<", "!>"}
    Private Shared ReadOnly DateParts As New Dictionary(Of String, String)
    ' Other functions: SQLite form over the arguments {0}, {1}…, argument count, result type ("" = the first argument's).
    Private Shared ReadOnly Functions As New Dictionary(Of String, String()) From {
        {"LEN", {"LENGTH(RTRIM({0}))", "1", "int"}}, {"LEFT", {"SUBSTR({0}, 1, {1})", "2", "nvarchar"}},
        {"RIGHT", {"SUBSTR({0}, -({1}))", "2", "nvarchar"}}, {"SUBSTRING", {"SUBSTR({0}, {1}, {2})", "3", "nvarchar"}},
        {"UPPER", {"UPPER({0})", "1", "nvarchar"}}, {"LOWER", {"LOWER({0})", "1", "nvarchar"}},
        {"LTRIM", {"LTRIM({0})", "1", "nvarchar"}}, {"RTRIM", {"RTRIM({0})", "1", "nvarchar"}},
        {"REPLACE", {"REPLACE({0}, {1}, {2})", "3", "nvarchar"}}, {"CHARINDEX", {"INSTR({1}, {0})", "2", "int"}},
        {"ABS", {"ABS({0})", "1", ""}}, {"ROUND", {"ROUND({0}, {1})", "2", ""}}, {"NULLIF", {"NULLIF({0}, {1})", "2", ""}},
        {"GETDATE", {"TSQL_NOW()", "0", "datetime"}}, {"SYSDATETIME", {"TSQL_NOW()", "0", "datetime"}},
        {"YEAR", {"TSQL_DATEPART('YEAR', {0})", "1", "int"}}, {"MONTH", {"TSQL_DATEPART('MONTH', {0})", "1", "int"}},
        {"DAY", {"TSQL_DATEPART('DAY', {0})", "1", "int"}}, {"SCOPE_IDENTITY", {"last_insert_rowid()", "0", "decimal(38,0)"}}}

    Shared Sub New()
        For Each group In "YEAR:YY:YYYY QUARTER:QQ:Q MONTH:MM:M DAYOFYEAR:DY:Y DAY:DD:D WEEK:WK:WW WEEKDAY:DW HOUR:HH MINUTE:MI:N SECOND:SS:S MILLISECOND:MS".Split(" "c)
            Dim names = group.Split(":"c)
            For Each n In names
                DateParts(n) = names(0)
            Next
        Next
    End Sub

    Private ReadOnly t As List(Of Tok)
    Private p As Integer
    Private ReadOnly catalog As Dictionary(Of String, List(Of ColInfo))
    Private ReadOnly paramTypes As Dictionary(Of String, String)
    Private used As List(Of String)
    Private colRefs As Integer

    ''' <param name="paramTypes">Folded parameter name (with @) -> canonical type.</param>
    Public Sub New(sql As String, catalog As Dictionary(Of String, List(Of ColInfo)), paramTypes As Dictionary(Of String, String))
        t = Tokenize(sql)
        Me.catalog = catalog
        Me.paramTypes = paramTypes
    End Sub

    ''' <summary>Replaces the folded names in an SQLite message by their spelling in the batch.</summary>
    Public Function Respell(message As String) As String
        For Each tok In t.Where(Function(x) x.Kind = TokKind.Ident)
            message = message.Replace(Fold(tok.Text), tok.Text)
        Next
        Return message
    End Function

    ''' <summary>The SQLite name bound for a (folded) parameter name.</summary>
    Public Shared Function ParamName(folded As String) As String
        Return "@P" & String.Concat(folded.Skip(1).Select(Function(c) AscW(c).ToString("X4")))
    End Function

    ' ---- token helpers ----
    Private ReadOnly Property Cur As Tok
        Get
            Return t(p)
        End Get
    End Property

    Private Function At(k As Integer) As Tok
        Return t(Math.Min(p + k, t.Count - 1))
    End Function

    Private Function IsKw(s As String) As Boolean
        Return Cur.Kw = s
    End Function

    Private Function AcceptKw(s As String) As Boolean
        If Not IsKw(s) Then Return False
        p += 1
        Return True
    End Function

    Private Sub ExpectKw(s As String)
        If Not AcceptKw(s) Then Throw Fail()
    End Sub

    Private Shared Function IsOpTok(tok As Tok, s As String) As Boolean
        Return tok.Kind = TokKind.Op AndAlso tok.Text = s
    End Function

    Private Function IsOp(s As String, Optional k As Integer = 0) As Boolean
        Return IsOpTok(At(k), s)
    End Function

    Private Function AcceptOp(s As String) As Boolean
        If Not IsOp(s) Then Return False
        p += 1
        Return True
    End Function

    Private Sub ExpectOp(s As String)
        If Not AcceptOp(s) Then Throw Fail()
    End Sub

    Private Function IsAlias() As Boolean
        Return (Cur.Kind = TokKind.Ident AndAlso Not Reserved.Contains(Cur.Kw)) OrElse Cur.Kind = TokKind.Str
    End Function

    Private Function Fail() As SqlError
        If Cur.Kind = TokKind.EOF Then Return New SqlError(102, $"Incorrect syntax near '{If(p > 0, t(p - 1).Text, "")}'.")
        If Reserved.Contains(Cur.Kw) Then Return New SqlError(156, $"Incorrect syntax near the keyword '{Cur.Text}'.")
        Return New SqlError(102, $"Incorrect syntax near '{Cur.Text}'.")
    End Function

    Private Function Ident() As String
        If Cur.Kind <> TokKind.Ident OrElse Reserved.Contains(Cur.Kw) Then Throw Fail()
        p += 1
        Return t(p - 1).Text
    End Function

    ''' <summary>[server.][db.][schema.]name: the last part.</summary>
    Private Function ObjectName() As String
        Dim name = Ident()
        While AcceptOp(".") : name = Ident() : End While
        Return name
    End Function

    Private Function TableCols(name As String) As List(Of ColInfo)
        Dim cols As List(Of ColInfo) = Nothing
        If Not catalog.TryGetValue(Fold(name), cols) Then Throw New SqlError(208, $"Invalid object name '{name}'.")
        Return cols
    End Function

    Private Sub SkipParens()
        Dim depth = 0
        Do
            If Cur.Kind = TokKind.EOF Then Throw Fail()
            If IsOp("(") Then depth += 1
            If IsOp(")") Then depth -= 1
            p += 1
        Loop While depth > 0
    End Sub

    Private Function List(item As Func(Of String)) As String
        Dim parts As New List(Of String) From {item()}
        While AcceptOp(",") : parts.Add(item()) : End While
        Return String.Join(", ", parts)
    End Function

    ' ---- statements ----
    ''' <summary>Translates the next statement of the batch; Nothing at its end.</summary>
    Public Function NextStatement() As Stmt
        While AcceptOp(";") : End While
        If Cur.Kind = TokKind.EOF Then Return Nothing
        used = New List(Of String)
        Dim st As Stmt
        Select Case Cur.Kw
            Case "SELECT"
                Dim sel = ParseSelect(Nothing)
                st = New Stmt With {.Kind = StmtKind.Query, .Sql = sel.Sql, .Cols = sel.Cols, .CurCmd = 193}
            Case "INSERT" : st = ParseInsert()
            Case "UPDATE" : st = ParseUpdate()
            Case "DELETE" : st = ParseDelete()
            Case "CREATE" : st = ParseCreate()
            ' Transaction statements yield a Stmt with no SQL, so nothing is begun, committed,
            ' saved or rolled back through this translation, whereas SQL Server acts on each of
            ' them.
            Case "BEGIN", "COMMIT", "ROLLBACK", "SAVE"
                Dim begin = Cur.Kw = "BEGIN"
                p += 1
                If Not (AcceptKw("TRAN") OrElse AcceptKw("TRANSACTION") OrElse AcceptKw("WORK")) AndAlso begin Then Throw Fail()
                If Cur.Kind = TokKind.Ident AndAlso Not StatementStart.Contains(Cur.Kw) Then p += 1
                st = New Stmt With {.Kind = StmtKind.NoOp}
            ' SET and USE are skipped up to the next statement start and produce no SQL, so
            ' options such as NOCOUNT or IDENTITY_INSERT and a change of database are not applied,
            ' unlike SQL Server.
            Case "SET", "USE"
                p += 1
                While Not (Cur.Kind = TokKind.EOF OrElse IsOp(";") OrElse StatementStart.Contains(Cur.Kw)) : p += 1 : End While
                st = New Stmt With {.Kind = StmtKind.NoOp}
            ' Any other statement, such as DECLARE, EXEC, IF, DROP, ALTER or one opening with
            ' WITH, is a syntax error here, though SQL Server accepts them.
            Case Else
                Throw Fail()
        End Select
        ' A trailing UNION, INTERSECT or EXCEPT fails this check with a syntax error, whereas SQL
        ' Server combines the queries.
        If Not (Cur.Kind = TokKind.EOF OrElse IsOp(";") OrElse StatementStart.Contains(Cur.Kw)) Then Throw Fail()
        st.Params = used
        Return st
    End Function

    ''' <summary>SELECT [DISTINCT] [TOP n] items [FROM …] [WHERE …] [GROUP BY …] [HAVING …] [ORDER BY …].</summary>
    Private Function ParseSelect(outer As Scope) As Query
        ExpectKw("SELECT")
        Dim head = "SELECT "
        If AcceptKw("DISTINCT") Then head &= "DISTINCT " Else AcceptKw("ALL")
        Dim top = If(AcceptKw("TOP"), " LIMIT " & ParsePrimary(New Scope(Nothing)).Sql, "")
        ' The FROM clause is translated first: it gives the columns (and types) the select list refers to.
        Dim sc As New Scope(outer)
        Dim itemsAt = p, fromAt = -1, depth = 0
        For k = p To t.Count - 1
            Dim tok = t(k)
            If tok.Kind = TokKind.EOF OrElse (depth = 0 AndAlso (IsOpTok(tok, ")") OrElse IsOpTok(tok, ";"))) Then Exit For
            depth += If(IsOpTok(tok, "("), 1, If(IsOpTok(tok, ")"), -1, 0))
            If depth = 0 AndAlso tok.Kw = "FROM" Then fromAt = k : Exit For
            If depth = 0 AndAlso (StatementStart.Contains(tok.Kw) OrElse {"WHERE", "GROUP", "HAVING", "ORDER"}.Contains(tok.Kw)) Then Exit For
        Next
        Dim fromSql = "", fromEnd = p
        If fromAt >= 0 Then
            p = fromAt + 1
            fromSql = " FROM " & ParseFrom(sc)
            fromEnd = p
            p = itemsAt
        End If
        Dim cols As New List(Of ColInfo)
        Dim sb As New StringBuilder(head & SelectItems(sc, cols))
        If fromAt >= 0 Then
            If p <> fromAt Then Throw Fail()
            p = fromEnd
            sb.Append(fromSql)
        End If
        If AcceptKw("WHERE") Then sb.Append(" WHERE " & ParseExpr(sc).Sql)
        If AcceptKw("GROUP") Then
            ExpectKw("BY")
            sb.Append(" GROUP BY " & List(Function()
                                              Dim before = colRefs
                                              Dim e = ParseExpr(sc)
                                              If colRefs = before Then Throw New SqlError(164,
                                                  "Each GROUP BY expression must contain at least one column that is not an outer reference.")
                                              Return e.Sql
                                          End Function))
        End If
        If AcceptKw("HAVING") Then sb.Append(" HAVING " & ParseExpr(sc).Sql)
        If AcceptKw("ORDER") Then
            ExpectKw("BY")
            sb.Append(" ORDER BY " & List(Function()
                                              Dim e = ParseExpr(sc).Sql
                                              If AcceptKw("DESC") Then Return e & " DESC"
                                              AcceptKw("ASC")
                                              Return e
                                          End Function))
        End If
        Return New Query With {.Sql = sb.ToString() & top, .Cols = cols}
    End Function

    Private Function SelectItems(sc As Scope, cols As List(Of ColInfo)) As String
        Return List(Function()
                        If IsOp("*") OrElse (Cur.Kind = TokKind.Ident AndAlso IsOp(".", 1) AndAlso IsOp("*", 2)) Then
                            Dim sources = sc.Sources
                            If Not IsOp("*") Then
                                Dim s = sc.Find(Fold(Cur.Text))
                                If s Is Nothing Then Throw New SqlError(4104, $"The multi-part identifier ""{Cur.Text}"" could not be bound.")
                                sources = New List(Of Source) From {s}
                                p += 2
                            End If
                            p += 1
                            If sources.Count = 0 Then Throw New SqlError(263, "Must specify table to select from.")
                            cols.AddRange(sources.SelectMany(Function(s) s.Cols))
                            Return String.Join(", ", sources.SelectMany(Function(s) s.Cols.Select(Function(c) Q(s.Name) & "." & Q(c.Norm) & " AS " & Q(c.Norm))))
                        End If
                        Dim name As String = Nothing
                        If IsAlias() AndAlso IsOp("=", 1) Then
                            name = Cur.Text
                            p += 2
                        End If
                        Dim e = ParseExpr(sc)
                        If name Is Nothing Then
                            If AcceptKw("AS") AndAlso Not IsAlias() Then Throw Fail()
                            If IsAlias() Then
                                name = Cur.Text
                                p += 1
                            End If
                        End If
                        name = If(name, If(e.Name, ""))
                        cols.Add(New ColInfo(name, e.Type))
                        Return If(name = "", e.Sql, e.Sql & " AS " & Q(Fold(name)))
                    End Function)
    End Function

    Private Function ParseFrom(sc As Scope) As String
        Dim sb As New StringBuilder(ParseJoin(sc))
        While AcceptOp(",") : sb.Append(", " & ParseJoin(sc)) : End While
        Return sb.ToString()
    End Function

    Private Function ParseJoin(sc As Scope) As String
        Dim sb As New StringBuilder(ParseTableTerm(sc))
        Do
            Dim kind As String
            If AcceptKw("JOIN") Then
                kind = "INNER"
            ElseIf {"INNER", "CROSS", "LEFT", "RIGHT", "FULL"}.Contains(Cur.Kw) Then
                kind = Cur.Kw
                p += 1
                AcceptKw("OUTER")
                ExpectKw("JOIN")
            Else
                Exit Do
            End If
            sb.Append($" {kind} JOIN {ParseTableTerm(sc)}")
            If kind <> "CROSS" Then
                ExpectKw("ON")
                sb.Append(" ON " & ParseExpr(sc).Sql)
            End If
        Loop
        Return sb.ToString()
    End Function

    Private Function ParseTableTerm(sc As Scope) As String
        If AcceptOp("(") Then
            If IsKw("SELECT") Then
                Dim sel = ParseSelect(sc.Parent)
                ExpectOp(")")
                AcceptKw("AS")
                Dim derived = Fold(Ident())
                sc.Sources.Add(New Source(derived, sel.Cols))
                Return "(" & sel.Sql & ") AS " & Q(derived)
            End If
            Dim inner = ParseJoin(sc)
            ExpectOp(")")
            Return "(" & inner & ")"
        End If
        Dim name = ObjectName()
        Dim cols = TableCols(name)
        Dim sql = Q(Fold(name))
        If AcceptKw("AS") OrElse (Cur.Kind = TokKind.Ident AndAlso Not Reserved.Contains(Cur.Kw)) Then
            name = Ident()
            sql &= " AS " & Q(Fold(name))
        End If
        ' The hint is read and dropped, so locking and index hints have no effect here, unlike SQL
        ' Server.
        If IsKw("WITH") AndAlso IsOp("(", 1) Then   ' table hints such as WITH (NOLOCK)
            p += 1
            SkipParens()
        End If
        sc.Sources.Add(New Source(Fold(name), cols))
        Return sql
    End Function

    Private Function ParseInsert() As Stmt
        ExpectKw("INSERT")
        AcceptKw("INTO")
        Dim name = ObjectName()
        Dim tcols = TableCols(name)
        Dim targets = tcols.Where(Function(c) Not c.Identity).ToList()
        If AcceptOp("(") Then
            targets = New List(Of ColInfo)
            Do
                Dim cn = Ident()
                Dim c = tcols.FirstOrDefault(Function(x) x.Norm = Fold(cn))
                ' An IDENTITY column may be named and given a value here without error, whereas
                ' SQL Server refuses that unless IDENTITY_INSERT is ON for the table.
                If c Is Nothing Then Throw New SqlError(207, $"Invalid column name '{cn}'.")
                targets.Add(c)
            Loop While AcceptOp(",")
            ExpectOp(")")
        End If
        Dim sb As New StringBuilder($"INSERT INTO {Q(Fold(name))} ({String.Join(", ", targets.Select(Function(c) Q(c.Norm)))}) ")
        If AcceptKw("VALUES") Then
            sb.Append("VALUES " & List(Function()
                                           ExpectOp("(")
                                           Dim vals As New List(Of String)
                                           Do
                                               Dim e = ParseExpr(New Scope(Nothing))
                                               If vals.Count < targets.Count Then e = Coerce(e, targets(vals.Count).Type)
                                               vals.Add(e.Sql)
                                           Loop While AcceptOp(",")
                                           ExpectOp(")")
                                           If vals.Count <> targets.Count Then Throw New SqlError(110,
                                               "There are fewer or more columns in the INSERT statement than values specified in the VALUES clause.")
                                           Return "(" & String.Join(", ", vals) & ")"
                                       End Function))
        ElseIf IsKw("SELECT") Then
            ' Rows of INSERT … SELECT are neither coerced to the target types nor counted against
            ' the column list, whereas SQL Server converts them and reports a count mismatch.
            sb.Append(ParseSelect(Nothing).Sql)
        Else
            ' INSERT … DEFAULT VALUES ends here as a syntax error, though SQL Server accepts it.
            Throw Fail()
        End If
        Return New Stmt With {.Kind = StmtKind.Change, .Sql = sb.ToString(), .CurCmd = 195}
    End Function

    Private Function ParseUpdate() As Stmt
        ExpectKw("UPDATE")
        Dim name = ObjectName()
        Dim sc As New Scope(Nothing)
        sc.Sources.Add(New Source(Fold(name), TableCols(name)))
        ExpectKw("SET")
        Dim sb As New StringBuilder($"UPDATE {Q(Fold(name))} SET ")
        sb.Append(List(Function()
                           Dim cn = ObjectName()
                           Dim c = sc.Lookup(Nothing, Fold(cn))
                           If c Is Nothing Then Throw New SqlError(207, $"Invalid column name '{cn}'.")
                           ExpectOp("=")
                           Return Q(c.Norm) & " = " & Coerce(ParseExpr(sc), c.Type).Sql
                       End Function))
        ' Only WHERE is read after the SET list, so SQL Server's UPDATE … FROM form gives a syntax
        ' error here.
        If AcceptKw("WHERE") Then sb.Append(" WHERE " & ParseExpr(sc).Sql)
        Return New Stmt With {.Kind = StmtKind.Change, .Sql = sb.ToString(), .CurCmd = 197}
    End Function

    Private Function ParseDelete() As Stmt
        ExpectKw("DELETE")
        AcceptKw("FROM")
        Dim name = ObjectName()
        Dim sc As New Scope(Nothing)
        sc.Sources.Add(New Source(Fold(name), TableCols(name)))
        Dim sql = "DELETE FROM " & Q(Fold(name))
        If AcceptKw("WHERE") Then sql &= " WHERE " & ParseExpr(sc).Sql
        Return New Stmt With {.Kind = StmtKind.Change, .Sql = sql, .CurCmd = 196}
    End Function

    Private Function ParseCreate() As Stmt
        ExpectKw("CREATE")
        Dim isView = AcceptKw("VIEW")
        ' Only TABLE and VIEW are accepted; CREATE INDEX, PROCEDURE or FUNCTION give a syntax
        ' error here, unlike SQL Server.
        If Not isView Then ExpectKw("TABLE")
        Dim name = ObjectName()
        If catalog.ContainsKey(Fold(name)) Then Throw New SqlError(2714, $"There is already an object named '{name}' in the database.")
        Return If(isView, CreateView(name), CreateTable(name))
    End Function

    Private Function CreateTable(name As String) As Stmt
        ExpectOp("(")
        Dim cols As New List(Of ColInfo), defs As New List(Of String)
        Dim pk As List(Of String) = Nothing
        Dim KeyList = Function() As List(Of String)
                          AcceptKw("CLUSTERED") : AcceptKw("NONCLUSTERED")
                          ExpectOp("(")
                          Dim keys As New List(Of String)
                          Do
                              keys.Add(Fold(Ident()))
                              If Not AcceptKw("ASC") Then AcceptKw("DESC")
                          Loop While AcceptOp(",")
                          ExpectOp(")")
                          Return keys
                      End Function
        ' Options SQL Server scripts append to constraints and tables: WITH (...), ON [PRIMARY], TEXTIMAGE_ON [PRIMARY].
        Dim SkipOptions = Sub()
                              Do
                                  If IsKw("WITH") AndAlso IsOp("(", 1) Then
                                      p += 1 : SkipParens()
                                  ElseIf IsKw("ON") OrElse IsKw("TEXTIMAGE_ON") Then
                                      p += 2
                                  Else
                                      Exit Do
                                  End If
                              Loop
                          End Sub
        Do
            If IsOp(")") Then Exit Do
            If AcceptKw("CONSTRAINT") Then Ident()
            If AcceptKw("PRIMARY") Then
                ExpectKw("KEY")
                pk = KeyList()
            Else
                ' Table-level UNIQUE, CHECK or FOREIGN KEY constraints and column CHECK or
                ' REFERENCES constraints are rejected, either by Ident or by the closing ")"
                ' check, whereas SQL Server accepts them.
                Dim col As New ColInfo(Ident(), ParseType(Nothing))
                Dim constraints As New StringBuilder()
                Do
                    If AcceptKw("IDENTITY") Then
                        col.Identity = True
                        ' The seed and increment are skipped, so values come from SQLite's
                        ' AUTOINCREMENT rather than from the declared seed and step as in SQL
                        ' Server.
                        If IsOp("(") Then SkipParens()
                    ElseIf AcceptKw("NOT") Then
                        ExpectKw("NULL")
                        constraints.Append(" NOT NULL")
                    ElseIf AcceptKw("NULL") Then
                    ElseIf AcceptKw("CONSTRAINT") Then
                        Ident()
                    ElseIf AcceptKw("DEFAULT") Then
                        constraints.Append($" DEFAULT ({Coerce(ParseExpr(New Scope(Nothing)), col.Type).Sql})")
                    ElseIf AcceptKw("PRIMARY") Then
                        ExpectKw("KEY")
                        AcceptKw("CLUSTERED") : AcceptKw("NONCLUSTERED")
                        pk = New List(Of String) From {col.Norm}
                    ElseIf AcceptKw("UNIQUE") Then
                        constraints.Append(" UNIQUE")
                    Else
                        Exit Do
                    End If
                Loop
                cols.Add(col)
                defs.Add(Q(col.Norm) & If(col.Identity, " INTEGER PRIMARY KEY AUTOINCREMENT", " " & Affinity(col.Type)) & constraints.ToString())
            End If
            SkipOptions()
        Loop While AcceptOp(",")
        ExpectOp(")")
        SkipOptions()
        ' An IDENTITY column is SQLite's INTEGER PRIMARY KEY; another key then stays unique.
        If pk IsNot Nothing AndAlso Not (pk.Count = 1 AndAlso cols.Any(Function(c) c.Identity AndAlso c.Norm = pk(0))) Then
            defs.Add($"{If(cols.Any(Function(c) c.Identity), "UNIQUE", "PRIMARY KEY")} ({String.Join(", ", pk.Select(AddressOf Q))})")
        End If
        Return New Stmt With {.Kind = StmtKind.Define, .Obj = Fold(name), .Cols = cols,
            .Sql = $"CREATE TABLE {Q(Fold(name))} ({String.Join(", ", defs)})"}
    End Function

    Private Function CreateView(name As String) As Stmt
        ExpectKw("AS")
        Dim sel = ParseSelect(Nothing)
        For i = 0 To sel.Cols.Count - 1
            Dim col = sel.Cols(i)
            If col.Name = "" Then Throw New SqlError(4511, $"Create View or Function failed because no column name was specified for column {i + 1}.")
            If sel.Cols.Take(i).Any(Function(c) c.Norm = col.Norm) Then Throw New SqlError(4506,
                $"Column names in each view or function must be unique. Column name '{col.Name}' in view or function '{name}' is specified more than once.")
        Next
        Return New Stmt With {.Kind = StmtKind.Define, .Obj = Fold(name), .Cols = sel.Cols, .Sql = $"CREATE VIEW {Q(Fold(name))} AS {sel.Sql}"}
    End Function

    ''' <summary>A type name with its arguments; length gets the first argument (a character type's length: -1 for MAX, 0 when none).</summary>
    Private Function ParseType(ByRef length As Integer) As String
        Dim name = ObjectName()
        Dim args As New List(Of String)
        If AcceptOp("(") Then
            Do
                If AcceptKw("MAX") Then
                    args.Add("-1")
                Else
                    args.Add(Cur.Text)
                    p += 1
                End If
            Loop While AcceptOp(",")
            ExpectOp(")")
        End If
        Dim ty = FromDecl(name, args)
        If ty Is Nothing Then Throw New SqlError(2715, $"Cannot find data type {name}.")
        length = If(args.Count > 0, CInt(Val(args(0))), 0)
        Return ty
    End Function

    ' ---- expressions ----
    Private Function AsDate(e As Ex) As Ex
        Return If(IsDate(e.Type), e, New Ex($"TSQL_DT({e.Sql})", "datetime"))
    End Function

    Private Function AsNum(e As Ex) As Ex
        Return New Ex($"TSQL_NUM({e.Sql})", "float")
    End Function

    Private Function Collated(e As Ex) As Ex
        Return If(e.Sql.EndsWith(" COLLATE JCI"), e, New Ex($"({e.Sql}) COLLATE JCI", e.Type))
    End Function

    ''' <summary>A value stored into a column of type t: datetimes as canonical text, text as numbers.</summary>
    Private Function Coerce(e As Ex, t As String) As Ex
        If IsDate(t) Then Return AsDate(e)
        If IsNum(t) AndAlso IsStr(e.Type) Then Return AsNum(e)
        Return e
    End Function

    ''' <summary>Brings the two sides of a comparison to one type, as SQL Server's implicit conversions do.</summary>
    Private Sub Align(ByRef l As Ex, ByRef r As Ex)
        If IsDate(l.Type) AndAlso Not IsDate(r.Type) Then
            r = AsDate(r)
        ElseIf IsDate(r.Type) AndAlso Not IsDate(l.Type) Then
            l = AsDate(l)
        ElseIf IsNum(l.Type) AndAlso IsStr(r.Type) Then
            r = AsNum(r)
        ElseIf IsStr(l.Type) AndAlso IsNum(r.Type) Then
            l = AsNum(l)
        ElseIf IsStr(l.Type) AndAlso IsStr(r.Type) Then
            l = Collated(l)
        End If
    End Sub

    Private Function ParseExpr(sc As Scope) As Ex
        Dim l = ParseAnd(sc)
        While AcceptKw("OR") : l = New Ex(l.Sql & " OR " & ParseAnd(sc).Sql, "bit") : End While
        Return l
    End Function

    Private Function ParseAnd(sc As Scope) As Ex
        Dim l = ParseNot(sc)
        While AcceptKw("AND") : l = New Ex(l.Sql & " AND " & ParseNot(sc).Sql, "bit") : End While
        Return l
    End Function

    Private Function ParseNot(sc As Scope) As Ex
        If AcceptKw("NOT") Then Return New Ex("NOT " & ParseNot(sc).Sql, "bit")
        Return ParsePredicate(sc)
    End Function

    Private Function ParsePredicate(sc As Scope) As Ex
        If AcceptKw("EXISTS") Then
            ExpectOp("(")
            Dim sel = ParseSelect(sc)
            ExpectOp(")")
            Return New Ex($"EXISTS ({sel.Sql})", "bit")
        End If
        Dim l = ParseAdd(sc)
        Dim neg = ""
        If IsKw("NOT") AndAlso {"BETWEEN", "IN", "LIKE"}.Contains(At(1).Kw) Then
            p += 1
            neg = "NOT "
        End If
        If neg = "" AndAlso Cur.Kind = TokKind.Op AndAlso CompareOps.Contains(Cur.Text) Then
            Dim op = Cur.Text
            p += 1
            Dim r = ParseAdd(sc)
            Align(l, r)
            op = If(op = "!=", "<>", If(op = "!<", ">=", If(op = "!>", "<=", op)))
            Return New Ex($"{l.Sql} {op} {r.Sql}", "bit")
        ElseIf AcceptKw("BETWEEN") Then
            Dim lo = ParseAdd(sc)
            ExpectKw("AND")
            Dim hi = ParseAdd(sc)
            Align(l, lo)
            Align(l, hi)
            Return New Ex($"{l.Sql} {neg}BETWEEN {lo.Sql} AND {hi.Sql}", "bit")
        ElseIf AcceptKw("IN") Then
            ExpectOp("(")
            Dim items As String
            If IsKw("SELECT") Then
                items = ParseSelect(sc).Sql
            Else
                Dim first = l
                items = List(Function()
                                 Dim r = ParseAdd(sc), l2 = first
                                 Align(l2, r)
                                 If IsStr(l2.Type) Then l = l2   ' takes the collation
                                 Return r.Sql
                             End Function)
            End If
            ExpectOp(")")
            Return New Ex($"{l.Sql} {neg}IN ({items})", "bit")
        ElseIf AcceptKw("LIKE") Then
            ' SQLite's LIKE treats [ ] as plain characters, and no ESCAPE clause is read here,
            ' whereas SQL Server matches [ ] character ranges and accepts ESCAPE.
            Return New Ex($"{l.Sql} {neg}LIKE {ParseAdd(sc).Sql}", "bit")
        ElseIf AcceptKw("IS") Then
            Dim n = If(AcceptKw("NOT"), "NOT ", "")
            ExpectKw("NULL")
            Return New Ex($"{l.Sql} IS {n}NULL", "bit")
        End If
        Return l
    End Function

    Private Function ParseAdd(sc As Scope) As Ex
        Dim l = ParseMul(sc)
        While Cur.Kind = TokKind.Op AndAlso {"+", "-", "&", "|"}.Contains(Cur.Text)
            Dim op = Cur.Text
            p += 1
            Dim r = ParseMul(sc)
            If IsDate(l.Type) AndAlso IsNum(r.Type) AndAlso (op = "+" OrElse op = "-") Then
                l = New Ex($"TSQL_DATEADD('DAY', {If(op = "-", "-", "")}({r.Sql}), {l.Sql})", "datetime")
            ElseIf op = "+" AndAlso (IsStr(l.Type) OrElse IsStr(r.Type)) AndAlso Not IsNum(l.Type) AndAlso Not IsNum(r.Type) Then
                l = New Ex($"({l.Sql} || {r.Sql})", "nvarchar")
            Else
                If IsStr(l.Type) Then l = AsNum(l)
                If IsStr(r.Type) Then r = AsNum(r)
                l = New Ex($"{l.Sql} {op} {r.Sql}", Dominant(l.Type, r.Type))
            End If
        End While
        Return l
    End Function

    Private Function ParseMul(sc As Scope) As Ex
        Dim l = ParseUnary(sc)
        While Cur.Kind = TokKind.Op AndAlso {"*", "/", "%"}.Contains(Cur.Text)
            Dim op = Cur.Text
            p += 1
            Dim r = ParseUnary(sc)
            Dim ty = Dominant(l.Type, r.Type)
            ' The quotient is computed in floating point and always typed decimal(38,6), whereas
            ' SQL Server divides exactly and derives precision and scale from both operands.
            If op = "/" AndAlso Base(ty) = "decimal" Then   ' decimal division keeps the fraction
                l = New Ex($"CAST({l.Sql} AS REAL) / {r.Sql}", "decimal(38,6)")
            Else
                l = New Ex($"{l.Sql} {op} {r.Sql}", ty)
            End If
        End While
        Return l
    End Function

    Private Function ParseUnary(sc As Scope) As Ex
        If IsOp("-") OrElse IsOp("+") OrElse IsOp("~") Then
            Dim op = Cur.Text
            p += 1
            Dim e = ParseUnary(sc)
            Return New Ex($"{op}({e.Sql})", e.Type)
        End If
        Return ParsePrimary(sc)
    End Function

    Private Function ParsePrimary(sc As Scope) As Ex
        Dim tok = Cur
        Select Case tok.Kind
            Case TokKind.Num
                p += 1
                Return NumberLiteral(tok.Text)
            Case TokKind.Str
                p += 1
                ' Every string literal is typed nvarchar here, while SQL Server types a literal
                ' without the N prefix as varchar.
                Return New Ex("'" & tok.Text.Replace("'", "''") & "'", "nvarchar")
            Case TokKind.Param
                p += 1
                Dim folded = Fold(tok.Text)
                If Not paramTypes.ContainsKey(folded) Then Throw New SqlError(137, $"Must declare the scalar variable ""{tok.Text}"".")
                If paramTypes(folded) Is Nothing Then Throw New SqlError(8178, $"The parameterized query expects the parameter '{tok.Text}', which was not supplied.")
                If Not used.Contains(folded) Then used.Add(folded)
                Return New Ex(ParamName(folded), paramTypes(folded))
            Case TokKind.Op
                If Not AcceptOp("(") Then Exit Select
                If IsKw("SELECT") Then
                    Dim sel = ParseSelect(sc)
                    ExpectOp(")")
                    Return New Ex("(" & sel.Sql & ")", sel.Cols.FirstOrDefault()?.Type)
                End If
                Dim e = ParseExpr(sc)
                ExpectOp(")")
                Return New Ex("(" & e.Sql & ")", e.Type, e.Name)
            Case TokKind.Ident
                Select Case tok.Kw
                    Case "NULL"
                        p += 1
                        Return New Ex("NULL", Nothing)
                    Case "CASE" : Return ParseCase(sc)
                    Case "CURRENT_TIMESTAMP"
                        p += 1
                        Return New Ex("TSQL_NOW()", "datetime")
                    Case "@@IDENTITY"
                        p += 1
                        ' last_insert_rowid() gives 0 when the connection has inserted no row,
                        ' whereas SQL Server's @@IDENTITY and SCOPE_IDENTITY give NULL; the
                        ' SCOPE_IDENTITY entry in Functions is also not limited to the current
                        ' scope.
                        Return New Ex("last_insert_rowid()", "decimal(38,0)")
                    Case "@@ROWCOUNT"
                        p += 1
                        ' changes() counts only rows of the last INSERT, UPDATE or DELETE, while
                        ' SQL Server's @@ROWCOUNT also counts rows a SELECT returned.
                        Return New Ex("changes()", "int")
                End Select
                If IsOp("(", 1) AndAlso Not tok.Quoted Then
                    p += 2
                    Return ParseFunction(tok.Text, sc)
                End If
                If Reserved.Contains(tok.Kw) OrElse tok.Text.StartsWith("@@") Then Exit Select
                Return ColumnRef(sc)
        End Select
        Throw Fail()
    End Function

    Private Function NumberLiteral(text As String) As Ex
        Dim l As Long
        If text.IndexOfAny({"e"c, "E"c}) >= 0 Then Return New Ex(text, "float")
        If text.Contains(".") Then
            Dim scale = text.Length - text.IndexOf("."c) - 1
            Dim digits = Math.Max(text.Replace(".", "").TrimStart("0"c).Length, scale)
            Return New Ex(text, $"decimal({Math.Max(digits, 1)},{scale})")
        End If
        If Long.TryParse(text, l) AndAlso l <= Integer.MaxValue Then Return New Ex(text, "int")
        Return New Ex(text, $"decimal({text.TrimStart("0"c).Length},0)")
    End Function

    Private Function ColumnRef(sc As Scope) As Ex
        Dim parts As New List(Of String) From {Ident()}
        While IsOp(".") AndAlso At(1).Kind = TokKind.Ident
            p += 1
            parts.Add(Ident())
        End While
        colRefs += 1
        Dim col = parts(parts.Count - 1)
        Dim qual = If(parts.Count > 1, Fold(parts(parts.Count - 2)), Nothing)
        ' An unknown or ambiguous column raises no error here (the first matching source wins,
        ' type unknown), whereas SQL Server reports error 207 or 209.
        Dim c = sc.Lookup(qual, Fold(col))
        Return New Ex(If(qual Is Nothing, "", Q(qual) & ".") & Q(Fold(col)), c?.Type, col)
    End Function

    Private Function ParseCase(sc As Scope) As Ex
        ExpectKw("CASE")
        Dim sb As New StringBuilder("CASE")
        Dim hasOperand = Not IsKw("WHEN")
        Dim operand As New Ex()
        If hasOperand Then
            operand = ParseExpr(sc)
            sb.Append(" " & operand.Sql)
        End If
        Dim type As String = Nothing
        Dim any = False
        While AcceptKw("WHEN")
            any = True
            Dim w = ParseExpr(sc)
            If hasOperand Then
                Dim o = operand
                Align(o, w)
            End If
            ExpectKw("THEN")
            Dim r = ParseExpr(sc)
            type = Dominant(type, r.Type)
            sb.Append($" WHEN {w.Sql} THEN {r.Sql}")
        End While
        If Not any Then Throw Fail()
        If AcceptKw("ELSE") Then
            Dim r = ParseExpr(sc)
            type = Dominant(type, r.Type)
            sb.Append(" ELSE " & r.Sql)
        End If
        ExpectKw("END")
        Return New Ex(sb.ToString() & " END", type)
    End Function

    ''' <summary>A function call; the name and "(" have been read.</summary>
    Private Function ParseFunction(spelled As String, sc As Scope) As Ex
        Dim name = spelled.ToUpperInvariant()
        Select Case name
            Case "CAST"
                Dim e = ParseExpr(sc)
                ExpectKw("AS")
                Dim length As Integer
                Dim ty = ParseType(length)
                ExpectOp(")")
                Return Convert(e, ty, length, 0)
            Case "CONVERT"
                Dim length As Integer
                Dim ty = ParseType(length)
                ExpectOp(",")
                Dim e = ParseExpr(sc)
                Dim style = 0
                If AcceptOp(",") Then
                    style = CInt(Val(Cur.Text))
                    p += 1
                End If
                ExpectOp(")")
                Return Convert(e, ty, length, style)
            Case "COUNT", "COUNT_BIG", "SUM", "AVG", "MIN", "MAX"
                Dim distinct = If(AcceptKw("DISTINCT"), "DISTINCT ", "")
                AcceptKw("ALL")
                Dim inner = If(name.StartsWith("COUNT") AndAlso AcceptOp("*"), New Ex("*", Nothing), ParseExpr(sc))
                ExpectOp(")")
                Dim ty = If(name = "COUNT", "int", If(name = "COUNT_BIG", "bigint", inner.Type))
                Return New Ex($"{If(name = "COUNT_BIG", "COUNT", name)}({distinct}{inner.Sql})", ty)
            Case "DATEADD", "DATEDIFF", "DATEPART"
                Dim part As String = Nothing
                If Not DateParts.TryGetValue(Cur.Kw, part) Then Throw New SqlError(155, $"'{Cur.Text}' is not a recognized {name.ToLowerInvariant()} option.")
                p += 1
                ExpectOp(",")
                Dim rest = Arguments(sc)
                Need(name, rest, If(name = "DATEPART", 1, 2))
                Return New Ex($"TSQL_{name}('{part}', {String.Join(", ", rest.Select(Function(a) a.Sql))})",
                              If(name = "DATEADD", "datetime", "int"))
        End Select
        Dim args = If(AcceptOp(")"), New List(Of Ex), Arguments(sc))
        Select Case name
            Case "ISNULL"
                Need(name, args, 2)
                Dim fallback = If(IsDate(args(0).Type), AsDate(args(1)), args(1))
                Return New Ex($"IFNULL({args(0).Sql}, {fallback.Sql})", If(args(0).Type, args(1).Type))
            Case "COALESCE"
                Dim ty = args.Aggregate(CStr(Nothing), Function(acc, x) Dominant(acc, x.Type))
                Return New Ex($"COALESCE({String.Join(", ", args.Select(Function(x) If(IsDate(ty), AsDate(x), x).Sql))})", ty)
            Case "IIF"
                Need(name, args, 3)
                Return New Ex($"CASE WHEN {args(0).Sql} THEN {args(1).Sql} ELSE {args(2).Sql} END", Dominant(args(1).Type, args(2).Type))
        End Select
        Dim f As String() = Nothing
        If Not Functions.TryGetValue(name, f) Then Throw New SqlError(195, $"'{spelled}' is not a recognized built-in function name.")
        ' The counts are fixed, so CHARINDEX with a start position or ROUND with its third
        ' argument raises error 174 here, though SQL Server accepts both.
        Need(name, args, CInt(f(1)))
        Return New Ex(String.Format(f(0), args.Select(Function(x) x.Sql).ToArray()), If(f(2) = "", args(0).Type, f(2)))
    End Function

    Private Function Arguments(sc As Scope) As List(Of Ex)
        Dim args As New List(Of Ex)
        Do : args.Add(ParseExpr(sc)) : Loop While AcceptOp(",")
        ExpectOp(")")
        Return args
    End Function

    Private Shared Sub Need(name As String, args As List(Of Ex), count As Integer)
        If args.Count <> count Then Throw New SqlError(174, $"The {name.ToLowerInvariant()} function requires {count} argument(s).")
    End Sub

    ''' <summary>CAST / CONVERT to a type; style is CONVERT's datetime style (0 when none).</summary>
    Private Function Convert(e As Ex, ty As String, length As Integer, style As Integer) As Ex
        Select Case Base(ty)
            Case "nvarchar"
                ' Style is used only when a datetime becomes text; SQL Server also applies it when
                ' text is converted to datetime.
                Dim s = If(IsDate(e.Type), $"TSQL_DATESTR({e.Sql}, {style})", If(IsStr(e.Type), e.Sql, $"CAST({e.Sql} AS TEXT)"))
                Return New Ex($"SUBSTR({s}, 1, {If(length > 0, length, If(length = 0, 30, Integer.MaxValue))})", ty)
            Case "datetime" : Return AsDate(e)
            Case "varbinary" : Return New Ex($"CAST({e.Sql} AS BLOB)", ty)
        End Select
        If IsStr(e.Type) Then e = AsNum(e)
        Select Case Base(ty)
            Case "float", "real" : Return New Ex($"CAST({e.Sql} AS REAL)", ty)
            Case "bit" : Return New Ex($"(CAST({e.Sql} AS REAL) <> 0)", ty)
            Case "decimal"
                Dim prec, scale As Integer
                DecimalParts(ty, prec, scale)
                ' With a scale, the value is rounded as floating point and never checked against
                ' the precision, whereas SQL Server keeps an exact decimal and raises an
                ' arithmetic overflow error.
                Return New Ex(If(scale = 0, $"CAST(ROUND({e.Sql}) AS INTEGER)", $"ROUND({e.Sql}, {scale})"), ty)
        End Select
        Return New Ex($"CAST({e.Sql} AS INTEGER)", ty)
    End Function
End Class

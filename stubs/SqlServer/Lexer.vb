' Stand-in for SQL Server, used to run the program here (no SQL Server can be had on this machine).
' T-SQL tokenizer: identifiers (bare, [bracketed], "quoted"), strings ('…', N'…'), numbers, @parameters,
' operators; comments are dropped.

Friend Enum TokKind
    Ident
    Str
    Num
    Param
    Op
    EOF
End Enum

Friend Class Tok
    Public Kind As TokKind
    Public Text As String       ' identifier or string as written (unquoted), number, operator, @name
    Public Quoted As Boolean    ' [bracketed] or "quoted" identifier: never a keyword

    ''' <summary>Upper-case text of a bare identifier (a possible keyword), else "".</summary>
    Public ReadOnly Property Kw As String
        Get
            Return If(Kind = TokKind.Ident AndAlso Not Quoted, Text.ToUpperInvariant(), "")
        End Get
    End Property
End Class

Friend Module Lexer
    Private ReadOnly TwoCharOps As String() = {"<=", ">=", "<>", "!=", "!<", "!>"}
    Private Const OneCharOps As String = "(),.;=<>+-*/%&|~"

    Private Function IdentStart(c As Char) As Boolean
        Return Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse Char.IsSurrogate(c) OrElse
               Char.GetUnicodeCategory(c) = Globalization.UnicodeCategory.ConnectorPunctuation
    End Function

    Private Function IdentPart(c As Char) As Boolean
        If IdentStart(c) OrElse Char.IsDigit(c) OrElse c = "@"c OrElse c = "$"c Then Return True
        Dim cat = Char.GetUnicodeCategory(c)
        Return cat = Globalization.UnicodeCategory.NonSpacingMark OrElse cat = Globalization.UnicodeCategory.SpacingCombiningMark
    End Function

    Public Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        Dim Add = Sub(kind As TokKind, text As String, quoted As Boolean) r.Add(New Tok With {.Kind = kind, .Text = text, .Quoted = quoted})
        ' Reads a delimited run starting at i (the opening char); a doubled closing char stands for itself.
        Dim Delimited = Function(close As Char) As String
                            Dim sb As New Text.StringBuilder()
                            i += 1
                            Do
                                If i >= n Then Throw New SqlError(105, $"Unclosed quotation mark after the character string '{sb}'.")
                                If sql(i) = close Then
                                    If i + 1 < n AndAlso sql(i + 1) = close Then
                                        sb.Append(close)
                                        i += 2
                                        Continue Do
                                    End If
                                    i += 1
                                    Return sb.ToString()
                                End If
                                sb.Append(sql(i))
                                i += 1
                            Loop
                        End Function
        While i < n
            Dim c = sql(i)
            Dim nx = If(i + 1 < n, sql(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso nx = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso nx = "*"c Then
                Dim depth = 0
                Do
                    If i + 1 >= n Then Throw New SqlError(113, "Missing end comment mark '*/'.")
                    If sql(i) = "/"c AndAlso sql(i + 1) = "*"c Then
                        depth += 1 : i += 2
                    ElseIf sql(i) = "*"c AndAlso sql(i + 1) = "/"c Then
                        depth -= 1 : i += 2
                        If depth = 0 Then Exit Do
                    Else
                        i += 1
                    End If
                Loop
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                If c <> "'"c Then i += 1
                Add(TokKind.Str, Delimited("'"c), False)
            ElseIf c = "["c Then
                Add(TokKind.Ident, Delimited("]"c), True)
            ElseIf c = """"c Then
                ' A double-quoted name is always read as an identifier here, whereas SQL Server
                ' reads it as a string literal when QUOTED_IDENTIFIER is OFF.
                Add(TokKind.Ident, Delimited(""""c), True)
            ElseIf Char.IsDigit(c) AndAlso c < "~"c OrElse (c = "."c AndAlso Char.IsDigit(nx) AndAlso nx < "~"c) Then
                Dim s = i
                While i < n AndAlso ((Char.IsDigit(sql(i)) AndAlso sql(i) < "~"c) OrElse sql(i) = "."c) : i += 1 : End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) Then
                    i += 1
                    If i < n AndAlso (sql(i) = "+"c OrElse sql(i) = "-"c) Then i += 1
                    While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                End If
                Add(TokKind.Num, sql.Substring(s, i - s), False)
            ElseIf c = "@"c OrElse IdentStart(c) Then
                Dim s = i
                i += 1
                While i < n AndAlso IdentPart(sql(i)) : i += 1 : End While
                Dim text = sql.Substring(s, i - s)
                Add(If(c = "@"c AndAlso Not text.StartsWith("@@"), TokKind.Param, TokKind.Ident), text, False)
            ElseIf i + 1 < n AndAlso TwoCharOps.Contains(sql.Substring(i, 2)) Then
                Add(TokKind.Op, sql.Substring(i, 2), False)
                i += 2
            ElseIf OneCharOps.IndexOf(c) >= 0 Then
                Add(TokKind.Op, c.ToString(), False)
                i += 1
            Else
                Throw New SqlError(102, $"Incorrect syntax near '{c}'.")
            End If
        End While
        Add(TokKind.EOF, "", False)
        Return r
    End Function
End Module

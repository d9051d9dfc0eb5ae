' Stand-in for SQL Server, used to run the program here (no SQL Server can be had on this machine).
' SQLite functions that the translated SQL calls where T-SQL behaves differently from SQLite: the collation JCI
' (Japanese_CI_AS: case, width and kana insensitive), LIKE with the same folding and T-SQL's [..] classes,
' datetime conversion (TSQL_DT), text-to-number conversion (TSQL_NUM), GETDATE, DATEADD, DATEDIFF, DATEPART and
' CONVERT styles. A conversion error is kept in Pending and raised by Database once SQLite has returned.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Module SqlFunctions
    <ThreadStatic> Public Pending As SqlError

    Public Sub Register()
        For Each ty In {GetType(JciCollation), GetType(LikeFunction), GetType(DtFunction), GetType(NumFunction),
                        GetType(NowFunction), GetType(DateAddFunction), GetType(DateDiffFunction),
                        GetType(DatePartFunction), GetType(DateStrFunction)}
            SqliteFunction.RegisterFunction(ty)
        Next
    End Sub

    ''' <summary>Throws the conversion error a function met during the last statement, if any.</summary>
    Public Sub Raise()
        Dim e = Pending
        Pending = Nothing
        If e IsNot Nothing Then Throw e
    End Sub

    ''' <summary>Runs a function body over non-NULL arguments; NULL in gives NULL out, errors are kept.</summary>
    Public Function Guard(args As Object(), f As Func(Of Object)) As Object
        If args.Any(Function(a) a Is Nothing OrElse TypeOf a Is DBNull) Then Return Nothing
        Try
            Return f()
        Catch ex As SqlError
            If Pending Is Nothing Then Pending = ex
            Return Nothing
        End Try
    End Function

    Public Function Text(v As Object) As String
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function
End Module

<SqliteFunction(Name:="JCI", FuncType:=FunctionType.Collation)>
Public Class JciCollation
    Inherits SqliteFunction

    Public Overrides Function Compare(a As String, b As String) As Integer
        Return String.CompareOrdinal(Fold(a).TrimEnd(" "c), Fold(b).TrimEnd(" "c))
    End Function
End Class

''' <summary>x LIKE pattern: % _ [abc] [a-z] [^a], compared after folding as JCI does.</summary>
<SqliteFunction(Name:="LIKE", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class LikeFunction
    Inherits SqliteFunction
    Private Shared ReadOnly Cache As New Dictionary(Of String, Regex)

    Public Overrides Function Invoke(args As Object()) As Object
        Return Guard(args, Function() If(PatternRegex(Text(args(0))).IsMatch(Fold(Text(args(1)))), 1L, 0L))
    End Function

    Private Shared Function PatternRegex(pattern As String) As Regex
        SyncLock Cache
            Dim re As Regex = Nothing
            If Cache.TryGetValue(pattern, re) Then Return re
            Dim sb As New StringBuilder("^"), run As New StringBuilder()
            Dim Flush = Sub()
                            sb.Append(Regex.Escape(Fold(run.ToString())))
                            run.Clear()
                        End Sub
            Dim i = 0
            While i < pattern.Length
                Dim c = pattern(i)
                Dim close = If(c = "["c, pattern.IndexOf("]"c, i + 1), -1)
                If c = "%"c OrElse c = "_"c Then
                    Flush()
                    sb.Append(If(c = "%"c, ".*", "."))
                ElseIf close > i + 1 Then
                    Flush()
                    Dim body = pattern.Substring(i + 1, close - i - 1)
                    Dim neg = body.StartsWith("^") AndAlso body.Length > 1
                    If neg Then body = body.Substring(1)
                    ' Ranges inside [...] become regex ranges over code points after folding,
                    ' whereas SQL Server orders a LIKE range by the collation's sort order.
                    sb.Append(If(neg, "[^", "[") & Fold(body).Replace("\", "\\").Replace("[", "\[") & "]")
                    i = close
                Else
                    run.Append(c)
                End If
                i += 1
            End While
            Flush()
            re = New Regex(sb.Append("$").ToString(), RegexOptions.Singleline Or RegexOptions.CultureInvariant)
            Cache(pattern) = re
            Return re
        End SyncLock
    End Function
End Class

<SqliteFunction(Name:="TSQL_DT", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class DtFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        Return Guard(args, Function() DateText(ToDate(args(0))))
    End Function
End Class

<SqliteFunction(Name:="TSQL_NUM", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class NumFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        Return Guard(args, Function() ToNumber(args(0), Nothing))
    End Function
End Class

<SqliteFunction(Name:="TSQL_NOW", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class NowFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        Return DateText(DateTime.Now)
    End Function
End Class

<SqliteFunction(Name:="TSQL_DATEADD", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class DateAddFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        Return Guard(args, Function()
                               Dim n = CInt(Math.Truncate(Convert.ToDouble(ToNumber(args(1), "int"))))
                               Dim d = ToDate(args(2))
                               Select Case Text(args(0))
                                   Case "YEAR" : d = d.AddYears(n)
                                   Case "QUARTER" : d = d.AddMonths(3 * n)
                                   Case "MONTH" : d = d.AddMonths(n)
                                   Case "WEEK" : d = d.AddDays(7 * n)
                                   Case "HOUR" : d = d.AddHours(n)
                                   Case "MINUTE" : d = d.AddMinutes(n)
                                   Case "SECOND" : d = d.AddSeconds(n)
                                   Case "MILLISECOND" : d = d.AddMilliseconds(n)
                                   ' Any part name not listed above adds days here, where SQL
                                   ' Server rejects an unknown datepart with an error.
                                   Case Else : d = d.AddDays(n)
                               End Select
                               Return DateText(d)
                           End Function)
    End Function
End Class

''' <summary>DATEDIFF: the number of part boundaries crossed between two datetimes (weeks start on Sunday).</summary>
<SqliteFunction(Name:="TSQL_DATEDIFF", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class DateDiffFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        Return Guard(args, Function()
                               ' The count is returned as a 64-bit integer here. SQL Server's
                               ' DATEDIFF returns int and raises an overflow error when the
                               ' difference does not fit.
                               Dim a = ToDate(args(1)), b = ToDate(args(2))
                               Dim days = CLng((b.Date - a.Date).TotalDays)
                               Select Case Text(args(0))
                                   Case "YEAR" : Return CLng(b.Year - a.Year)
                                   Case "QUARTER" : Return CLng((b.Year * 4 + (b.Month - 1) \ 3) - (a.Year * 4 + (a.Month - 1) \ 3))
                                   Case "MONTH" : Return CLng((b.Year * 12 + b.Month) - (a.Year * 12 + a.Month))
                                   Case "WEEK" : Return CLng(Math.Floor((days - b.DayOfWeek + a.DayOfWeek) / 7.0))
                                   Case "HOUR" : Return days * 24 + b.Hour - a.Hour
                                   Case "MINUTE" : Return (days * 24 + b.Hour - a.Hour) * 60 + b.Minute - a.Minute
                                   Case "SECOND" : Return ((days * 24 + b.Hour - a.Hour) * 60 + b.Minute - a.Minute) * 60 + b.Second - a.Second
                                   Case "MILLISECOND" : Return CLng((b - a).TotalMilliseconds)
                               End Select
                               Return days
                           End Function)
    End Function
End Class

<SqliteFunction(Name:="TSQL_DATEPART", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class DatePartFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        Return Guard(args, Function()
                               Dim d = ToDate(args(1))
                               Select Case Text(args(0))
                                   Case "YEAR" : Return CLng(d.Year)
                                   Case "QUARTER" : Return CLng((d.Month - 1) \ 3 + 1)
                                   Case "MONTH" : Return CLng(d.Month)
                                   Case "DAYOFYEAR" : Return CLng(d.DayOfYear)
                                   ' WEEK and WEEKDAY here always take Sunday as the first day of
                                   ' the week, while in SQL Server both follow the session's SET
                                   ' DATEFIRST setting.
                                   Case "WEEK" : Return CLng((d.DayOfYear + CInt(New DateTime(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1)
                                   Case "WEEKDAY" : Return CLng(d.DayOfWeek) + 1
                                   Case "HOUR" : Return CLng(d.Hour)
                                   Case "MINUTE" : Return CLng(d.Minute)
                                   Case "SECOND" : Return CLng(d.Second)
                                   Case "MILLISECOND" : Return CLng(d.Millisecond)
                               End Select
                               Return CLng(d.Day)
                           End Function)
    End Function
End Class

<SqliteFunction(Name:="TSQL_DATESTR", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class DateStrFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        Return Guard(args, Function() DateStyle(ToDate(args(0)), CInt(args(1))))
    End Function
End Class

' Stand-in for SQL Server, used to run the program here (no SQL Server can be had on this machine).
' Shared pieces: errors as SQL Server numbers them, name folding (Japanese_CI_AS), T-SQL types, and the value
' conversions SQL Server applies (text <-> number, text <-> datetime). Datetimes are kept in SQLite as text
' 'yyyy/MM/dd HH:mm:ss.fff' (rounded to 1/300 s like datetime), so text comparisons order them correctly.
Imports System.Globalization
Imports System.Text

''' <summary>An error reported to the client as an ERROR token (SqlException on its side).</summary>
Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

''' <summary>A column of a table, view or result: name as spelled, canonical T-SQL type (Nothing = unknown).</summary>
Friend Class ColInfo
    Public ReadOnly Name As String
    Public Type As String
    Public ReadOnly Norm As String
    Public Identity As Boolean

    Public Sub New(name As String, type As String)
        Me.Name = name
        Me.Type = type
        Norm = Fold(name)
    End Sub
End Class

Friend Module Names
    ''' <summary>Folds text the way Japanese_CI_AS compares it: width (NFKC), case and kana insensitive.</summary>
    Public Function Fold(s As String) As String
        Dim a = s.Normalize(NormalizationForm.FormKC).ToUpperInvariant().ToCharArray()
        For i = 0 To a.Length - 1
            If a(i) >= ChrW(&H30A1) AndAlso a(i) <= ChrW(&H30F6) Then a(i) = ChrW(AscW(a(i)) - &H60)
        Next
        Return New String(a)
    End Function

    ''' <summary>Quotes a folded name as an SQLite identifier.</summary>
    Public Function Q(name As String) As String
        Return "`" & name.Replace("`", "``") & "`"
    End Function
End Module

''' <summary>Canonical T-SQL types: int bigint smallint tinyint bit float real decimal(p,s) nvarchar datetime varbinary.</summary>
Friend Module SqlTypes
    Private ReadOnly Precedence As String() =
        {"varbinary", "nvarchar", "bit", "tinyint", "smallint", "int", "bigint", "decimal", "real", "float", "datetime"}

    Public Function Base(t As String) As String
        If t Is Nothing Then Return ""
        Dim i = t.IndexOf("("c)
        Return If(i < 0, t, t.Substring(0, i))
    End Function

    Public Function IsStr(t As String) As Boolean
        Return t = "nvarchar"
    End Function

    Public Function IsDate(t As String) As Boolean
        Return t = "datetime"
    End Function

    Public Function IsNum(t As String) As Boolean
        Return t IsNot Nothing AndAlso Not IsStr(t) AndAlso Not IsDate(t) AndAlso t <> "varbinary"
    End Function

    Public Sub DecimalParts(t As String, ByRef precision As Integer, ByRef scale As Integer)
        Dim a = t.Substring(8).TrimEnd(")"c).Split(","c)
        precision = CInt(a(0))
        scale = CInt(a(1))
    End Sub

    ''' <summary>The type of an expression combining two types (SQL Server data type precedence).</summary>
    Public Function Dominant(a As String, b As String) As String
        If a Is Nothing Then Return b
        If b Is Nothing Then Return a
        If Base(a) = "decimal" AndAlso Base(b) = "decimal" Then
            Dim p1, s1, p2, s2 As Integer
            DecimalParts(a, p1, s1)
            DecimalParts(b, p2, s2)
            Return $"decimal({Math.Max(p1, p2)},{Math.Max(s1, s2)})"
        End If
        Return If(Array.IndexOf(Precedence, Base(b)) > Array.IndexOf(Precedence, Base(a)), b, a)
    End Function

    ''' <summary>Canonical type for a T-SQL type name with its arguments; Nothing when unknown.</summary>
    Public Function FromDecl(name As String, args As IList(Of String)) As String
        Select Case name.ToLowerInvariant()
            Case "int", "integer" : Return "int"
            Case "bigint", "smallint", "tinyint", "bit", "real" : Return name.ToLowerInvariant()
            Case "float" : Return If(args.Count > 0 AndAlso Val(args(0)) <= 24, "real", "float")
            Case "decimal", "numeric", "dec"
                Return $"decimal({If(args.Count > 0, args(0), "18")},{If(args.Count > 1, args(1), "0")})"
            Case "money" : Return "decimal(19,4)"
            Case "smallmoney" : Return "decimal(10,4)"
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "xml", "uniqueidentifier"
                Return "nvarchar"
            Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset", "time" : Return "datetime"
            Case "binary", "varbinary", "image", "timestamp", "rowversion" : Return "varbinary"
        End Select
        Return Nothing
    End Function

    ''' <summary>Declared type of an SQLite column holding a T-SQL type (sets SQLite's affinity).</summary>
    Public Function Affinity(t As String) As String
        Select Case Base(t)
            Case "nvarchar" : Return "TEXT COLLATE JCI"
            Case "datetime" : Return "TEXT"
            Case "varbinary" : Return "BLOB"
            Case "float", "real" : Return "DOUBLE"
            Case "decimal"
                Dim p, s As Integer
                DecimalParts(t, p, s)
                Return If(s = 0, "INTEGER", "DOUBLE")
        End Select
        Return "INTEGER"
    End Function
End Module

''' <summary>Conversions between SQLite's stored values and T-SQL types, as SQL Server performs them.</summary>
Friend Module Values
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Public ReadOnly Day0 As New DateTime(1900, 1, 1)
    ' Year-first forms (the program's 'yyyy/MM/dd'); anything else goes to the invariant culture's parser.
    Private ReadOnly DateFormats As String() =
        {"yyyy/M/d H:m:s.FFFFFFF", "yyyy/M/d H:m:s", "yyyy/M/d H:m", "yyyy/M/d", "yyyyMMdd", "yyyyMMdd H:m:s"}

    ''' <summary>The stored text of a datetime, rounded to 1/300 s as SQL Server's datetime is.</summary>
    Public Function DateText(d As DateTime) As String
        Dim ticks300 = Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)
        Dim r = d.Date.AddMilliseconds(Math.Round(ticks300 * 10 / 3))
        Return r.ToString("yyyy/MM/dd HH:mm:ss.fff", Inv)
    End Function

    ''' <summary>Converts a stored value to a datetime: text in the formats SQL Server accepts ('' = 1900-01-01),
    ''' numbers as days since 1900-01-01.</summary>
    Public Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return DirectCast(v, DateTime)
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return Day0.AddDays(CDbl(v))
        Dim s = CStr(v).Trim(" "c)
        If s = "" Then Return Day0
        Dim d As DateTime
        If DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.NoCurrentDateDefault, d) OrElse
           DateTime.TryParse(s, Inv, DateTimeStyles.NoCurrentDateDefault, d) Then
            Return If(d.Year = 1, Day0.Add(d.TimeOfDay), d)
        End If
        Throw New SqlError(241, "Conversion failed when converting date and/or time from character string.")
    End Function

    ''' <summary>Converts a stored value to a number (Long or Double) as SQL Server converts text: '' = 0.</summary>
    Public Function ToNumber(v As Object, target As String) As Object
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return v
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        Dim s = CStr(v).Trim(" "c)
        Dim l As Long, d As Double
        If s = "" Then Return 0L
        If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, l) Then Return l
        If Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return d
        If target = "bit" AndAlso (s.ToUpperInvariant() = "TRUE" OrElse s.ToUpperInvariant() = "FALSE") Then
            Return If(s.ToUpperInvariant() = "TRUE", 1L, 0L)
        End If
        Throw New SqlError(245, $"Conversion failed when converting the nvarchar value '{s}' to data type {If(target, "int")}.")
    End Function

    ''' <summary>A datetime as text in a CONVERT style (0, 1/101, 2/102, 3/103, 8/108, 11/111, 12/112, 20/120, 21/121, 23, 126).</summary>
    Public Function DateStyle(d As DateTime, style As Integer) As String
        Dim century = style >= 100 OrElse style = 0 OrElse style = 20 OrElse style = 21 OrElse style = 23 OrElse style = 126
        Dim y = If(century, "yyyy", "yy")
        Select Case style Mod 100
            Case 1 : Return d.ToString($"MM/dd/{y}", Inv)
            Case 2 : Return d.ToString($"{y}.MM.dd", Inv)
            Case 3 : Return d.ToString($"dd/MM/{y}", Inv)
            Case 8 : Return d.ToString("HH:mm:ss", Inv)
            Case 11 : Return d.ToString($"{y}/MM/dd", Inv)
            Case 12 : Return d.ToString($"{y}MMdd", Inv)
            Case 20 : Return d.ToString("yyyy-MM-dd HH:mm:ss", Inv)
            Case 21 : Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
            Case 23 : Return d.ToString("yyyy-MM-dd", Inv)
            Case 26 : Return d.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", Inv)
        End Select
        Return d.ToString("MMM ", Inv) & d.Day.ToString().PadLeft(2) & d.ToString(" yyyy ", Inv) &
               d.ToString("%h", Inv).PadLeft(2) & d.ToString(":mmtt", Inv)
    End Function

    ''' <summary>Converts a value read from SQLite to the .NET value of a T-SQL type, as SQL Server would
    ''' (conversion errors and overflows raise the same errors).</summary>
    Public Function ConvertOut(v As Object, t As String) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Select Case Base(t)
            Case "nvarchar"
                If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
                If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(DirectCast(v, Byte()))
                Return Convert.ToString(v, Inv)
            Case "datetime" : Return ToDate(v)
            Case "varbinary" : Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(CStr(v)))
            Case "float" : Return Convert.ToDouble(ToNumber(v, t))
            Case "real" : Return Convert.ToSingle(ToNumber(v, t))
            Case "bit" : Return Convert.ToDouble(ToNumber(v, t)) <> 0
            Case "decimal"
                Dim p, s As Integer
                DecimalParts(t, p, s)
                Try
                    Return Math.Round(Convert.ToDecimal(ToNumber(v, t)), s)
                Catch ex As OverflowException
                    Throw Overflow(t)
                End Try
        End Select
        Dim n = ToNumber(v, t)
        Dim x = If(TypeOf n Is Double, Math.Truncate(CDbl(n)), CDbl(CLng(n)))
        Dim lo, hi As Double
        Select Case t
            Case "int" : lo = Integer.MinValue : hi = Integer.MaxValue
            Case "smallint" : lo = Short.MinValue : hi = Short.MaxValue
            Case "tinyint" : lo = 0 : hi = 255
            Case Else : Return If(TypeOf n Is Long, n, CLng(x))
        End Select
        If x < lo OrElse x > hi Then Throw Overflow(t)
        Select Case t
            Case "int" : Return CInt(x)
            Case "smallint" : Return CShort(x)
        End Select
        Return CByte(x)
    End Function

    Private Function Overflow(t As String) As SqlError
        Return New SqlError(8115, $"Arithmetic overflow error converting expression to data type {t}.")
    End Function

    ''' <summary>The type of a result column the translator could not type, from the values it holds.</summary>
    Public Function TypeOfValues(rows As List(Of Object()), i As Integer) As String
        Dim t As String = Nothing
        For Each r In rows
            Dim v = r(i)
            Dim vt As String = Nothing
            If TypeOf v Is Long Then
                vt = If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, "int", "bigint")
            ElseIf TypeOf v Is Double Then
                vt = "float"
            ElseIf TypeOf v Is String Then
                vt = "nvarchar"
            ElseIf TypeOf v Is Byte() Then
                vt = "varbinary"
            End If
            If vt IsNot Nothing Then t = If(t Is Nothing OrElse t = vt, vt, If(IsNum(t) AndAlso IsNum(vt), Dominant(t, vt), "nvarchar"))
        Next
        Return If(t, "nvarchar")
    End Function
End Module

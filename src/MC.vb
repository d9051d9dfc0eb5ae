Imports System.Data.SqlClient
Imports System.Collections

Namespace MC

    ''' <summary>
    ''' Common string helpers: the connection strings, the Japanese era date and the pieces of
    ''' WHERE conditions that the screens build.
    ''' </summary>
    Public Module Str

        ''' <summary>
        ''' Reads one element of SpJrConfig.xml beside the program ("" when the file or the element
        ''' is missing).
        ''' </summary>
        Private Function ReadConfig(ByVal name As String) As String
            Dim School As String = Application.StartupPath & "\SpJrConfig.xml"
            If Not System.IO.File.Exists(School) Then Return ""
            Dim reader As New System.Xml.XmlTextReader(School)
            reader.XmlResolver = Nothing
            Try
                Do While reader.Read
                    If reader.LocalName = name Then Return reader.ReadString
                Loop
            Finally
                reader.Close()
            End Try
            Return ""
        End Function

        ''' <summary>接続文字列の作成 (current school year's database)</summary>
        Public Function GetServerConnection() As String
            Return ReadConfig("ServerConnection")
        End Function

        ''' <summary>接続文字列の作成 (過年度: the previous school years' database)</summary>
        Public Function GetKanendoConnection() As String
            Return ReadConfig("KanendoConnection")
        End Function

        ''' <summary>
        ''' A date (a Date or a "yyyy/MM/dd" string) as a Japanese era date such as 令和8年12月15日;
        ''' "" for an empty value.
        ''' </summary>
        Public Function GetWareki(ByVal value As Object) As String
            If IsDBNull(value) OrElse IsNothing(value) OrElse Not IsDate(value) Then Return ""
            Dim d As Date = CDate(value)
            Dim eras(,) As Object = {{"令和", #5/1/2019#}, {"平成", #1/8/1989#}, {"昭和", #12/25/1926#}, {"大正", #7/30/1912#}, {"明治", #1/1/1868#}}
            For i As Integer = 0 To eras.GetUpperBound(0)
                If d >= CDate(eras(i, 1)) Then
                    Return eras(i, 0) & (d.Year - CDate(eras(i, 1)).Year + 1) & "年" & d.Month & "月" & d.Day & "日"
                End If
            Next
            Return Format(d, "yyyy年M月d日")
        End Function

        ''' <summary>True for Nothing, DBNull and blank text.</summary>
        Public Function IsNull(ByVal value As Object) As Boolean
            Return IsDBNull(value) OrElse IsNothing(value) OrElse CStr(value).Trim = ""
        End Function

        ''' <summary>
        ''' The condition to put after a column name: with one value, LIKE for a pattern with % or
        ''' _ and = otherwise; with two values a BETWEEN range; with the operator "&gt;" only the
        ''' lower bound (from), with "&lt;" only the upper bound (to). Values are quoted here.
        ''' </summary>
        Public Function ConvWhereCondition(ByVal ValueFrom As String, Optional ByVal ValueTo As String = Nothing, Optional ByVal Ope As String = Nothing) As String
            Select Case Ope
                Case ">"
                    Return " >= '" & ValueFrom & "'"
                Case "<"
                    Return " <= '" & ValueTo & "'"
            End Select
            If Not IsNull(ValueTo) Then
                Return " BETWEEN '" & ValueFrom & "' AND '" & ValueTo & "'"
            End If
            If InStr(ValueFrom, "%") > 0 OrElse InStr(ValueFrom, "_") > 0 Then
                Return " LIKE '" & ValueFrom & "'"
            End If
            Return " = '" & ValueFrom & "'"
        End Function

        ''' <summary>The conditions of the list joined with AND ("" for an empty list).</summary>
        Public Function ConvWhereAddOfAnd(ByVal Conditions As ArrayList) As String
            Return String.Join(" AND ", Conditions.ToArray().Select(Function(c) CStr(c)))
        End Function

    End Module

    ''' <summary>Settings of the check digit on scanned numbers (Ｔ＿基本情報.CD有無).</summary>
    Public Module Ctr

        ''' <summary>
        ''' Reads CD有無 from the first row of Ｔ＿基本情報. With no row, the read of the column throws and the
        ''' function returns -1.
        ''' </summary>
        Private Function GetCD() As Integer

            Dim Cn As New SqlClient.SqlConnection
            Dim Com As New SqlClient.SqlCommand
            Dim DR As SqlClient.SqlDataReader
            Dim SQL As String

            SQL = "SELECT CD有無 "
            SQL = SQL & "FROM Ｔ＿基本情報"

            Try
                Cn.ConnectionString = Str.GetServerConnection()
                Com.Connection = Cn
                Com.CommandText = SQL
                Cn.Open()
                DR = Com.ExecuteReader
                DR.Read()

                Return CInt(DR("CD有無"))

            Catch ex As Exception
                Return -1
            Finally
                If DR IsNot Nothing Then
                    DR.Close()
                End If
                If Cn IsNot Nothing Then
                    Cn.Close()
                End If
            End Try

        End Function

        ''' <summary>CD有無 = 1: the number carries a check digit; only its first 10 characters count.</summary>
        Public Function GetCD_FLG() As Boolean
            Return GetCD() = 1
        End Function

        ''' <summary>CD有無 = 2: the check digit is the last character of the number and is cut off.</summary>
        Public Function GetCute_CD_FLG() As Boolean
            Return GetCD() = 2
        End Function

    End Module

End Namespace

' Looks up primary numbers from alternate numbers and counts alternate numbers in the book and
' student tables, all through one connection and one command held in fields. Conn must run first,
' since it creates both objects that every other method reuses. Each query method sets the command
' text, opens the connection, reads at most one row and closes the reader and connection again in
' Finally. Errors go to a message box instead of being raised to the caller.
Option Strict Off
Option Explicit On 

Public Class ClsSerchCute
    '主キーデータを取得する

    Dim m_Connection As String
    '複数のレコードカウントを防ぐため
    Dim Cn As SqlClient.SqlConnection = Nothing
    Dim SQL As SqlClient.SqlCommand = Nothing
    Dim dr As SqlClient.SqlDataReader
    Dim m_Strubg As String

    ''' <summary>
    ''' Calling this again replaces both the connection and the command, so a new connection string
    ''' takes effect on the next query.
    ''' </summary>
    Sub Conn(ByVal Instr As String)
        m_Connection = Instr
        Cn = New SqlClient.SqlConnection
        SQL = New SqlClient.SqlCommand
        Cn.ConnectionString = m_Connection
        SQL.Connection = Cn
    End Sub

    '登録番号を取得する
    Function SerchBookNo(ByVal INStrNo As String) As String
        Dim strSQL As String
        strSQL = "SELECT 登録番号 "
        strSQL = strSQL & "FROM T＿図書 "
        strSQL = strSQL & "WHERE その他登録番号1=@No"

        '登録番号を求める

        Try
            SQL.CommandText = strSQL
            ' The command is shared, so without Clear a second lookup would add a second @No to
            ' the parameters left by the first.
            SQL.Parameters.Clear()
            ' A Nothing argument is sent as an empty string rather than as DBNull.
            SQL.Parameters.AddWithValue("@No", If(INStrNo Is Nothing, "", INStrNo))

            Cn.Open()
            dr = SQL.ExecuteReader
            ' With no matching row the result is the empty string, not Nothing, so callers can
            ' test for "" in both lookups.
            If dr.HasRows = False Then
                If Not dr Is Nothing Then dr.Close()
                If Not Cn Is Nothing Then Cn.Close()
                SerchBookNo = ""
                Exit Function
            End If
            ' Only the first matching row is read, so if several rows share the same alternate
            ' number the others are ignored.
            dr.Read()
            SerchBookNo = dr("登録番号")

        Catch Ex As Exception
            ' The result was never assigned on this path, so the caller receives Nothing after the
            ' message box.
            MsgBox(Ex.Message)
            If Not dr Is Nothing Then dr.Close()
            If Not Cn Is Nothing Then Cn.Close()
            Exit Function
        Finally
            If Not dr Is Nothing Then dr.Close()
            If Not Cn Is Nothing Then Cn.Close()
        End Try
    End Function
    '生徒番号を取得する
    Function SerchGuestNo(ByVal INStrNo As String) As String
        Dim strSQL As String
        ' The reader is local here, while SerchBookNo stores its reader in the shared dr field.
        Dim MyDr As SqlClient.SqlDataReader
        strSQL = "SELECT 生徒番号 "
        strSQL = strSQL & "FROM T＿生徒 "
        strSQL = strSQL & "WHERE その他生徒番号1=@No"

        Try
            SQL.CommandText = strSQL
            SQL.Parameters.Clear()
            SQL.Parameters.AddWithValue("@No", If(INStrNo Is Nothing, "", INStrNo))

            Cn.Open()
            MyDr = SQL.ExecuteReader
            If MyDr.HasRows = False Then
                If Not MyDr Is Nothing Then MyDr.Close()
                If Not Cn Is Nothing Then Cn.Close()
                SerchGuestNo = ""
                Exit Function
            End If
            MyDr.Read()
            SerchGuestNo = MyDr("生徒番号")

        Catch Ex As Exception
            MsgBox(Ex.Message)
            If Not MyDr Is Nothing Then MyDr.Close()
            If Not Cn Is Nothing Then Cn.Close()
            Exit Function
        Finally
            If Not MyDr Is Nothing Then MyDr.Close()
            If Not Cn Is Nothing Then Cn.Close()
        End Try
    End Function

    Public Function GetRecCount_OthersBooksNo() As Long
        Dim strSQL As String
        ' COUNT on a column skips NULLs, so 10 books with 3 missing alternate numbers give 7.
        strSQL = "SELECT COUNT(その他登録番号1) AS レコードカウント "
        strSQL = strSQL & "FROM T＿図書"
        Try
            '接続文字列プロパティの作成
            Cn.ConnectionString = m_Connection
            Cn.Open()
            'SQLコマンドのプロパティ操作
            SQL.Connection = Cn
            ' Parameters left on the shared command by an earlier lookup are not cleared before
            ' this query runs.
            SQL.CommandText = strSQL
            'SELECT文の実行
            dr = SQL.ExecuteReader
            If dr.HasRows = False Then
                ' 該当データなしの場合の処理を記述します
                If Not dr Is Nothing Then dr.Close()
                If Not Cn Is Nothing Then Cn.Close()
                Return CType("", Long)
            End If

            'SELECT文で取得されたレコードから必要なレコードの取得
            dr.Read()
            ' Option Strict is Off, so CType converts the count value to Long at run time.
            GetRecCount_OthersBooksNo = CType(dr("レコードカウント"), Long)
        Catch Ex As Exception
            MsgBox(Ex.Message)
            If Not dr Is Nothing Then dr.Close()
            If Not Cn Is Nothing Then Cn.Close()
            ' On error the message is shown and the function returns 0.
            Exit Function
        Finally
            'オブジェクトの解放(データリーダーを閉じる等)
            If Not dr Is Nothing Then dr.Close()
            If Not Cn Is Nothing Then Cn.Close()
        End Try
    End Function
    Public Function GetRecCount_OthersGestsNo() As Long
        Dim strSQL As String
        ' This counts only students whose alternate number is not NULL, the same way as the book
        ' count.
        strSQL = "SELECT COUNT(その他生徒番号1) AS レコードカウント "
        strSQL = strSQL & "FROM T＿生徒"
        Try
            '接続文字列プロパティの作成
            Cn.ConnectionString = m_Connection
            Cn.Open()
            'SQLコマンドのプロパティ操作
            SQL.Connection = Cn
            SQL.CommandText = strSQL
            'SELECT文の実行
            dr = SQL.ExecuteReader

            'SELECT文で取得されたレコードから必要なレコードの取得
            dr.Read()
            GetRecCount_OthersGestsNo = CType(dr("レコードカウント"), Long)
        Catch Ex As Exception
            MsgBox(Ex.Message)
            If Not dr Is Nothing Then dr.Close()
            If Not Cn Is Nothing Then Cn.Close()
            ' Any failure is shown, then reported as a count of 0.
            GetRecCount_OthersGestsNo = 0
            Exit Function
        Finally
            'オブジェクトの解放(データリーダーを閉じる等)
            If Not dr Is Nothing Then dr.Close()
            If Not Cn Is Nothing Then Cn.Close()
        End Try
    End Function

End Class

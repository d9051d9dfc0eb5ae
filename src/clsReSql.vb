Imports System.Data.SqlClient

'*************************************************************************************
' クラス名 ： clsReSql
' 機能説明 ： 貸出返却画面（frm_21_Rental）から呼ばれる SQL 処理
' 備考     ： 接続は呼び出しごとに開いて閉じる。opCnn 引数は呼び出し元との互換のために受けるだけで、
'             常に strConnection で新しく接続する。エラーは SPJr_ERR.txt に追記する。
'*************************************************************************************
Public Class clsReSql

    '*************************************************************************************
    ' 関数名 ： Bai
    ' 機能説明 ： 媒体種別（Ｔ＿媒体種別マスタ）の一覧を取得する
    ' 引数 ： strMedium 媒体種別名 / ikMedium1 職員の貸出期間 / sMedium1 職員の貸出冊数
    '         ikMedium2 生徒の貸出期間 / isMedium2 生徒の貸出冊数 / iMediumCount 配列の上限
    ' 備考 ： 媒体別の期間・冊数を持つ列はマスタに無いので 0（媒体別の指定なし）にする。
    '         0 件のときは空の配列と上限 -1 を返す。
    '*************************************************************************************
    Public Sub Bai(ByRef strMedium() As String, ByRef ikMedium1() As Integer, ByRef sMedium1() As Integer, ByRef ikMedium2() As Integer, ByRef isMedium2() As Integer, ByRef iMediumCount As Integer)
        Dim Cn As New SqlConnection
        Dim SQL As New SqlCommand
        Dim DR As SqlDataReader = Nothing
        Dim lstMedium As New List(Of String)

        Try
            Cn.ConnectionString = MC.Str.GetServerConnection()
            SQL.Connection = Cn
            ' Blank and NULL names are excluded in SQL, so CStr below never meets DBNull, and
            ' ORDER BY ID gives the arrays the master's ID order.
            SQL.CommandText = "SELECT 媒体種別 FROM Ｔ＿媒体種別マスタ WHERE 媒体種別<>'' AND 媒体種別 IS NOT NULL ORDER BY ID"
            Cn.Open()
            DR = SQL.ExecuteReader
            Do While DR.Read
                lstMedium.Add(CStr(DR("媒体種別")))
            Loop
        Catch ex As Exception
            WriteErr(ex, "Bai")
        Finally
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Rows are gathered into a list and the five arrays are sized only after the Finally
        ' block. On an error the caller still gets arrays that match whatever rows were read. With
        ' 3 names, iMediumCount is 2 and each ReDim(2) makes elements 0 to 2, parallel to
        ' strMedium. Because ReDim is used without Preserve, every element starts at 0.
        iMediumCount = lstMedium.Count - 1
        strMedium = lstMedium.ToArray
        ReDim ikMedium1(iMediumCount)
        ReDim sMedium1(iMediumCount)
        ReDim ikMedium2(iMediumCount)
        ReDim isMedium2(iMediumCount)
    End Sub

    '本日の貸出冊数（貸出年月日が今日の件数）
    Public Function getRentalDataCount_Today(ByVal strConnection As String, Optional ByVal opCnn As SqlConnection = Nothing) As Integer
        Dim objCount As Object
        ' COUNT(*) always yields one row, so Nothing from GetValue comes only from a failed query,
        ' which is logged and reported as 0.
        objCount = GetValue(strConnection, "SELECT COUNT(*) AS 本日貸出冊数 FROM Ｔ＿貸出 WHERE 貸出年月日=@Today", "getRentalDataCount_Today", _
                            New SqlParameter("@Today", Format(Now, "yyyy/MM/dd")))
        If objCount Is Nothing Then Return 0
        Return CInt(objCount)
    End Function

    '本（ID）を、指定の利用者以外が予約している件数
    Public Function getYayakuDataCount2(ByVal IN_ID As Integer, ByVal IN_GuestCode As String, ByVal strConnection As String, Optional ByVal opCnn As SqlConnection = Nothing) As Long
        Dim objCount As Object
        ' Reservations held by the given user are excluded, so any result above 0 means another
        ' user has reserved the book.
        objCount = GetValue(strConnection, "SELECT COUNT(*) FROM Ｔ＿予約 WHERE ID=@ID AND 生徒番号<>@GuestCode", "getYayakuDataCount2", _
                            New SqlParameter("@ID", IN_ID), New SqlParameter("@GuestCode", IN_GuestCode))
        If objCount Is Nothing Then Return 0
        Return CLng(objCount)
    End Function

    '貸出中の本の返却予定日を延長する
    Public Sub Set_Extension(ByVal IN_StudentNo As Double, ByVal IN_BookNo As Double, ByVal IN_RentalDate As Date, ByVal IN_ReturnDate As Date, ByVal strConnection As String)
        Dim strSQL As String
        ' Only a row still on loan with the exact student, book and loan date is changed. If none
        ' matches, nothing is updated and no error is raised.
        strSQL = "UPDATE Ｔ＿貸出 SET 返却予定日=@Yotei "
        strSQL = strSQL & "WHERE 生徒番号=@SeitoNo AND 登録番号=@BookNo AND 貸出年月日=@Kasidasi AND 貸出中フラグ=1"
        Execute(strConnection, strSQL, "Set_Extension", _
                New SqlParameter("@Yotei", Format(IN_ReturnDate, "yyyy/MM/dd")), _
                New SqlParameter("@SeitoNo", IN_StudentNo), _
                New SqlParameter("@BookNo", IN_BookNo), _
                New SqlParameter("@Kasidasi", Format(IN_RentalDate, "yyyy/MM/dd")))
    End Sub

    '*************************************************************************************
    ' 関数名 ： GetRentalFlagCountBai
    ' 機能説明 ： 媒体のある本の貸出中冊数を数える SQL（列 貸出中フラグのカウント）を strSQL に返す
    ' 備考 ： @GuestType, @GuestCode は呼び出し元が設定する。呼び出し元はこの二つしか設定しないため、
    '         媒体名は条件にできず、媒体種別の入った本すべてを数える。
    '*************************************************************************************
    Public Sub GetRentalFlagCountBai(ByRef strSQL As String, ByVal IN_GuestType As String, ByVal IN_GuestCode As String, ByVal IN_Medium As String)
        strSQL = "SELECT Count(Ｔ＿貸出.貸出中フラグ) AS 貸出中フラグのカウント "
        strSQL &= "FROM (Ｔ＿利用者 INNER JOIN Ｔ＿貸出 ON Ｔ＿利用者.利用者番号 = Ｔ＿貸出.生徒番号) INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号 "
        strSQL &= "WHERE Ｔ＿利用者.利用者区分=@GuestType AND Ｔ＿貸出.生徒番号=@GuestCode AND Ｔ＿貸出.貸出中フラグ=1 "
        ' The <> '' test also leaves out rows whose 媒体種別 is NULL, because a comparison with NULL
        ' is never true.
        strSQL &= "AND Ｔ＿図書.媒体種別<>'' "
    End Sub

    '利用者の貸出中冊数を数える SQL（列 貸出中フラグのカウント）を strSQL に返す
    Public Sub GetRentalflagCount(ByRef strSQL As String, ByVal IN_GuestType As String, ByVal IN_GuestCode As String)
        ' The text is only built here; the caller must add @GuestType and @GuestCode to its
        ' command before running it.
        strSQL = "SELECT Count(Ｔ＿貸出.貸出中フラグ) AS 貸出中フラグのカウント "
        strSQL &= "FROM Ｔ＿利用者 INNER JOIN Ｔ＿貸出 ON Ｔ＿利用者.利用者番号 = Ｔ＿貸出.生徒番号 "
        strSQL &= "WHERE Ｔ＿利用者.利用者区分=@GuestType AND Ｔ＿貸出.生徒番号=@GuestCode AND Ｔ＿貸出.貸出中フラグ=1 "
    End Sub

    '*************************************************************************************
    ' 関数名 ： PeriodError
    ' 機能説明 ： 貸出中の本が返却予定日を過ぎているか
    ' 返り値 ： 過ぎていなければ False、過ぎていれば超過日数（Integer）
    '*************************************************************************************
    Public Function PeriodError(ByVal IN_BookNo As Double, ByVal strConnection As String) As Object
        Dim objYotei As Object
        ' If more than one loan row for the book is flagged 1, only the first row the reader
        ' returns is checked.
        objYotei = GetValue(strConnection, "SELECT 返却予定日 FROM Ｔ＿貸出 WHERE 登録番号=@BookNo AND 貸出中フラグ=1", "PeriodError", _
                            New SqlParameter("@BookNo", IN_BookNo))
        If objYotei Is Nothing OrElse IsDBNull(objYotei) Then Return False
        ' A due date of today is not overdue, and the count starts the day after. A due date three
        ' days before today gives 3. Callers must test for False before treating the result as a
        ' number.
        If CDate(objYotei).Date >= Today Then Return False
        Return CInt(DateDiff(DateInterval.Day, CDate(objYotei).Date, Today))
    End Function

    '貸出中の本の返却予定日（yyyy/MM/dd、無ければ ""）
    Public Function Return_D(ByVal IN_BookNo As Double) As String
        Dim objYotei As Object
        ' This runs the same query as PeriodError but always uses the connection from
        ' MC.Str.GetServerConnection instead of one passed in.
        objYotei = GetValue(MC.Str.GetServerConnection(), "SELECT 返却予定日 FROM Ｔ＿貸出 WHERE 登録番号=@BookNo AND 貸出中フラグ=1", "Return_D", _
                            New SqlParameter("@BookNo", IN_BookNo))
        If objYotei Is Nothing OrElse IsDBNull(objYotei) Then Return ""
        Return Format(CDate(objYotei), "yyyy/MM/dd")
    End Function

    '利用者区分（1:生徒 2:職員、0 は 1 として返す。該当なしは 0）
    Public Function Get_Styudent(ByVal IN_GuestCode As String, ByVal strConnection As String) As Integer
        Dim objKubun As Object
        objKubun = GetValue(strConnection, "SELECT 利用者区分 FROM Ｔ＿利用者 WHERE 利用者番号=@GuestCode", "Get_Styudent", _
                            New SqlParameter("@GuestCode", IN_GuestCode))
        If objKubun Is Nothing OrElse IsDBNull(objKubun) Then Return 0
        ' Because a stored 0 is mapped to 1, a result of 0 can only mean no user row or a failed
        ' query.
        If CInt(objKubun) = 0 Then Return 1
        Return CInt(objKubun)
    End Function

    '除籍された本か
    Public Function Joseki(ByVal IN_BookNo As String, ByVal strConnection As String, Optional ByVal opCnn As SqlConnection = Nothing) As Boolean
        Dim objFlag As Object
        objFlag = GetValue(strConnection, "SELECT 除籍フラグ FROM Ｔ＿図書 WHERE 登録番号=@BookNo", "Joseki", _
                           New SqlParameter("@BookNo", IN_BookNo))
        If objFlag Is Nothing OrElse IsDBNull(objFlag) Then Return False
        ' CBool is True for any non-zero flag. A missing book or a query error reads as not 除籍.
        Return CBool(objFlag)
    End Function

    '不明図書か
    Public Function Fumei(ByVal IN_BookNo As String, ByVal strConnection As String, Optional ByVal opCnn As SqlConnection = Nothing) As Boolean
        Dim objFlag As Object
        objFlag = GetValue(strConnection, "SELECT 不明図書フラグ FROM Ｔ＿図書 WHERE 登録番号=@BookNo", "Fumei", _
                           New SqlParameter("@BookNo", IN_BookNo))
        If objFlag Is Nothing OrElse IsDBNull(objFlag) Then Return False
        ' This follows the Joseki rule: a non-zero flag is True, and no row or an error is False.
        Return CBool(objFlag)
    End Function

    '貸出中（貸出中フラグ=1）の行がある本か
    Public Function SerachRental(ByVal IN_BookNo As String, ByVal strConnection As String, Optional ByVal opCnn As SqlConnection = Nothing) As Boolean
        Dim objCount As Object
        objCount = GetValue(strConnection, "SELECT COUNT(*) FROM Ｔ＿貸出 WHERE 登録番号=@BookNo AND 貸出中フラグ=1", "SerachRental", _
                            New SqlParameter("@BookNo", IN_BookNo))
        If objCount Is Nothing Then Return False
        ' A query error gives Nothing and is reported as not on loan.
        Return CInt(objCount) > 0
    End Function

    '過年度のデータベースで貸出中の本か（接続先が無ければ False）
    Public Function SerachRental_K(ByVal IN_BookNo As String, ByVal strConnection As String) As Boolean
        ' GetKanendoConnection returns "" when SpJrConfig.xml or its KanendoConnection element is
        ' missing. In that case no query is tried.
        If strConnection = "" Then Return False
        Return SerachRental(IN_BookNo, strConnection, Nothing)
    End Function

    '貸出中の本を今日の日付で返却する（自動返却）
    Public Sub DataSetAutomaticReturn(ByVal IN_BookNo As String, ByVal strConnection As String)
        ' Every row of the book still flagged 1 is closed in one statement. Errors are only
        ' logged, so the caller cannot tell whether the return was recorded.
        Execute(strConnection, "UPDATE Ｔ＿貸出 SET 貸出中フラグ=0, 返却年月日=@Today WHERE 登録番号=@BookNo AND 貸出中フラグ=1", "DataSetAutomaticReturn", _
                New SqlParameter("@Today", Format(Now, "yyyy/MM/dd")), New SqlParameter("@BookNo", IN_BookNo))
    End Sub

    '1 行目 1 列目の値（行が無いときやエラーのときは Nothing）
    Private Function GetValue(ByVal strConnection As String, ByVal strSQL As String, ByVal strName As String, ByVal ParamArray prm() As SqlParameter) As Object
        ' Each call opens its own connection. Finally closes the reader and the connection even
        ' after the Return inside Try, so nothing stays open between calls.
        Dim Cn As New SqlConnection
        Dim SQL As New SqlCommand
        Dim DR As SqlDataReader = Nothing

        Try
            Cn.ConnectionString = strConnection
            SQL.Connection = Cn
            SQL.CommandText = strSQL
            SQL.Parameters.AddRange(prm)
            Cn.Open()
            DR = SQL.ExecuteReader
            If DR.Read Then
                ' Only column 0 of the first row is read, and it is taken before Finally closes
                ' the reader. DBNull is passed back unchanged for the caller to test.
                Return DR(0)
            End If
            Return Nothing
        Catch ex As Exception
            WriteErr(ex, strName)
            Return Nothing
        Finally
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Function

    '更新系 SQL の実行
    Private Sub Execute(ByVal strConnection As String, ByVal strSQL As String, ByVal strName As String, ByVal ParamArray prm() As SqlParameter)
        ' The row count from ExecuteNonQuery is discarded and failures are only logged. Callers
        ' get no sign of whether any row matched.
        Dim Cn As New SqlConnection
        Dim SQL As New SqlCommand

        Try
            Cn.ConnectionString = strConnection
            SQL.Connection = Cn
            SQL.CommandText = strSQL
            SQL.Parameters.AddRange(prm)
            Cn.Open()
            SQL.ExecuteNonQuery()
        Catch ex As Exception
            WriteErr(ex, strName)
        Finally
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Sub

    'エラーファイル作成
    Private Sub WriteErr(ByVal ex As Exception, ByVal strName As String)
        ' The True argument appends to SPJr_ERR.txt beside the program, in the system default
        ' encoding. Each entry is two line breaks, the time, the exception text and clsReSql with
        ' the failing method's name.
        Dim sw As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
        sw.Write(vbCrLf & vbCrLf & Now & ":" & ex.ToString & " :clsReSql." & strName)
        sw.Close()
    End Sub

End Class

' Shows and lists loans made to a whole class, which the lending table records under student
' number 0 rather than a single student. Update1 puts the form into that mode, locks the borrower
' box, then calls Class_Count, CreateRental_Class and Class_Count again for the chosen department,
' year and class. Class_Count and the three CreateRental_Class_WK routines each build SQL text
' against the lending table and limit it to the current school year, April 1 to March 31. They all
' run on the form-wide Cn connection and SQL command, and each closes Cn and clears the command's
' parameters in Finally, so the next call starts from a clean state. The WK routines fill
' m_tblRental_WK1, WK2 and WK3 with rows marked ×/1, △/2 and ○/5, all with one shared column
' layout.
Imports System.Data.SqlClient

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

#Region "フィールド"
    ''*37
    '*42
    '*32

    '*32
    '*************************************************
    '* 　　機能：貸出中（抑止）モード用
    '* 　引数　：
    '* 　戻り値：
    '* 　機能説明：貸出中（抑止）モード用の設定
    '* 　備考　：抑止されている場合は、解除しても全てのユーザに反映されていない
    '*************************************************
#End Region

#Region "フィールド_ポップアップ選択に使用"
    '*32
#End Region

    ''' <summary>
    ''' Switches the form to class lending for the given department, year and class. SelectGakunen
    ''' arrives as an Integer and becomes text through its label, so the later calls receive it as a
    ''' string such as "2".
    ''' </summary>
    Private Function Update1(ByVal SelectGakka As String, ByVal SelectGakunen As Integer, ByVal SelectClass As String)

        ' Class lending is shown as guest code 0 with a fixed name, and the code box is locked
        ' below so it cannot be edited.
        ' The class's books go to the book box. The focus moves there before the box gets the "0"
        ' and is disabled: Mono keeps the focus in a disabled box, and leaving a box holding "0"
        ' later would blank it (txt_GuestCode_Validating).
        txt_BooksCode.Focus()
        txt_GuestCode.Text = "0"

        txt_Simei.Text = "*クラス貸出*"

        ' Department and class are shown exactly as passed; an empty department stays empty and is
        ' then dropped from the count filter.
        lbl_Gakka.Text = SelectGakka
        lbl_Gakunen.Text = SelectGakunen
        lbl_Class.Text = SelectClass

        ' These stored copies are what the count and list calls below receive, so they always
        ' match the labels, the year included as label text.
        m_strBeforeGakka = lbl_Gakka.Text
        m_strBeforeGakunen = lbl_Gakunen.Text
        m_strBeforeClass = lbl_Class.Text

        txt_GuestCode.ReadOnly = True '入力できないようにする
        txt_GuestCode.Enabled = False '外見をテキストボックスではなくラベルのようにする
        txt_GuestCode.TabStop = False 'Tabキーでの移動を不可能にする

        btn_Search.Enabled = False '生徒検索ボタンを無効化

        '貸出件数の表示
        Class_Count(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)
        '貸出一覧実表示
        CreateRental_Class(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)
        ' The count is taken again after the list is built, so the number left on screen comes
        ' from this second call and overwrites the first.
        Class_Count(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)
        'gridのセルの色変更
        Color_Chenge()

        '*37
        '抑止状態のモードを解除
        Cls = 0

    End Function
    '*************************************************
    '* 　　機能：指定されたクラスに所属している生徒の全貸出数を得る（all_Search_Class_Count）
    '* 　引数　：[IN]　クラス
    '*　戻り値： 
    '* 　機能説明：
    '* 　備考　：
    '*************************************************
    Private Sub Class_Count(ByVal IN_Gakka As String, ByVal IN_Gakunen As String, ByVal IN_Class As String)
        Dim SQLstr As String
        Dim start As String
        Dim last As String
        Dim Reader As SqlDataReader

        ' Counts class loans (student number 0). Each non-empty department, year or class argument
        ' adds an equality filter with its own parameter, so an empty argument widens the count to
        ' every value of that column.
        SQLstr = "SELECT Count(Ｔ＿貸出.登録番号) AS 登録番号のカウント "
        SQLstr = SQLstr & "FROM Ｔ＿貸出 "
        SQLstr = SQLstr & "WHERE Ｔ＿貸出.生徒番号=0 "
        ' SQL is a shared command and may still hold parameters from an earlier query, so they are
        ' cleared before the optional ones are added.
        SQL.Parameters.Clear()
        If IN_Gakka <> "" Then
            SQLstr = SQLstr & "AND Ｔ＿貸出.学科=@Gakka "
            SQL.Parameters.Add(New SqlParameter("@Gakka", IN_Gakka))
        End If
        If IN_Gakunen <> "" Then
            SQLstr = SQLstr & "AND Ｔ＿貸出.学年=@Gakunen "
            SQL.Parameters.Add(New SqlParameter("@Gakunen", IN_Gakunen))
        End If
        If IN_Class <> "" Then
            ' This clause ends without a space, but the date clause appended below begins with "
            ' AND (", so the SQL text still separates.
            SQLstr = SQLstr & "AND Ｔ＿貸出.クラス=@Class"
            SQL.Parameters.Add(New SqlParameter("@Class", IN_Class))
        End If


        Dim StrDate_Sub As String = ""
        ' The school year runs April 1 to March 31: in February 2024 the range is 2023/04/01 to
        ' 2024/03/31, and in May 2024 it is 2024/04/01 to 2025/03/31.
        Select Case Month(Now)
            Case 1, 2, 3
                start = "'" & Year(DateAdd(DateInterval.Year, -1, Now)) & "/04/01'"
                last = "'" & Year(Now) & "/03/31'"
            Case 4, 5, 6, 7, 8, 9, 10, 11, 12
                start = "'" & Year(Now) & "/04/01'"
                last = "'" & (Year(Now) + 1) & "/03/31'"
        End Select
        ' start and last already carry their own quotes, so this line produces doubled quotes such
        ' as ''2024/04/01''; the Replace below collapses each pair into one quote.
        StrDate_Sub = " Ｔ＿貸出.貸出年月日 between '" & start & "' and '" & last & "' "

        ' StrDate_Sub was just assigned a non-empty string, so this test always passes and the
        ' Replace always runs.
        If StrDate_Sub <> "" Then
            StrDate_Sub = Replace(StrDate_Sub, "''", "'")
        End If
        SQLstr = SQLstr & " AND (" & StrDate_Sub & ") " & vbCrLf

        Try
            ' Cn.Open is called without checking the state, so the shared connection has to be
            ' closed on entry; every routine in this file closes it in its Finally block.
            Cn.ConnectionString = m_Connection    '接続文字列
            SQL.Connection = Cn
            SQL.CommandText = SQLstr
            Cn.Open()
            Reader = SQL.ExecuteReader

            ' COUNT without GROUP BY returns one row even when nothing matches, so the value
            ' normally comes from the read below and this branch only presets 0.
            If Not Reader.HasRows Then
                txt_KojinKasidasi.Text = 0
            End If

            Reader.Read()

            ' A NULL count is shown as 0; otherwise the database count is written straight into
            ' txt_KojinKasidasi.
            If DBNull.Value Is Reader.Item("登録番号のカウント") Then
                txt_KojinKasidasi.Text = 0
            Else
                txt_KojinKasidasi.Text = Reader.Item("登録番号のカウント")
            End If

        Catch ex As Exception
            '例外発生時に実施する処理
            txt_KojinKasidasi.Text = ""
            ' On any failure the box is blanked rather than left with an old number, and the
            ' exception is appended to SPJr_ERR.txt in the startup folder with a timestamp and the
            ' routine name.
            Dim errStr As String
            errStr = vbCrLf & vbCrLf & Now & ":" & ex.ToString & " :Class_Count"
            Dim sw As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(errStr)
            sw.Close()
            ' Exit Sub still runs the Finally block, which repeats these closes under the same
            ' guards and then clears the parameters.
            If Not Reader Is Nothing Then
                Reader.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            Exit Sub
        Finally
            If Not Reader Is Nothing Then
                Reader.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            ' Clearing here leaves the shared command without parameters for whichever query runs
            ' next.
            SQL.Parameters.Clear()
        End Try
        '生徒番号０の貸出件数を表示
    End Sub


#Region "Function_ポップアップ選択に使用"
    '*************************************************
    '* 　　機能：指定されたクラスに所属している生徒の
    '*　戻り値： 
    '* 　機能説明：
    '* 　備考　：
    '*************************************************
    Public Function CreateRental_Class_WK1(ByVal IN_Gakka As String, ByVal IN_Gakunen As String, ByVal IN_Class As String) As Boolean
        ' Fills m_tblRental_WK1 with class loans marked × and status 1. Returns True once every
        ' row has been read, or False after logging a failure; rows already added before an error
        ' stay in the table.
        Dim SQLstr As String
        Dim Reader As SqlDataReader
        Dim start As String
        Dim last As String
        'データテーブルのレコードは全て削除
        m_tblRental_WK1.Rows.Clear()
        'データテーブルのカラムを設定する
        If m_tblRental_WK1.Columns.Count = 0 Then
            'データテーブルは初期化
            m_tblRental_WK1.Clear()
            '列はすべて削除
            m_tblRental_WK1.Columns.Clear()
            '列の追加
            m_tblRental_WK1.Columns.Add(New DataColumn("書名", GetType(String)))
            ' Together with 書名 above, these columns are created only on the first call, when the
            ' table has none; later calls keep them and drop only the rows. Their order must match
            ' the object array added for each row below.
            m_tblRental_WK1.Columns.Add(New DataColumn("登録番号", GetType(Double)))
            m_tblRental_WK1.Columns.Add(New DataColumn("貸出年月日", GetType(String)))   '*36
            m_tblRental_WK1.Columns.Add(New DataColumn("返却予定日", GetType(String)))
            m_tblRental_WK1.Columns.Add(New DataColumn("貸出中フラグ", GetType(String)))
            m_tblRental_WK1.Columns.Add(New DataColumn("返却年月日", GetType(String)))
            m_tblRental_WK1.Columns.Add(New DataColumn("請求番号", GetType(String)))    '*36
            ' 延長 and 取消 are filled with image file paths for every row, not with query data.
            m_tblRental_WK1.Columns.Add(New DataColumn("延長", GetType(String)))        '*36
            m_tblRental_WK1.Columns.Add(New DataColumn("取消", GetType(String)))        '*36
            m_tblRental_WK1.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))      '*36
        End If
        SQLstr = "SELECT "
        ' When Information_Protect is True every title is replaced by asterisks, so no book title
        ' reaches the table.
        If m_gBaseInfo.Information_Protect = True Then
            SQLstr = SQLstr & "'**************' AS 書名, "
        Else
            SQLstr = SQLstr & "ISNULL(Ｔ＿図書詳細.書名,'')AS 書名, "
        End If
        SQLstr = SQLstr & "Ｔ＿貸出.登録番号, "
        SQLstr = SQLstr & "ISNULL(Ｔ＿貸出.貸出年月日,'')AS 貸出年月日, "
        SQLstr = SQLstr & "ISNULL(Ｔ＿貸出.返却予定日,'')AS 返却予定日, "
        ' The mark and status number are constants of this query and are what set WK1 rows (×, 1)
        ' apart from WK2 (△, 2) and WK3 (○, 5); the return date is always empty here.
        SQLstr = SQLstr & "'×' AS 貸出フラグ, "
        SQLstr = SQLstr & "'' AS 返却日 , "
        SQLstr = SQLstr & "ISNULL(Ｔ＿図書.請求番号,'')AS 請求番号, "
        SQLstr = SQLstr & "1 AS 状況_LONG "
        SQLstr = SQLstr & "FROM (Ｔ＿図書 "
        SQLstr = SQLstr & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID) "
        SQLstr = SQLstr & "INNER JOIN Ｔ＿貸出 ON Ｔ＿図書.登録番号 = Ｔ＿貸出.登録番号 "
        SQLstr = SQLstr & "WHERE Ｔ＿貸出.生徒番号=0 "
        ' An empty department argument compares with a single space instead of @Gakka; in both
        ' cases rows whose department is NULL also match. Year and class must match exactly.
        If IN_Gakka = "" Then
            SQLstr = SQLstr & "AND (Ｔ＿貸出.学科=' ' "
        Else
            SQLstr = SQLstr & "AND (Ｔ＿貸出.学科=@Gakka "
        End If
        SQLstr = SQLstr & "OR T＿貸出.学科 Is Null ) "
        SQLstr = SQLstr & "AND Ｔ＿貸出.学年=@Gakunen "
        SQLstr = SQLstr & "AND Ｔ＿貸出.クラス=@Class "
        ' With RentalResultsIndication 0 or 1 only loans still flagged out and past their due date
        ' are listed, compared against today's yyyy/MM/dd text; any other value lists every
        ' matching class loan of the school year. A loan due exactly today matches neither this <
        ' nor the > used in WK2.
        If m_gBaseInfo.RentalResultsIndication = 0 Or m_gBaseInfo.RentalResultsIndication = 1 Then
            SQLstr = SQLstr & "AND Ｔ＿貸出.貸出中フラグ=1 "
            SQLstr = SQLstr & "AND Ｔ＿貸出.返却予定日 < '" & Format(Now, "yyyy/MM/dd") & "' "   '*37
        End If


        Dim StrDate_Sub As String = ""
        Select Case Month(Now)
            Case 1, 2, 3
                start = "'" & Year(DateAdd(DateInterval.Year, -1, Now)) & "/04/01'"
                last = "'" & Year(Now) & "/03/31'"
            Case 4, 5, 6, 7, 8, 9, 10, 11, 12
                start = "'" & Year(Now) & "/04/01'"
                last = "'" & (Year(Now) + 1) & "/03/31'"
        End Select

        StrDate_Sub = " Ｔ＿貸出.貸出年月日 between '" & start & "' and '" & last & "' "
        '上のテキストボックスが空じゃなければREPLACE
        If StrDate_Sub <> "" Then
            StrDate_Sub = Replace(StrDate_Sub, "''", "'")
        End If
        SQLstr = SQLstr & " AND (" & StrDate_Sub & ") " & vbCrLf

        ' Earliest due date first, then earliest lending date, then registration number.
        SQLstr = SQLstr & "ORDER BY Ｔ＿貸出.返却予定日 ASC ,"
        SQLstr = SQLstr & "Ｔ＿貸出.貸出年月日 ASC, "
        SQLstr = SQLstr & "Ｔ＿貸出.登録番号 ASC "
        Try
            SQL.CommandText = SQLstr
            SQL.Parameters.Clear()
            ' Appending "" turns a Nothing argument into an empty string. @Gakka is added even
            ' when the text above compares with a space instead of using it.
            SQL.Parameters.Add(New SqlParameter("@Gakka", IN_Gakka & ""))
            SQL.Parameters.Add(New SqlParameter("@Gakunen", IN_Gakunen & ""))
            SQL.Parameters.Add(New SqlParameter("@Class", IN_Class & ""))
            ' The connection string and the command's connection are set only when Cn is closed;
            ' an already open connection is used as it is.
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection    '接続文字列
                SQL.Connection = Cn
                Cn.Open()
            End If
            Reader = SQL.ExecuteReader
            While Reader.Read
                ' Text fields are wrapped in ISNULL in the query, and 登録番号 comes through an
                ' equality join, so none of these conversions sees a NULL. 登録番号 becomes Double to
                ' fit its column, and 状況_LONG goes into the Long column unconverted.
                m_tblRental_WK1.Rows.Add(New Object() {CStr(Reader.Item("書名")), CDbl(Reader.Item("登録番号")), CStr(Reader.Item("貸出年月日")), CStr(Reader.Item("返却予定日")), CStr(Reader.Item("貸出フラグ")), CStr(Reader.Item("返却日")), CStr(Reader.Item("請求番号")), ImagePath & "en.jpg", ImagePath & "tori.jpg", Reader.Item("状況_LONG")})          '*36
                ' Accepting after each row leaves every row Unchanged, so the table holds no
                ' pending additions.
                m_tblRental_WK1.AcceptChanges()
            End While
            CreateRental_Class_WK1 = True
        Catch ex As Exception
            Dim errStr As String
            errStr = vbCrLf & vbCrLf & Now & ":" & ex.ToString & " :CreateRental_Class_WK1"
            Dim sw As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(errStr)
            sw.Close()
            ' The caller learns of the failure only through False; details are in the log file.
            CreateRental_Class_WK1 = False
        Finally
            If Not Reader Is Nothing Then
                Reader.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            ' Leaves the shared command without parameters for the next query.
            SQL.Parameters.Clear()
        End Try
    End Function
    '*************************************************
    '* 　　機能：指定されたクラスに所属している生徒の
    '*　戻り値： 
    '* 　機能説明：
    '* 　備考　：
    '*************************************************
    Public Function CreateRental_Class_WK2(ByVal IN_Gakka As String, ByVal IN_Gakunen As String, ByVal IN_Class As String) As Boolean
        ' Same steps as CreateRental_Class_WK1, but fills m_tblRental_WK2 with loans marked △ and
        ' status 2.
        Dim SQLstr As String
        Dim Reader As SqlDataReader
        Dim start As String
        Dim last As String
        'データテーブルのレコードは全て削除
        m_tblRental_WK2.Rows.Clear()
        'データテーブルのカラムを設定する
        If m_tblRental_WK2.Columns.Count = 0 Then
            'データテーブルは初期化
            m_tblRental_WK2.Clear()
            '列はすべて削除
            m_tblRental_WK2.Columns.Clear()
            '列の追加
            m_tblRental_WK2.Columns.Add(New DataColumn("書名", GetType(String)))
            m_tblRental_WK2.Columns.Add(New DataColumn("登録番号", GetType(Double)))
            m_tblRental_WK2.Columns.Add(New DataColumn("貸出年月日", GetType(String)))   '*36
            m_tblRental_WK2.Columns.Add(New DataColumn("返却予定日", GetType(String)))
            m_tblRental_WK2.Columns.Add(New DataColumn("貸出中フラグ", GetType(String)))
            m_tblRental_WK2.Columns.Add(New DataColumn("返却年月日", GetType(String)))
            m_tblRental_WK2.Columns.Add(New DataColumn("請求番号", GetType(String)))    '*36
            m_tblRental_WK2.Columns.Add(New DataColumn("延長", GetType(String)))        '*36
            m_tblRental_WK2.Columns.Add(New DataColumn("取消", GetType(String)))        '*36
            m_tblRental_WK2.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))      '*36
        End If
        SQLstr = "SELECT "
        If m_gBaseInfo.Information_Protect = True Then
            SQLstr = SQLstr & "'**************' AS 書名, "
        Else
            SQLstr = SQLstr & "ISNULL(Ｔ＿図書詳細.書名,'')AS 書名, "
        End If
        SQLstr = SQLstr & "Ｔ＿貸出.登録番号, "
        SQLstr = SQLstr & "ISNULL(Ｔ＿貸出.貸出年月日,'')AS 貸出年月日, "
        SQLstr = SQLstr & "ISNULL(Ｔ＿貸出.返却予定日,'')AS 返却予定日, "
        SQLstr = SQLstr & "'△' AS 貸出フラグ, "
        SQLstr = SQLstr & "'' AS 返却日 , "
        SQLstr = SQLstr & "ISNULL(Ｔ＿図書.請求番号,'')AS 請求番号, "
        SQLstr = SQLstr & "2 AS 状況_LONG "
        ' The joins are written in a different order from WK1, but both are inner joins on the
        ' same keys, so the same rows qualify.
        SQLstr = SQLstr & "FROM (Ｔ＿貸出 "
        SQLstr = SQLstr & "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) "
        SQLstr = SQLstr & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        SQLstr = SQLstr & "WHERE Ｔ＿貸出.生徒番号=0 "
        If IN_Gakka = "" Then
            SQLstr = SQLstr & "AND (Ｔ＿貸出.学科=' ' "
        Else
            SQLstr = SQLstr & "AND (Ｔ＿貸出.学科=@Gakka "
        End If
        SQLstr = SQLstr & "OR T＿貸出.学科 Is Null ) "
        SQLstr = SQLstr & "AND Ｔ＿貸出.学年=@Gakunen "
        SQLstr = SQLstr & "AND Ｔ＿貸出.クラス=@Class "
        ' With RentalResultsIndication 0 or 1 only loans still flagged out and due after today are
        ' listed: on 2024/05/10 a loan due 2024/05/11 qualifies, and one due 2024/05/10 does not.
        If m_gBaseInfo.RentalResultsIndication = 0 Or m_gBaseInfo.RentalResultsIndication = 1 Then
            SQLstr = SQLstr & "AND Ｔ＿貸出.貸出中フラグ=1 "
            SQLstr = SQLstr & "AND Ｔ＿貸出.返却予定日 > '" & Format(Now, "yyyy/MM/dd") & "' "   '*37
        End If


        Dim StrDate_Sub As String = ""
        Select Case Month(Now)
            Case 1, 2, 3
                start = "'" & Year(DateAdd(DateInterval.Year, -1, Now)) & "/04/01'"
                last = "'" & Year(Now) & "/03/31'"
            Case 4, 5, 6, 7, 8, 9, 10, 11, 12
                start = "'" & Year(Now) & "/04/01'"
                last = "'" & (Year(Now) + 1) & "/03/31'"
        End Select

        StrDate_Sub = " Ｔ＿貸出.貸出年月日 between '" & start & "' and '" & last & "' "
        '上のテキストボックスが空じゃなければREPLACE
        If StrDate_Sub <> "" Then
            StrDate_Sub = Replace(StrDate_Sub, "''", "'")
        End If
        SQLstr = SQLstr & " AND (" & StrDate_Sub & ") " & vbCrLf

        ' Newest lending date first, then earliest due date, then registration number.
        SQLstr = SQLstr & "ORDER BY Ｔ＿貸出.貸出年月日 DESC ,"
        SQLstr = SQLstr & "Ｔ＿貸出.返却予定日 ASC, "
        SQLstr = SQLstr & "Ｔ＿貸出.登録番号 ASC "
        Try
            SQL.CommandText = SQLstr
            SQL.Parameters.Clear()
            SQL.Parameters.Add(New SqlParameter("@Gakka", IN_Gakka & ""))
            SQL.Parameters.Add(New SqlParameter("@Gakunen", IN_Gakunen & ""))
            SQL.Parameters.Add(New SqlParameter("@Class", IN_Class & ""))
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection    '接続文字列
                SQL.Connection = Cn
                Cn.Open()
            End If
            Reader = SQL.ExecuteReader
            While Reader.Read
                ' The row layout is identical to WK1's, so all three tables can be read with the
                ' same column names.
                m_tblRental_WK2.Rows.Add(New Object() {CStr(Reader.Item("書名")), CDbl(Reader.Item("登録番号")), CStr(Reader.Item("貸出年月日")), CStr(Reader.Item("返却予定日")), CStr(Reader.Item("貸出フラグ")), CStr(Reader.Item("返却日")), CStr(Reader.Item("請求番号")), ImagePath & "en.jpg", ImagePath & "tori.jpg", Reader.Item("状況_LONG")})          '*36
                m_tblRental_WK2.AcceptChanges()
            End While
            CreateRental_Class_WK2 = True
        Catch ex As Exception
            Dim errStr As String
            errStr = vbCrLf & vbCrLf & Now & ":" & ex.ToString & " :CreateRental_Class_WK2"
            Dim sw As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(errStr)
            sw.Close()
            CreateRental_Class_WK2 = False
        Finally
            If Not Reader Is Nothing Then
                Reader.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            SQL.Parameters.Clear()
        End Try
    End Function
    '*************************************************
    '* 　　機能：指定されたクラスに所属している生徒の
    '*　戻り値： 
    '* 　機能説明：
    '* 　備考　：
    '*************************************************
    Public Function CreateRental_Class_WK3(ByVal IN_Gakka As String, ByVal IN_Gakunen As String, ByVal IN_Class As String) As Boolean
        ' Fills m_tblRental_WK3 with loans marked ○ and status 5, the one list that carries the
        ' recorded return date.
        Dim SQLstr As String
        Dim Reader As SqlDataReader
        Dim start As String
        Dim last As String
        'データテーブルのレコードは全て削除
        m_tblRental_WK3.Rows.Clear()
        'データテーブルのカラムを設定する
        If m_tblRental_WK3.Columns.Count = 0 Then
            'データテーブルは初期化
            m_tblRental_WK3.Clear()
            '列はすべて削除
            m_tblRental_WK3.Columns.Clear()
            '列の追加
            m_tblRental_WK3.Columns.Add(New DataColumn("書名", GetType(String)))
            m_tblRental_WK3.Columns.Add(New DataColumn("登録番号", GetType(Double)))
            m_tblRental_WK3.Columns.Add(New DataColumn("貸出年月日", GetType(String)))     '*36
            m_tblRental_WK3.Columns.Add(New DataColumn("返却予定日", GetType(String)))
            m_tblRental_WK3.Columns.Add(New DataColumn("貸出中フラグ", GetType(String)))
            m_tblRental_WK3.Columns.Add(New DataColumn("返却年月日", GetType(String)))
            m_tblRental_WK3.Columns.Add(New DataColumn("請求番号", GetType(String)))      '*36
            m_tblRental_WK3.Columns.Add(New DataColumn("延長", GetType(String)))          '*36
            m_tblRental_WK3.Columns.Add(New DataColumn("取消", GetType(String)))          '*36
            m_tblRental_WK3.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))       '*36
        End If
        SQLstr = "SELECT "
        If m_gBaseInfo.Information_Protect = True Then
            SQLstr = SQLstr & "'**************' AS 書名, "
        Else
            SQLstr = SQLstr & "ISNULL(Ｔ＿図書詳細.書名,'')AS 書名, "
        End If
        SQLstr = SQLstr & "Ｔ＿貸出.登録番号, "
        SQLstr = SQLstr & "ISNULL(Ｔ＿貸出.貸出年月日,'')AS 貸出年月日, "
        SQLstr = SQLstr & "ISNULL(Ｔ＿貸出.返却予定日,'')AS 返却予定日, "
        SQLstr = SQLstr & "'○' AS 貸出フラグ, "                                  '*36
        ' Unlike WK1 and WK2, the return date is read from the lending row, with NULL shown as an
        ' empty string.
        SQLstr = SQLstr & "ISNULL(Ｔ＿貸出.返却年月日,'') AS 返却日, "          '*36
        SQLstr = SQLstr & "ISNULL(Ｔ＿図書.請求番号,'')AS 請求番号, "            '*36
        SQLstr = SQLstr & "5 AS 状況_LONG "
        SQLstr = SQLstr & "FROM (Ｔ＿貸出 "
        SQLstr = SQLstr & "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) "
        SQLstr = SQLstr & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        SQLstr = SQLstr & "WHERE Ｔ＿貸出.生徒番号=0 "
        If IN_Gakka = "" Then
            SQLstr = SQLstr & "AND (Ｔ＿貸出.学科=' ' "
        Else
            SQLstr = SQLstr & "AND (Ｔ＿貸出.学科=@Gakka "
        End If
        SQLstr = SQLstr & "OR T＿貸出.学科 Is Null ) "
        SQLstr = SQLstr & "AND Ｔ＿貸出.学年=@Gakunen "
        SQLstr = SQLstr & "AND Ｔ＿貸出.クラス=@Class "
        ' Loans whose return date text equals today are left out under every setting, e.g. on
        ' 2024/05/10 a loan returned 2024/05/10. Under standard NULL comparison, rows with a NULL
        ' return date fail this <> test and are left out too.
        SQLstr = SQLstr & "AND Ｔ＿貸出.返却年月日<>'" & Format(Now, "yyyy/MM/dd") & "' "        '*37
        ' Only setting 0 limits this list to loans still flagged out; with 1 or any other value
        ' every matching class loan of the school year is listed.
        If m_gBaseInfo.RentalResultsIndication = 0 Then
            SQLstr = SQLstr & "AND Ｔ＿貸出.貸出中フラグ=1 "
        End If


        Dim StrDate_Sub As String = ""
        Select Case Month(Now)
            Case 1, 2, 3
                start = "'" & Year(DateAdd(DateInterval.Year, -1, Now)) & "/04/01'"
                last = "'" & Year(Now) & "/03/31'"
            Case 4, 5, 6, 7, 8, 9, 10, 11, 12
                start = "'" & Year(Now) & "/04/01'"
                last = "'" & (Year(Now) + 1) & "/03/31'"
        End Select

        StrDate_Sub = " Ｔ＿貸出.貸出年月日 between '" & start & "' and '" & last & "' "
        '上のテキストボックスが空じゃなければREPLACE
        If StrDate_Sub <> "" Then
            StrDate_Sub = Replace(StrDate_Sub, "''", "'")
        End If
        SQLstr = SQLstr & " AND (" & StrDate_Sub & ") " & vbCrLf

        ' Same ordering as WK2: newest lending date first, then due date, then registration
        ' number.
        SQLstr = SQLstr & "ORDER BY Ｔ＿貸出.貸出年月日 DESC ,"
        SQLstr = SQLstr & "Ｔ＿貸出.返却予定日 ASC, "
        SQLstr = SQLstr & " Ｔ＿貸出.登録番号 ASC "             '*36
        Try
            SQL.CommandText = SQLstr
            SQL.Parameters.Clear()
            SQL.Parameters.Add(New SqlParameter("@Gakka", IN_Gakka & ""))
            SQL.Parameters.Add(New SqlParameter("@Gakunen", IN_Gakunen & ""))
            SQL.Parameters.Add(New SqlParameter("@Class", IN_Class & ""))
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection    '接続文字列
                SQL.Connection = Cn
                Cn.Open()
            End If
            Reader = SQL.ExecuteReader
            While Reader.Read
                ' Same column order as the other two tables; 延長 and 取消 again receive the image
                ' paths.
                m_tblRental_WK3.Rows.Add(New Object() {CStr(Reader.Item("書名")), CDbl(Reader.Item("登録番号")), CStr(Reader.Item("貸出年月日")), CStr(Reader.Item("返却予定日")), CStr(Reader.Item("貸出フラグ")), CStr(Reader.Item("返却日")), CStr(Reader.Item("請求番号")), ImagePath & "en.jpg", ImagePath & "tori.jpg", Reader.Item("状況_LONG")})          '*36
                m_tblRental_WK3.AcceptChanges()
            End While
            CreateRental_Class_WK3 = True
        Catch ex As Exception
            Dim errStr As String
            errStr = vbCrLf & vbCrLf & Now & ":" & ex.ToString & " :CreateRental_Class_WK3"
            Dim sw As New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(errStr)
            sw.Close()
            ' As in the other routines, a failure is logged and reported only by returning False.
            CreateRental_Class_WK3 = False
        Finally
            If Not Reader Is Nothing Then
                Reader.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            SQL.Parameters.Clear()
        End Try
    End Function
#End Region


End Class

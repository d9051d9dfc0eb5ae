' Handles the reservation side of the rental form and holds a set of settings structures.
' GetFirstYoyakuData walks a user's reservations, oldest first, for books that are not on loan and
' not withdrawn, missing or restricted. For each one it asks CheckYoyakuFirstData whether that
' user holds the earliest reservation of the book, and the first hit puts the m_LOCAL_MSG(31)
' notice in Mssage, so LOCAL_MSG_Set must have filled the message table beforehand.
' GetFirstYoyakuData and the two counting helpers use the non-local Cn and SQL, reopening Cn when
' it is closed and closing it in Finally, while CheckYoyakuFirstData, YoyakuBook2 and Yoyaku_z
' each open a connection of their own. The key handlers limit the code boxes to letters, digits
' and backspace.
Option Explicit On 
Imports System.Data.SqlClient

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds one reservation: the day it was made, the reserved book's ID and the reserver's
    ''' number, with ID and number kept as Double like the parameters of the lookups below.
    ''' </summary>
    Public Structure Type_Yoyaku
        Dim Yoyaku_Date As Date          '予約された日       
        Dim Yoyaku_ID As Double          '予約された本のID
        Dim Yoyaku_UserNo As Double      '予約者の番号
    End Structure

    ' 次の日時

    Private Sub lbl_Yotei_TextChanged1(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbl_Yotei.TextChanged
        ' Text that is not a date leaves the picker and Nitiji_H untouched. A date is rebuilt from
        ' its year, month and day alone, so a label value carrying a time becomes that day at
        ' 00:00, and the picker's custom format becomes whatever MC.Str.GetWareki returns for that
        ' value.
        If IsDate(lbl_Yotei.Text) = True Then
            dtp_HenkouYotei.Value = New Date(CDate(lbl_Yotei.Text).Year, CDate(lbl_Yotei.Text).Month, CDate(lbl_Yotei.Text).Day, 0, 0, 0, 0)
            dtp_HenkouYotei.CustomFormat = MC.Str.GetWareki(dtp_HenkouYotei.Value)

            ' 前回の処理で返却予定が変更になった可能性が有るため。
            Nitiji_H = dtp_HenkouYotei.Value
        End If
    End Sub

    ''' <summary>
    ''' 一番目（自動表示時）に、予約された本を取得
    ''' </summary>   
    Private Function GetFirstYoyakuData(ByVal IN_USER_NO As Double)
        ' Its effect is the message left in Mssage; no value is assigned to the function's result.
        Dim DR As SqlDataReader = Nothing  'DataReader 

        'スタートウォッチ
        Dim t As Integer = Environment.TickCount
        'まず、「蔵書_貸出中」に無い「本」を抽出、そのデータで組単位の「ID」を作成する
        Dim sql_Yoyaku As String
        ' The LEFT JOIN to Ｑ＿蔵書_貸出中 with the Is Null test keeps only reservations whose ID has no
        ' row there, or a null flag; HAVING limits rows to this user and to books whose three
        ' flags in Ｔ＿図書 are 0, and rows come oldest reservation first.
        sql_Yoyaku = "SELECT Ｔ＿予約.予約日, "
        sql_Yoyaku = sql_Yoyaku & "Ｔ＿予約.生徒番号, "
        sql_Yoyaku = sql_Yoyaku & "Ｔ＿予約.ID, "
        sql_Yoyaku = sql_Yoyaku & "Ｔ＿図書詳細.書名, "
        sql_Yoyaku = sql_Yoyaku & "Ｔ＿図書.登録番号 "
        sql_Yoyaku = sql_Yoyaku & "FROM ((Ｔ＿予約 LEFT JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID) "
        sql_Yoyaku = sql_Yoyaku & "LEFT JOIN Ｔ＿図書 ON Ｔ＿図書詳細.ID = Ｔ＿図書.ID) "
        sql_Yoyaku = sql_Yoyaku & "LEFT JOIN Ｑ＿蔵書_貸出中 ON Ｔ＿予約.ID = Ｑ＿蔵書_貸出中.ID "
        sql_Yoyaku = sql_Yoyaku & "WHERE (((Ｑ＿蔵書_貸出中.貸出中フラグ) Is Null)) "
        sql_Yoyaku = sql_Yoyaku & "GROUP BY Ｔ＿予約.予約日, Ｔ＿予約.生徒番号, Ｔ＿予約.ID, Ｔ＿図書詳細.書名, Ｔ＿図書.登録番号, Ｔ＿図書.除籍フラグ, Ｔ＿図書.不明図書フラグ, Ｔ＿図書.帯出禁止フラグ "
        sql_Yoyaku = sql_Yoyaku & "HAVING (((Ｔ＿予約.生徒番号)=" & IN_USER_NO & ") AND ((Ｔ＿図書.除籍フラグ)=0) AND ((Ｔ＿図書.不明図書フラグ)=0) AND ((Ｔ＿図書.帯出禁止フラグ)=0))"
        sql_Yoyaku = sql_Yoyaku & "ORDER BY Ｔ＿予約.予約日"

        Try

            SQL.CommandText = sql_Yoyaku

            ' Cn is reopened only when closed, and the Finally below closes it whenever it is
            ' open, so each call normally connects afresh.
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
                Debug.WriteLine("GetFirstYoyakuData_Open：" & (Environment.TickCount - t).ToString & "ミリ秒")
                'ストップウォッチを再スタートする
                t = Environment.TickCount
            End If
            DR = SQL.ExecuteReader
            Debug.WriteLine("GetFirstYoyakuData_Read：" & (Environment.TickCount - t).ToString & "ミリ秒")
            ' CheckYoyakuFirstData runs on its own connection while this reader stays open on Cn,
            ' since one SqlConnection normally carries one open reader at a time. Example: if user
            ' 1024 reserved book 55 after user 2048, the check returns False for 55 and the loop
            ' moves on to user 1024's next-oldest reservation.
            Do While DR.Read
                If CheckYoyakuFirstData(DR.Item("生徒番号"), DR.Item("ID")) = True Then

                    '予約本がある場合
                    If m_gBaseInfo.ReserveIndication = 1 Then
                        ' With ReserveIndication at 1, ReserveIndicationFlag chooses between the
                        ' notice with title and registration number and the bare notice; any other
                        ' ReserveIndication value shows nothing but still ends the loop.
                        Select Case m_gBaseInfo.ReserveIndicationFlag
                            Case True
                                Mssage.Text = ""

                                '予約されている本がある旨のメッセージを表示
                                If Len(CStr(DR.Item("書名"))) > 16 Then
                                    Mssage.Text = m_LOCAL_MSG(31) & "/ " & CStr(DR.Item("書名")).Substring(0, 15) & " / " & DR.Item("登録番号")
                                Else
                                    Mssage.Text = m_LOCAL_MSG(31) & "/ " & DR.Item("書名") & " / " & DR.Item("登録番号")
                                End If
                                Chenge_Color(4)
                            Case False
                                Mssage.Text = m_LOCAL_MSG(31)
                                Chenge_Color(4)
                        End Select
                    End If

                    ' Only the first qualifying reservation is reported.
                    Exit Do
                End If
            Loop
        Catch Ex As Exception
            ' Errors are appended, with a timestamp and the full exception text, to SPJr_ERR.txt
            ' in the application's startup folder, and nothing is shown to the user.
            Dim ErrMsg As String
            ErrMsg = vbCrLf & vbCrLf & Now & ":" & Ex.ToString & " :"
            Dim sw As IO.StreamWriter = New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(ErrMsg)
            sw.Close()
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        Finally
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function


    ''' <summary>
    ''' 一番目（自動表示時）に、予約された本を取得
    ''' </summary>
    ''' <remarks>
    ''' [CheckYoyaku()の複製]
    ''' 1番目の予約本だった場合でも、特殊な場合クエリーで「must be an aggregate or grouping expression. 」エラーがでるため
    ''' CheckYoyaku()を複製しました。クエリー以外正しく機能していれば何も問題ありません。
    ''' </remarks>
    Private Function CheckYoyakuFirstData(ByVal IN_USER_NO As String, ByVal IN_BOOK_ID As String) As Boolean

        ' Local Cn and SQL shadow the outer ones, leaving the caller's open reader on its Cn
        ' undisturbed.
        Dim Cn As New SqlConnection         'ADO ConnectionCreate
        Dim SQL As New SqlCommand           'ADO CommandCreate
        Dim DR As SqlDataReader = Nothing   'DataReader 

        'スタートウォッチ
        Dim t As Integer = Environment.TickCount

        Dim SQL_Yoyaku As String
        SQL_Yoyaku = "SELECT Ｔ＿予約.予約日, "
        SQL_Yoyaku = SQL_Yoyaku & "Ｔ＿予約.生徒番号, "
        SQL_Yoyaku = SQL_Yoyaku & "Ｔ＿予約.ID, "
        SQL_Yoyaku = SQL_Yoyaku & "Ｔ＿図書詳細.書名, "
        SQL_Yoyaku = SQL_Yoyaku & "Ｔ＿図書.登録番号 "
        SQL_Yoyaku = SQL_Yoyaku & "FROM ((Ｔ＿予約 LEFT JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID) "
        SQL_Yoyaku = SQL_Yoyaku & "LEFT JOIN Ｔ＿図書 ON Ｔ＿図書詳細.ID = Ｔ＿図書.ID) "
        SQL_Yoyaku = SQL_Yoyaku & "LEFT JOIN Ｑ＿蔵書_貸出中 ON Ｔ＿予約.ID = Ｑ＿蔵書_貸出中.ID "
        SQL_Yoyaku = SQL_Yoyaku & "WHERE (((Ｑ＿蔵書_貸出中.貸出中フラグ) Is Null)) "
        SQL_Yoyaku = SQL_Yoyaku & "GROUP BY Ｔ＿予約.予約日, Ｔ＿予約.生徒番号, Ｔ＿予約.ID, Ｔ＿図書詳細.書名, Ｔ＿図書.登録番号, Ｔ＿図書.除籍フラグ, Ｔ＿図書.不明図書フラグ, Ｔ＿図書.帯出禁止フラグ "
        ' Same query as GetFirstYoyakuData except that it filters by book ID through a parameter,
        ' so the first row is the earliest reservation of that book among those still eligible.
        SQL_Yoyaku = SQL_Yoyaku & "HAVING (((Ｔ＿予約.ID)=@IN_BOOK_ID) AND ((Ｔ＿図書.除籍フラグ)=0) AND ((Ｔ＿図書.不明図書フラグ)=0) AND ((Ｔ＿図書.帯出禁止フラグ)=0))"
        SQL_Yoyaku = SQL_Yoyaku & "ORDER BY Ｔ＿予約.予約日"
        Try
            SQL.CommandText = SQL_Yoyaku
            SQL.Parameters.AddWithValue("@IN_BOOK_ID", IN_BOOK_ID)

            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
                Debug.WriteLine("CheckYoyakuFirstData：" & (Environment.TickCount - t).ToString & "ミリ秒")
                'ストップウォッチを再スタートする
                t = Environment.TickCount
            End If

            DR = SQL.ExecuteReader

            ' Only the first row is read. If there is none, reading 生徒番号 throws, and the Catch
            ' logs it and returns False, so a book with no eligible reservation counts as not
            ' first.
            DR.Read()

            Dim Userno As String

            Userno = DR.Item("生徒番号")

            ' The two numbers are compared as strings, so they match only when both are written
            ' the same way.
            If IN_USER_NO = Userno Then
                CheckYoyakuFirstData = True
            Else
                CheckYoyakuFirstData = False
            End If

        Catch ex As Exception

            Dim ErrMsg As String
            ErrMsg = vbCrLf & vbCrLf & Now & ":" & ex.ToString & " :"
            Dim sw As IO.StreamWriter = New IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(ErrMsg)
            sw.Close()
            CheckYoyakuFirstData = False
        Finally
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function

    Private Sub LOCAL_MSG_Set()

        ' m_School_Mode 0 gives hiragana wording and any other value gives the kanji set. Neither
        ' branch sets index 4, and GetFirstYoyakuData reads index 31, so this must run before it.
        If m_School_Mode = 0 Then ' 小学校モード

            '//////////////////////////////////////////////////////////////////////////////////////
            '//
            '// LOCAL_MSG(0)～(999)までは予約済みです I N D E X!!
            '//
            '//////////////////////////////////////////////////////////////////////////////////////
            m_LOCAL_MSG(0) = "ばんごう"
            m_LOCAL_MSG(1) = "本のなまえ"
            m_LOCAL_MSG(2) = "ぶんるい"
            m_LOCAL_MSG(3) = "かりた日" '貸出日
            m_LOCAL_MSG(5) = "かえした日"
            ' Indexes 6, 8 and 9 are empty in this mode, so anything that shows them shows
            ' nothing.
            m_LOCAL_MSG(6) = ""
            m_LOCAL_MSG(7) = "かえす日"
            m_LOCAL_MSG(8) = ""
            m_LOCAL_MSG(9) = ""
            m_LOCAL_MSG(10) = "本をかりる"
            m_LOCAL_MSG(11) = "本をかえす"
            m_LOCAL_MSG(12) = "かえしました。"
            m_LOCAL_MSG(13) = "かりました。"
            m_LOCAL_MSG(14) = "ばんごうのせいとはいません。"
            m_LOCAL_MSG(15) = "りれきひょうじにしっぱいしました。"
            m_LOCAL_MSG(16) = "すうじでにゅうりょくしてください。"
            m_LOCAL_MSG(17) = "ばんごうの本はありません。"
            '
            'A 貸出処理　
            '
            m_LOCAL_MSG(18) = "この本は、よやくされています。"
            m_LOCAL_MSG(19) = "さんのへんきゃく日をのばしました。"
            m_LOCAL_MSG(20) = "この本は、かしだすことができません。"
            m_LOCAL_MSG(21) = "この本は、かしだされていません。"
            m_LOCAL_MSG(22) = "せいとばんごう・ほんのばんごうがありません。"
            m_LOCAL_MSG(23) = "へんきゃくしょりをおこないます。"
            m_LOCAL_MSG(24) = "へんきゃくしょりができていないため、かしだすことができません。"
            m_LOCAL_MSG(25) = "きょうかえした本は、かしだせません。"
            m_LOCAL_MSG(26) = "かりることのできるさっすうをこえています。"
            m_LOCAL_MSG(27) = "かしだせません。"
            '
            m_LOCAL_MSG(28) = "きげんをオーバーしている本があります。"
            m_LOCAL_MSG(29) = "さくねんにかりたままの本があります。"
            m_LOCAL_MSG(30) = "へんきゃく日オーバー"
            m_LOCAL_MSG(31) = "よやく本あり"
            m_LOCAL_MSG(32) = "よやくされている本がへんきゃくされました。"
            m_LOCAL_MSG(33) = "さつめ"

        Else
            m_LOCAL_MSG(0) = "登録番号"
            ' ChrW(12288) is the full-width ideographic space U+3000, placed between the two
            ' characters of the title heading.
            m_LOCAL_MSG(1) = "書" & ChrW(12288) & "名"
            m_LOCAL_MSG(2) = "請求番号"
            m_LOCAL_MSG(3) = "貸出日" '貸出日
            m_LOCAL_MSG(5) = "返却日"
            m_LOCAL_MSG(6) = "状況"
            m_LOCAL_MSG(7) = "返却予定日"
            m_LOCAL_MSG(8) = "延長"
            m_LOCAL_MSG(9) = "取消"
            m_LOCAL_MSG(10) = "貸出"
            m_LOCAL_MSG(11) = "返却"
            m_LOCAL_MSG(12) = "返しました。"
            m_LOCAL_MSG(13) = "借りました。"
            m_LOCAL_MSG(14) = "該当する利用者が存在しません。"
            m_LOCAL_MSG(15) = "貸出履歴の表示に失敗しました。"
            m_LOCAL_MSG(16) = "数値を入力してください。"
            m_LOCAL_MSG(17) = "該当する本が存在しません。"
            m_LOCAL_MSG(18) = "この本は、予約されています。"
            m_LOCAL_MSG(19) = "さんの返却期限を延長しました。"
            m_LOCAL_MSG(20) = "この本は貸し出せない本です。"
            m_LOCAL_MSG(21) = "この本は貸し出されていません。"
            m_LOCAL_MSG(22) = "該当する番号は、利用者・本にありません。"
            m_LOCAL_MSG(23) = "返却処理をおこないます。"
            m_LOCAL_MSG(24) = "返却処理ができていないため、貸出すことができません。"
            m_LOCAL_MSG(25) = "今日返した本は、貸出せません。"
            m_LOCAL_MSG(26) = "貸出冊数の制限をこえています。"
            m_LOCAL_MSG(27) = "貸し出せません。"

            m_LOCAL_MSG(28) = "返却期限をオーバーしている本があります。"
            m_LOCAL_MSG(29) = "前年度の貸出本があります。"
            m_LOCAL_MSG(30) = "返却予定日オーバー"
            '予約済み本、返却処理メッセージの変更による。'03.11.10
            m_LOCAL_MSG(31) = "予約本あり"
            m_LOCAL_MSG(32) = "予約されている本が返却されました。"
            m_LOCAL_MSG(33) = "冊目"

        End If
    End Sub


    Private Sub txt_AllCode_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_AllCode.KeyPress
        ' The key is swallowed unless it is a digit, an ASCII letter of either case, or backspace.
        ' KeyPress runs before the character reaches Text, so the narrowing below acts on the text
        ' already in the box.
        If (e.KeyChar < "0"c Or "9"c < e.KeyChar) And e.KeyChar <> vbBack And (Char.ToUpper(e.KeyChar) < "A"c Or "Z"c < Char.ToUpper(e.KeyChar)) Then
            e.Handled = True
        End If

        ' When IsHalf returns False, the whole text is converted to narrow characters with
        ' StrConv.
        If IsHalf(txt_AllCode.Text) = False Then
            txt_AllCode.Text = StrConv(txt_AllCode.Text, VbStrConv.Narrow)   ' VB97 該当無
        End If

        ' Every keystroke, accepted or not, also clears the message and the lbl_BookName and
        ' lbl_Seikyu values left from the last lookup.
        Mssage.Text = ""                                     'メッセージをクリア
        lbl_BookName.Text = ""                               'ワークをクリア
        lbl_Seikyu.Text = ""                                 'ワークをクリア
    End Sub

    Private Sub txt_BooksCode_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_BooksCode.KeyPress
        If (e.KeyChar < "0"c Or "9"c < e.KeyChar) And e.KeyChar <> vbBack And _
            (Char.ToUpper(e.KeyChar) < "A"c Or "Z"c < Char.ToUpper(e.KeyChar)) Then
            e.Handled = True
        End If

        If IsHalf(txt_BooksCode.Text) = False Then
            txt_BooksCode.Text = StrConv(txt_BooksCode.Text, VbStrConv.Narrow)   ' VB97 該当無
        End If

        ' Unlike txt_AllCode, this puts back the T_LibraryMessage text with Chenge_Color(1) rather
        ' than leaving the message blank.
        Mssage.Text = ""                                     'メッセージをクリア
        Mssage.Text = T_LibraryMessage
        Chenge_Color(1)
    End Sub

    Private Sub dtp_HenkouYotei_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtp_HenkouYotei.GotFocus

        ' Alt+Down opens the picker's drop-down calendar as soon as it gains focus.
        SendKeys.Send("%{DOWN}")

    End Sub


    '予約しているものがあるかを返す
    Private Function GetYoyakuCount(ByVal IN_STUDENT_NO As Double) As Integer

        Dim DR As SqlDataReader = Nothing  'DataReader

        'スタートウォッチ
        Dim t As Integer = Environment.TickCount

        Dim SQL_YOYAKU_CNT As String
        ' COUNT(*) yields one row even when the student has no reservations, so the result is 0
        ' there; the count text is converted to Integer on assignment.
        SQL_YOYAKU_CNT = "SELECT COUNT(*) "
        SQL_YOYAKU_CNT = SQL_YOYAKU_CNT & "FROM Ｔ＿予約 "
        SQL_YOYAKU_CNT = SQL_YOYAKU_CNT & "WHERE 生徒番号=" & IN_STUDENT_NO

        Try

            SQL.CommandText = SQL_YOYAKU_CNT

            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If

            DR = SQL.ExecuteReader

            ' Exit Function inside Try still runs Finally, so the reader and Cn are closed on this
            ' path too.
            If DR.HasRows = False Then
                GetYoyakuCount = 0
                Exit Function
            End If
            DR.Read()
            Debug.WriteLine("GetYoyakuCountXXXXXX：" & (Environment.TickCount - t).ToString & "ミリ秒")
            GetYoyakuCount = DR.Item(0).ToString

        Catch ex As Exception
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
            ' On error the full exception is shown in a message box tagged with the method name,
            ' and the result falls back to 0, the same value as no reservations.
            MessageBox.Show(ex.ToString & " :frm21_Rental_GetYoyakuCount")
            GetYoyakuCount = 0
        Finally
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function

    '本日のレンタル冊数を取得する
    Private Function GetRentalCntToday() As Integer

        Dim DR As SqlDataReader = Nothing  'DataReader

        'スタートウォッチ
        Dim t As Integer = Environment.TickCount

        Dim SQL_RENTAL_CNT As String
        SQL_RENTAL_CNT = "SELECT COUNT(*) "
        SQL_RENTAL_CNT = SQL_RENTAL_CNT & "FROM Ｔ＿貸出 "
        ' The date is matched as a literal yyyy/MM/dd string built from the local clock, so only
        ' rows whose 貸出年月日 equals today's date are counted.
        SQL_RENTAL_CNT = SQL_RENTAL_CNT & "WHERE 貸出年月日='" & Format(Now, "yyyy/MM/dd") & "' "

        Try

            SQL.CommandText = SQL_RENTAL_CNT

            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            Debug.WriteLine("GetRentalCntTodayXXXXXX_Open：" & (Environment.TickCount - t).ToString & "ミリ秒")

            DR = SQL.ExecuteReader

            If DR.HasRows = False Then
                GetRentalCntToday = 0
                Exit Function
            End If
            DR.Read()
            Debug.WriteLine("GetRentalCntTodayXXXXXX_Read：" & (Environment.TickCount - t).ToString & "ミリ秒")
            GetRentalCntToday = DR.Item(0).ToString

        Catch ex As Exception
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
            MessageBox.Show(ex.ToString & " :frm21_Rental_GetRentalCntToday")
            GetRentalCntToday = 0
        Finally
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function

    '時間を指定要素加算する
    Private Sub GetWeek(ByRef STR_DATES_RETURN As String, ByRef dtNow As Date)

        ' Adds one day, and the format-and-parse round trip drops the time part. So a dtNow of
        ' some day at 15:30 comes back as the next day at 00:00, with STR_DATES_RETURN holding
        ' that day as yyyy/MM/dd.
        STR_DATES_RETURN = Format(DateAdd(DateInterval.Day, 1, dtNow), "yyyy/MM/dd")
        dtNow = CDate(STR_DATES_RETURN)

    End Sub

    '本が重複予約されている場合には、２番目の予約である場合にtrueを返す
    Private Function YoyakuBook2(ByVal BookNo As Double)

        Dim DR As SqlDataReader = Nothing

        Dim Cn As New SqlConnection      'ADO 宣言
        Dim SQL As New SqlCommand        'ADO 宣言

        Dim SQL_Yoyaku As String         '予約 SQL文
        ' Rows are this registration number's reservations, oldest first. Because WHERE tests a
        ' Ｔ＿図書 column, reservations without a matching book drop out despite the LEFT JOIN.
        SQL_Yoyaku = "SELECT Ｔ＿予約.予約日, Ｔ＿予約.生徒番号  "
        SQL_Yoyaku = SQL_Yoyaku & "FROM Ｔ＿予約 LEFT JOIN Ｔ＿図書 ON Ｔ＿予約.ID = Ｔ＿図書.ID "
        SQL_Yoyaku = SQL_Yoyaku & "WHERE Ｔ＿図書.登録番号 = "
        SQL_Yoyaku = SQL_Yoyaku & "@BookNo" & " "
        SQL_Yoyaku = SQL_Yoyaku & " ORDER BY Ｔ＿予約.予約日 ASC"

        Try

            Cn.ConnectionString = m_Connection
            SQL.Connection = Cn
            SQL.CommandText = SQL_Yoyaku
            SQL.Parameters.AddWithValue("@BookNo", BookNo)
            ' Opens its own connection on each call, so it does not depend on the state of the
            ' outer Cn.
            Cn.Open()

            DR = SQL.ExecuteReader

            If DR.Read() = False Then
                YoyakuBook2 = False
                Exit Function
            End If

            ' Riyousya_Ck is compared only with the earliest reserver of the registration number.
            ' With no reservation row, the function returns False.
            If Riyousya_Ck = CDbl(CStr(DR.Item("生徒番号"))) Then
                YoyakuBook2 = True
            Else
                YoyakuBook2 = False
            End If

        Catch ex As Exception
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
            MessageBox.Show(ex.ToString & " :CheckYoyakuFirstData")
            YoyakuBook2 = False
        Finally
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function

    '予約順優先処理
    Private Function Yoyaku_z() As Integer

        Dim DR As SqlDataReader = Nothing

        Dim Cn As New SqlConnection      'ADO 宣言
        Dim SQL As New SqlCommand        'ADO 宣言

        Dim SQL_Yoyaku_z As String         '予約順優先 SQL文
        SQL_Yoyaku_z = "SELECT T＿基本情報.予約順優先 "
        SQL_Yoyaku_z = SQL_Yoyaku_z & "FROM T＿基本情報 "

        Try

            Cn.ConnectionString = m_Connection
            SQL.Connection = Cn
            SQL.CommandText = SQL_Yoyaku_z
            Cn.Open()

            DR = SQL.ExecuteReader

            DR.Read()

            ' Only the first row of T＿基本情報 is used. On any error, including an empty table or a
            ' null value, the message box appears and the function returns 0, the Integer default.
            Yoyaku_z = CInt(CInt(DR.Item("予約順優先")).ToString())


        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            If Not DR Is Nothing Then DR.Close()
            If Not Cn Is Nothing Then Cn.Close()
        End Try

    End Function

End Class

    '３ヶ月の構造体
    Public Structure CloseDay
        ''' <summary>
        ''' Eight string slots: the first four are labelled as 3-, 6-, 9- and 12-month points, the
        ''' fifth as one year, and the last three carry no label.
        ''' </summary>
        Dim CloseDay1 As String  '３ヶ月
        Dim CloseDay2 As String  '６ヶ月
        Dim CloseDay3 As String  ' ９ヶ月
        Dim CloseDay4 As String  ' 12ヶ月
        Dim CloseDay5 As String  ' 1年
        Dim CloseDay6 As String
        Dim CloseDay7 As String
        Dim CloseDay10 As String
    End Structure

    ''' <summary>
    ''' This and the next three structures each keep a staff value and a student value side by side
    ''' in Integer fields.
    ''' </summary>
    Public Structure MaxRental
        Dim MaxRental_Sta As Integer '職員
        Dim MaxRental_Stu As Integer '生徒
    End Structure

    Public Structure IndiviRentalPeriod
        Dim IndRenPer_Sta As Integer '職員
        Dim IndRenPer_Stu As Integer '生徒
    End Structure

    Public Structure MaxRentlCountFlag
        Dim MaxRentalCountFlag_Sta As Integer '職員
        Dim MaxRentalCountFlag_Stu As Integer '生徒   
    End Structure

    Public Structure RentalPeriodFlag
        Dim RentalPeriodFlag_Sta As Integer '職員
        Dim RentalPeriodFlag_Stu As Integer '生徒
    End Structure

    ''' <summary>
    ''' Total1 to Total4 share one shape, a title with a start and an end date. Each is a separate
    ''' type with prefixed field names, so a value of one cannot be assigned to another directly.
    ''' </summary>
    Public Structure Total1
        Dim Total1Title As String
        Dim Total1Start As Date
        Dim Total1End As Date
    End Structure
    Public Structure Total2
        Dim Total2Title As String
        Dim Total2Start As Date
        Dim Total2End As Date
    End Structure
    Public Structure Total3
        Dim Total3Title As String
        Dim Total3Start As Date
        Dim Total3End As Date
    End Structure
    Public Structure Total4
        Dim Total4Title As String
        Dim Total4Start As Date
        Dim Total4End As Date
    End Structure

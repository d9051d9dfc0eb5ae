' Handles the return side of the rental form. It counts a user's loans still out in the current
' April–March year, and checks whether the current guest or class has overdue loans, then warns or
' blocks according to configured period flags. It also marks a book returned, updates the result
' labels, and looks up who holds a given book. SerchRentalPeriod, DataSetHenkyaku and GetRiyouysa
' share the form's Cn connection and SQL command, opening Cn when it is closed and closing it in
' Finally. Henkyaku_K uses the separate Cn2/SQL2 pair against m_Connection_Kanendo. Errors go to a
' message box in sCount and are appended to SPJr_ERR.txt in the startup folder elsewhere.
Imports System.Data.SqlClient
Imports main.MC
Imports Insiders.Windows.Forms
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    'Cn2とSQL2はReaderが2回開く事が出来ないための苦肉の策

    '------------------------------------------------------

    '------------------------------------------------------

    '現在の日付

    '--------------------------------------------------
    '利用者カウント
    '利用者区分は引数で渡す
    '生徒番号も渡す
    '--------------------------------------------------
    Private Function sCount(ByVal IN_利用者 As String, ByVal IN_生徒番号 As String) As Integer
        '--------------------------------------------------
        'SQL文字列の作成
        '--------------------------------------------------

        Dim I_kaishi As String      '開始年月日
        Dim I_syuuryou As String    '終了年月日

        Dim cmd As String
        Dim rd As SqlDataReader
        '--------------------------------------------------
        'SQLインスタンス定義
        '--------------------------------------------------
        Dim Cn As New SqlConnection
        Dim SQL As New SqlCommand
        Dim K_kaishimoji As String '// 条件文

        ' Counts loans still out (貸出中フラグ=1) for one user number whose Ｔ＿利用者 row has the given
        ' 利用者区分. The user type and number go in as parameters, and the year range is appended
        ' below as literal text.
        cmd = "SELECT Count(Ｔ＿貸出.貸出中フラグ) AS 貸出中フラグのカウント "
        cmd = cmd & "FROM Ｔ＿利用者 INNER JOIN Ｔ＿貸出 ON Ｔ＿利用者.利用者番号 = Ｔ＿貸出.生徒番号 "
        cmd = cmd & "WHERE (((Ｔ＿利用者.利用者区分)=@Riyousya) AND ((Ｔ＿貸出.生徒番号)=@SeitoNo) AND ((Ｔ＿貸出.貸出中フラグ)=1)) "

        '//条件文の作成


        K_kaishimoji = ""
        ' Picks the April-to-March year containing today. In January–March it starts on April 1 of
        ' the previous year, otherwise on April 1 of this year. For example, a run in February of
        ' year N gives N-1/04/01 to N/03/31, and one in May gives N/04/01 to N+1/03/31. Each bound
        ' already carries its own single quotes.
        Select Case Month(Now)
            Case 1 To 3
                I_kaishi = "'" + CStr(Year(DateAdd(DateInterval.Year, -1, Now))) + "/04/01" + "'"
                I_syuuryou = "'" + CStr(Year(Now)) + "/03/31" + "'"

            Case 4 To 12
                I_kaishi = "'" + CStr(Year(Now)) + "/04/01" + "'"
                I_syuuryou = "'" + CStr(Year(Now) + 1) + "/03/31" + "'"

        End Select

        ' Wrapping the already-quoted bounds in quotes again yields doubled quotes such as
        ' ''N/04/01''. The Replace below collapses each pair to one, so BETWEEN receives plain
        ' quoted literals. K_kaishimoji is never empty here, so the If always runs.
        K_kaishimoji = " Ｔ＿貸出.貸出年月日 between '" & I_kaishi & "' and '" & I_syuuryou & "' "

        If K_kaishimoji <> "" Then
            '// 条件フィールドに使われていない文字の変換
            K_kaishimoji = Replace(K_kaishimoji, "''", "'")
        End If

        ' The date clause is ANDed after the parameterized conditions, so only loans lent within
        ' the current year are counted.
        cmd = cmd & "AND (" & K_kaishimoji & ") " & vbCrLf
        '--------------------------------------------------
        'カウント取得
        '--------------------------------------------------
        Try
            ' Uses a local connection from Str.GetServerConnection, so this count opens and closes
            ' independently of the shared Cn.
            Cn.ConnectionString = Str.GetServerConnection
            SQL.Connection = Cn
            SQL.CommandText = cmd
            SQL.Parameters.AddWithValue("@Riyousya", IN_利用者)
            SQL.Parameters.AddWithValue("@SeitoNo", IN_生徒番号)
            Cn.Open()
            rd = SQL.ExecuteReader

            ' A COUNT query returns one row, so the result is normally that count. Any exception
            ' shows a message box and returns 0, so the caller sees a failure as no loans.
            If Not rd.HasRows Then
                Return 0
            Else
                rd.Read()
                Return CInt(rd("貸出中フラグのカウント"))
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString & " :SerchKasidasiSassuu")
            Return 0
        Finally
            ' Finally closes the reader and the connection on every path, including the Returns
            ' inside Try.
            If Not rd Is Nothing Then rd.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function


    '--------------------------------------------------
    '貸出機関設定取得
    '--------------------------------------------------
    Private Function SerchRentalPeriod()
        '--------------------------------------------------
        'SQL文字列の作成
        '--------------------------------------------------
        Dim Cmd As String           'SQL
        ' Checks whether the guest in txt_GuestCode, or the class when the code is 0, has loans
        ' still out whose due date is before today within the current year. The configured flag
        ' then decides whether to continue, warn or block. True lets processing go on; False stops
        ' it with focus back on the input box. An empty code, a code starting with "F", or an
        ' unmatched flag value ends without a Return and yields Nothing.
        Dim ZCmd As String          '存在チェック用

        Dim I_kaishi As String      '開始年月日
        Dim I_syuuryou As String    '終了年月日

        Dim rd As SqlDataReader
        '--------------------------------------------------
        'SQLインスタンス定義
        '--------------------------------------------------
        Dim K_kaishimoji As String '// 条件文

        '2008-05-26 1506
        '返却予定日が今日より前で
        '対象が個人の場合（0以外）
        If Len(txt_GuestCode.Text) > 0 Then
            '2008-05-26 1548
            'Excelから入力された場合の対処
            If txt_GuestCode.Text.Substring(0, 1) <> "F" Then
                '利用者選択の有無
                If CDbl(txt_GuestCode.Text) = 0 Then
                    'クラスの場合
                    Cmd = "SELECT Ｔ＿貸出.返却予定日 "    '
                    ' Class loans are stored with 生徒番号 0 and matched by the 学科/学年/クラス labels. The
                    ' CDbl test above is outside the Try, so a non-numeric code raises to the
                    ' caller.
                    Cmd = Cmd & "FROM Ｔ＿貸出 "
                    Cmd = Cmd & "WHERE Ｔ＿貸出.生徒番号 = " & 0 & " "
                    Cmd = Cmd & "And Ｔ＿貸出.学科 = @Gakka "
                    Cmd = Cmd & " And Ｔ＿貸出.学年 = "
                    Cmd = Cmd & "@Gakunen "
                    Cmd = Cmd & " And Ｔ＿貸出.クラス = @Class "
                    Cmd = Cmd & "And Ｔ＿貸出.返却予定日 < '"
                    ' Today is embedded as yyyy/MM/dd text and compared with <, so a loan due
                    ' today is not counted as overdue.
                    Cmd = Cmd & Format(Now, "yyyy/MM/dd")
                    Cmd = Cmd & "' And Ｔ＿貸出.貸出中フラグ = 1 "
                Else
                    '個人の場合
                    Cmd = "SELECT Ｔ＿貸出.返却予定日 "
                    ' Individual query, with the same overdue and still-out conditions, keyed by
                    ' the guest code parameter.
                    Cmd = Cmd & "FROM Ｔ＿貸出 "
                    Cmd = Cmd & "WHERE Ｔ＿貸出.生徒番号 = "
                    Cmd = Cmd & "@GuestCode "
                    Cmd = Cmd & "And Ｔ＿貸出.返却予定日 < '"
                    Cmd = Cmd & Format(Now, "yyyy/MM/dd")
                    Cmd = Cmd & "' And Ｔ＿貸出.貸出中フラグ = 1 "
                End If

                '//条件文の作成
                K_kaishimoji = ""
                ' Builds the same April–March range as sCount, with the same quote collapsing, so
                ' only loans lent this year are checked.
                Select Case Month(Now)
                    Case 1 To 3
                        I_kaishi = "'" + CStr(Year(DateAdd(DateInterval.Year, -1, Now))) + "/04/01" + "'"
                        I_syuuryou = "'" + CStr(Year(Now)) + "/03/31" + "'"

                    Case 4 To 12
                        I_kaishi = "'" + CStr(Year(Now)) + "/04/01" + "'"
                        I_syuuryou = "'" + CStr(Year(Now) + 1) + "/03/31" + "'"

                End Select

                K_kaishimoji = " Ｔ＿貸出.貸出年月日 between '" & I_kaishi & "' and '" & I_syuuryou & "' "

                If K_kaishimoji <> "" Then
                    '// 条件フィールドに使われていない文字の変換
                    K_kaishimoji = Replace(K_kaishimoji, "''", "'")
                End If

                ' GROUP BY collapses loans sharing a due date; the reader is only used to tell
                ' whether any overdue row exists.
                Cmd = Cmd & "AND (" & K_kaishimoji & ") " & vbCrLf

                Cmd = Cmd & "GROUP BY Ｔ＿貸出.返却予定日"
                Try
                    SQL.CommandText = Cmd
                    ' SQL is the form-wide command reused by other methods, so old parameters are
                    ' cleared first. All four are then added whichever query was built, and the
                    ' query text references only the ones it names.
                    SQL.Parameters.Clear()
                    SQL.Parameters.AddWithValue("@Gakka", lbl_Gakka.Text)
                    SQL.Parameters.AddWithValue("@Gakunen", lbl_Gakunen.Text)
                    SQL.Parameters.AddWithValue("@Class", lbl_Class.Text)
                    SQL.Parameters.AddWithValue("@GuestCode", txt_GuestCode.Text)
                    If Cn Is Nothing Then
                        If Cn.State = ConnectionState.Closed Then
                            Cn.ConnectionString = m_Connection
                            SQL.Connection = Cn
                            Cn.Open()
                        End If
                    Else
                        ' Cn is the form-wide connection. When it is closed, it is pointed at
                        ' m_Connection and opened; when it is already open, it is reused as is.
                        If Cn.State = ConnectionState.Closed Then
                            Cn.ConnectionString = m_Connection
                            SQL.Connection = Cn
                            Cn.Open()
                        Else
                            SQL.Connection = Cn
                        End If
                    End If
                    rd = SQL.ExecuteReader

                    ' MEErrar's string result is read as a Boolean. With no overdue rows and a
                    ' result that parses as False, the check passes at once with True. If the
                    ' result is empty or True, the flag logic below still runs even without
                    ' overdue rows.
                    ZCmd = MEErrar()
                    If rd.HasRows = False Then
                        If Len(ZCmd) > 0 Then
                            If CBool(ZCmd) = False Then
                                Return True
                            End If
                        End If
                    End If

                    'クラス貸出か
                    If txt_GuestCode.Text = "0" Then


                        ' For class loans, ClassRentalPeriodFlag chooses the reaction. Flag 0
                        ' continues silently, and 1 shows message 28 in color 3 and continues.
                        ' Flag 2 blocks with messages 29+27 in color 2 only when MEErrar gave
                        ' "True", otherwise it acts like 1. Flag 3 always blocks with messages
                        ' 28+27 in color 2. Blocking moves focus to txt_AllCode when it is
                        ' visible, otherwise to txt_GuestCode.
                        Select Case m_gBaseInfo.ClassRentalPeriodFlag
                            Case 0
                                Return True
                            Case 1
                                Mssage.Text = m_LOCAL_MSG(28)
                                Chenge_Color(3)
                                Return True
                            Case 2
                                If ZCmd = "True" Then
                                    Mssage.Text = m_LOCAL_MSG(29) & m_LOCAL_MSG(27)
                                    Chenge_Color(2)

                                    If txt_AllCode.Visible = True Then
                                        txt_AllCode.Focus()
                                    Else
                                        txt_GuestCode.Focus()
                                    End If

                                    Return False
                                Else
                                    Mssage.Text = m_LOCAL_MSG(28)
                                    Chenge_Color(3)
                                    Return True
                                End If
                            Case 3
                                Mssage.Text = m_LOCAL_MSG(28) & m_LOCAL_MSG(27)
                                Chenge_Color(2)

                                If txt_AllCode.Visible = True Then
                                    txt_AllCode.Focus()
                                Else
                                    txt_GuestCode.Focus()
                                End If

                                Return False
                        End Select
                        ' Any other class flag value leaves here and returns Nothing, and a class
                        ' loan never reaches the guest-type switch below.
                        Exit Function
                    End If

                    ' Non-class guests of type 0 or 1 use RentalPeriodFlag_Stu, and type 2 uses
                    ' RentalPeriodFlag_Sta. Each uses the same 0–3 scheme as the class flag; any
                    ' other guest type returns Nothing.
                    Select Case m_strGuestType
                        Case 0, 1
                            Select Case m_gBaseInfo.gRentlPeriodFlag.RentalPeriodFlag_Stu
                                Case 0
                                    Return True
                                Case 1
                                    Mssage.Text = m_LOCAL_MSG(28)
                                    Chenge_Color(3)
                                    Return True
                                Case 2
                                    If ZCmd = "True" Then
                                        Mssage.Text = m_LOCAL_MSG(29) & m_LOCAL_MSG(27)
                                        Chenge_Color(2)

                                        If txt_AllCode.Visible = True Then
                                            txt_AllCode.Focus()
                                        Else
                                            txt_GuestCode.Focus()
                                        End If

                                        Return False
                                    Else
                                        Mssage.Text = m_LOCAL_MSG(28)
                                        Chenge_Color(3)
                                        Return True
                                    End If
                                Case 3
                                    Mssage.Text = m_LOCAL_MSG(28) & m_LOCAL_MSG(27)
                                    Chenge_Color(2)

                                    If txt_AllCode.Visible = True Then
                                        txt_AllCode.Focus()
                                    Else
                                        txt_GuestCode.Focus()
                                    End If

                                    Return False
                            End Select

                        Case 2
                            Select Case m_gBaseInfo.gRentlPeriodFlag.RentalPeriodFlag_Sta
                                Case 0
                                    Return True
                                Case 1
                                    Mssage.Text = m_LOCAL_MSG(28)
                                    Chenge_Color(3)
                                    Return True
                                Case 2
                                    If ZCmd = "True" Then
                                        Mssage.Text = m_LOCAL_MSG(29) & m_LOCAL_MSG(27)
                                        Chenge_Color(2)

                                        If txt_AllCode.Visible = True Then
                                            txt_AllCode.Focus()
                                        Else
                                            txt_GuestCode.Focus()
                                        End If

                                        Return False
                                    Else
                                        Mssage.Text = m_LOCAL_MSG(28)
                                        Chenge_Color(3)
                                        Return True
                                    End If
                                Case 3
                                    Mssage.Text = m_LOCAL_MSG(28) & m_LOCAL_MSG(27)
                                    Chenge_Color(2)

                                    If txt_AllCode.Visible = True Then
                                        txt_AllCode.Focus()
                                    Else
                                        txt_GuestCode.Focus()
                                    End If

                                    Return False
                            End Select
                    End Select
                Catch ex As Exception
                    ' On any exception, the text is appended with a timestamp to SPJr_ERR.txt in
                    ' the application folder, using the system default encoding. False is
                    ' returned, so the caller stops processing.
                    Cmd = vbCrLf & vbCrLf & Now() & ":" & ex.ToString & " :SerchKasidasikikan"
                    Dim sw As New StreamWriter(Application.StartupPath + "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
                    sw.Write(Cmd)
                    sw.Close()

                    If Not rd Is Nothing Then rd.Close()
                    If Cn.State = ConnectionState.Open Then Cn.Close()
                    Return False
                Finally
                    ' Finally also runs after every Return above. The shared reader and connection
                    ' are closed, and the shared command's parameters cleared, before the next
                    ' method uses them.
                    If Not rd Is Nothing Then rd.Close()
                    If Cn.State = ConnectionState.Open Then Cn.Close()
                    If Not SQL Is Nothing Then SQL.Parameters.Clear()

                End Try
            End If

        End If

    End Function


    '--------------------------------------------------
    '選択された図書の返却処理
    '(すでに返却予定日を過ぎている場合
    '警告する)
    '返却を作成(許容の図書)
    '
    '返却した図書で予約がある場合メッセージ出す
    '--------------------------------------------------
    Private Function DataSetHenkyaku(ByVal BookNo As Double)
        ' Marks one book (登録番号 = BookNo) as returned on the shared Cn, refreshes the result labels
        ' and the returned count, and warns when PeriodError reports the book. kikan and yoteibi
        ' are only set in that case.
        Dim kikan As Integer
        Dim yoteibi As String
        Dim Busyon As Integer '// 0=No 1=YES

        Dim setubi As String = " "

        '--------------------------------------------------
        'データセット作成
        '--------------------------------------------------
        Dim tmp As New DataSet("返却中")
        Dim tmpX1 As Integer = Environment.TickCount
        Dim tmpX2 As Integer = Environment.TickCount
        ' Cn is a form-level field left closed by other methods' Finally blocks, so it is reopened
        ' here before the update.
        If Cn.State = ConnectionState.Closed Then
            Cn.ConnectionString = m_Connection
            SQL.Connection = Cn
            'connectionはｸﾗｽ変数なので毎回開いてあげないとならない
            Cn.Open()
        End If

        '// 事前に返却処理が必要な資料かを調べる 2010-11-18 追加
        If m_clsResql.PeriodError(BookNo, m_Connection) = False Then
            ' PeriodError is used two ways. False means no warning; otherwise it is called a
            ' second time and converted with CInt to the day count shown as +N日, and Return_D
            ' supplies the due date for the message.
            Busyon = 0
        Else
            Busyon = 1
            '返却期間をセット
            '2008-06-16
            '1506返却期間を超えて返却処理を行うとエラーになる
            kikan = CInt(m_clsResql.PeriodError(BookNo, m_Connection))
            '返却予定日をセット
            '2008-06-03 1325
            yoteibi = m_clsResql.Return_D(BookNo)

        End If

        ' Debug timing output only. tmpX2 is reset after each stage, and tmpX1 times the whole
        ' call in Finally.
        System.Diagnostics.Debug.WriteLine("DataSetHenkyaku1 ：" & (Environment.TickCount - tmpX2).ToString & "ミリ秒")
        tmpX2 = Environment.TickCount

        '--------------------------------------------------
        '返却フラグ更新(DB)
        '--------------------------------------------------
        ' UPDATE Ｔ＿貸出 SET Ｔ＿貸出.貸出中フラグ = 0, Ｔ＿貸出.返却年月日 = '2005/05/25' WHERE Ｔ＿貸出.登録番号 = 12;
        Try

            '日付もいる
            Dim Sql_String As String

            ' The WHERE keeps 貸出中フラグ=1, so calling this for a book that is not out changes no rows
            ' and raises no error. The return date comes from @Nitiji, and Nothing in Nitiji_K is
            ' sent as an empty string.
            Sql_String = "UPDATE Ｔ＿貸出 SET Ｔ＿貸出.貸出中フラグ = 0, Ｔ＿貸出.返却年月日 = "
            Sql_String = Sql_String & "@Nitiji "
            Sql_String = Sql_String & "WHERE Ｔ＿貸出.貸出中フラグ=1 AND Ｔ＿貸出.登録番号="
            Sql_String = Sql_String & BookNo

            Dim name_data As SqlDataAdapter = New SqlDataAdapter(Sql_String, Cn)
            name_data.SelectCommand.Parameters.AddWithValue("@Nitiji", If(Nitiji_K, ""))
            ' Fill executes the UPDATE. It returns no result set, so tmp stays empty and only
            ' serves to run the command through the adapter.
            name_data.Fill(tmp, "返却中")

            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                'connectionはｸﾗｽ変数なので毎回開いてあげないとならない
                Cn.Open()
            End If

            '取消
            If Flg_Cancel = 1 Then
                btu_Torikesi.Enabled = True
            End If

            '成功
            If m_gBaseInfo.Information_Protect = True Then
                'ラベル：利用者名
                lbl_Simei.Text = "********"
                'ラベル：図書名
                lbl_siryoumei.Text = "***************"
                'さんが
                lbl1.Text = "さんが"
                ' With Information_Protect on, the name and title are masked, and m_strBeforeSimei
                ' keeps the mask too.
                m_strBeforeSimei = "********"
            Else
                ' A class loan is recognized by the fixed text in txt_Simei and shown unchanged.
                If txt_Simei.Text = "*クラス貸出*" Then
                    lbl_Simei.Text = "*クラス貸出*"
                    m_strBeforeSimei = "*クラス貸出*"
                Else
                    'ラベル：利用者名
                    lbl_Simei.Text = txt_Simei.Text
                    lbl_Simei.Text = m_strBeforeSimei
                    m_strBeforeSimei = lbl_Simei.Text
                End If

                'さんが
                lbl1.Text = "さんが"
                'ラベル：図書名
                lbl_siryoumei.Text = lbl_BookName.Text

            End If

            ' When Busyon is 1, the warning in Mssage is message 30, the due date and the day
            ' count. For example, kikan 3 gives "<message 30> <due date> +3日", highlighted with
            ' Chenge_Color(3). Both paths show message 12 in lbl_action.
            If Busyon = 0 Then
                'ラベル：実施
                lbl_action.Text = m_LOCAL_MSG(12)
            Else
                Mssage.Text = ""
                Mssage.Text = m_LOCAL_MSG(30) & setubi & yoteibi & setubi & "+" & kikan & "日"

                Chenge_Color(3)
                'ラベル：実施
                lbl_action.Text = m_LOCAL_MSG(12)
            End If

            '---------------------------------------------------------
            '基本操作クリア
            '図書のコード、図書名、学科のクリア
            txt_BooksCode.Text = ""
            ' Only the book fields are cleared; the guest code stays in place for the next book.
            lbl_BookName.Text = ""
            lbl_Seikyu.Text = ""
            '---------------------------------------------------------
            m_strBeforeGuest = txt_GuestCode.Text
            '現在の日にちを入れておく
            m_strBeforeSyoribi = Nitiji_K
            ' The m_strBefore fields record the last processed guest, processing date and process
            ' label.
            m_strBeforeSyori = lbl_Proc.Text
            System.Diagnostics.Debug.WriteLine("DataSetHenkyaku2 ：" & (Environment.TickCount - tmpX2).ToString & "ミリ秒")
            tmpX2 = Environment.TickCount
            ' Refreshes the returned-count box with thousands separators, e.g. 1234 becomes
            ' "1,234".
            txt_Return.Text = Format(getReturnDataCount(Nothing), _
                                         "#,##0")
            System.Diagnostics.Debug.WriteLine("DataSetHenkyaku3 ：" & (Environment.TickCount - tmpX2).ToString & "ミリ秒")
            tmpX2 = Environment.TickCount
            ' Focus returns to the combined code box when it is shown, otherwise to the book code
            ' box.
            If txt_AllCode.Visible = True Then
                txt_AllCode.Focus()
            Else
                txt_BooksCode.Focus()
            End If

        Catch ex As Exception
            Dim str As String
            ' Errors are appended to SPJr_ERR.txt and not rethrown; the function gives the caller
            ' no success or failure value.
            str = vbCrLf & vbCrLf & Now() & ":" & ex.ToString & " :DataSetHenkyaku"
            Dim sw As New StreamWriter(Application.StartupPath + "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(str)
            sw.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        Finally
            If Cn.State = ConnectionState.Open Then Cn.Close()
            System.Diagnostics.Debug.WriteLine("DataSetHenkyaku ：" & (Environment.TickCount - tmpX1).ToString & "ミリ秒")

        End Try


    End Function
    '----------------------------------------------------------------------
    'ALL ParaPara においては、行番号による返却要求だけだったので
    '本体の返却を真似て作成する
    '----------------------------------------------------------------------
    Private Function DataSetJidouHenkyaku(ByVal BookNo As Double)

        ' Returns a book by number like DataSetHenkyaku, but uses its own connection from
        ' GetServerConnection and writes today's date as a literal. It has no PeriodError check,
        ' no label update and no Try, so exceptions reach the caller.
        Dim puraCn As New SqlClient.SqlConnection
        puraCn.ConnectionString = GetServerConnection()

        Dim Sql_String As String
        '--------------------------------------------------
        'データセット作成
        '--------------------------------------------------
        Dim tmp As New DataSet("返却中")
        '--------------------------------------------------
        '返却フラグ更新(DB)
        '--------------------------------------------------
        ' UPDATE Ｔ＿貸出 SET Ｔ＿貸出.貸出中フラグ = 0, Ｔ＿貸出.返却年月日 = '2005/05/25' WHERE Ｔ＿貸出.登録番号 = 12;
        Sql_String = "UPDATE Ｔ＿貸出 SET Ｔ＿貸出.貸出中フラグ = 0, Ｔ＿貸出.返却年月日 = '"
        Sql_String = Sql_String & Format(Now, "yyyy/MM/dd") & "' "
        Sql_String = Sql_String & "WHERE Ｔ＿貸出.貸出中フラグ=1 AND Ｔ＿貸出.登録番号="
        Sql_String = Sql_String & BookNo

        Dim name_data As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(Sql_String, puraCn)
        ' The connection is still closed when Fill is called, so Fill opens it and closes it again
        ' itself. The Close below has nothing left to close.
        name_data.Fill(tmp, "返却中")

        puraCn.Close()

        '取消
        If Flg_Cancel = 1 Then
            btu_Torikesi.Enabled = True
        End If

        m_strBeforeGuest = txt_GuestCode.Text
        m_strBeforeSyoribi = Format(Now, "yyyy/MM/dd")
        ' Unlike DataSetHenkyaku, this also records the book code in m_strBeforeBookNo, and the
        ' stored processing date is today rather than Nitiji_K.
        m_strBeforeBookNo = txt_BooksCode.Text
        m_strBeforeSyori = lbl_Proc.Text
        txt_Return.Text = Format(getReturnDataCount(Nothing), _
                                     "#,##0")
    End Function

    '--------------------------------------------------
    '利用者／学科取得
    '--------------------------------------------------
    Private Function GetRiyouysa(ByVal BookNo As Double)
        ' Finds who holds a book that is still out, using the shared SQL and Cn, and loads the
        ' borrower into the form. txt_GuestCode is always set, and lbl_Gakka too for class loans
        ' (生徒番号 0). Returns True when a row is found, and False when none is found or on error.
        Dim Cmd As String
        Dim rd As SqlDataReader
        '--------------------------------------------------
        'SQL文字列の作成
        '--------------------------------------------------
        Cmd = "SELECT Ｔ＿貸出.生徒番号, Ｔ＿貸出.学科, Ｔ＿貸出.学年,  Ｔ＿貸出.クラス "
        Cmd = Cmd & "FROM Ｔ＿貸出 "
        ' Grouping by every selected column plus 登録番号 and the flag, with the filter in HAVING,
        ' gives one row per distinct borrower combination for this book; only the first row read
        ' is used.
        Cmd = Cmd & "GROUP BY Ｔ＿貸出.登録番号, Ｔ＿貸出.生徒番号, Ｔ＿貸出.貸出中フラグ, Ｔ＿貸出.学科, Ｔ＿貸出.学年, Ｔ＿貸出.クラス "
        Cmd = Cmd & "HAVING Ｔ＿貸出.登録番号=" & BookNo & " AND Ｔ＿貸出.貸出中フラグ=1"
        Try
            SQL.CommandText = Cmd
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                'connectionはｸﾗｽ変数なので毎回開いてあげないとならない
                Cn.Open()
            End If
            ' When no row comes back, False is returned and Finally still closes the reader and
            ' Cn.
            rd = SQL.ExecuteReader

            If rd.HasRows = False Then
                'データなし
                Return False
            End If

            rd.Read()

            '生徒番号が0なら
            If CStr(rd("生徒番号")) = 0 Then
                lbl_Gakka.Text = rd("学科")
                m_strBeforeGakka = lbl_Gakka.Text
            End If

            txt_GuestCode.Text = rd("生徒番号")
            m_strBeforeGuest = txt_GuestCode.Text
            Return True

        Catch ex As Exception
            Dim str As String
            str = vbCrLf & vbCrLf & Now() & ":" & ex.ToString & " :GetRiyouysa"
            Dim sw As New StreamWriter(Application.StartupPath + "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(str)
            sw.Close()

            If Not rd Is Nothing Then rd.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()

            Return False
        Finally
            If Not rd Is Nothing Then rd.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

    End Function

    '--------------------------------------------------------------
    '許容図書の可能日読み込み
    '--------------------------------------------------------------
    Private Function Henkyaku_K(ByVal BookNo As Double)
        ' Reads the still-out loan row for BookNo through the second connection Cn2 and a fresh
        ' SQL2 command, leaving the shared Cn and SQL untouched. Class loans fill lbl_Gakunen and
        ' lbl_Class, and others set txt_GuestCode. True when found, False when not found or on
        ' error.
        Dim Cmd As String
        Dim rd As SqlDataReader
        '--------------------------------------------------
        'SQL文字列の作成
        '--------------------------------------------------
        Cmd = "SELECT "
        Cmd = Cmd & "* "
        Cmd = Cmd & "FROM Ｔ＿貸出 "
        Cmd = Cmd & "WHERE 登録番号=" & BookNo & " "
        Cmd = Cmd & "AND 貸出中フラグ=1"

        '--------------------------------------------------
        'データセットオブジェクト作成
        '--------------------------------------------------
        Try
            ' Cn2 gets its connection string and is opened on every call, then closed in Finally.
            ' It must be closed on entry, because setting ConnectionString on an open connection
            ' throws, which the Catch would log.
            Cn2.ConnectionString = m_Connection_Kanendo
            SQL2 = Cn2.CreateCommand
            SQL2.CommandText = Cmd
            'connectionはｸﾗｽ変数なので毎回開いてあげないとならない
            Cn2.Open()
            rd = SQL2.ExecuteReader

            If rd.HasRows = False Then
                'データなし
                Return False
            End If

            rd.Read()

            '生徒番号が0なら
            If CStr(rd("生徒番号")) = 0 Then
                lbl_Gakunen.Text = rd("学年")
                lbl_Class.Text = rd("クラス")
            Else
                txt_GuestCode.Text = rd("生徒番号")
            End If
            Return True

        Catch ex As Exception
            Dim str As String
            str = vbCrLf & vbCrLf & Now() & ":" & ex.ToString & " :Henkyaku_K"
            Dim sw As New StreamWriter(Application.StartupPath + "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(str)
            sw.Close()

            If Not rd Is Nothing Then rd.Close()
            If Cn2.State = ConnectionState.Open Then Cn2.Close()

            Return False
        Finally
            If Not rd Is Nothing Then rd.Close()
            If Cn2.State = ConnectionState.Open Then Cn2.Close()

        End Try

    End Function

    ''' <summary>
    ''' Returns True only when every character of Value takes one byte in Shift_JIS, checking one
    ''' character at a time with 1-based Mid. An empty string returns False. For example, "ABC"
    ''' gives True, and "Aあ" gives False at the second character. The loop rejects only characters
    ''' that encode to exactly two bytes.
    ''' </summary>
    Private Function IsHalf(ByVal Value As String) As Boolean

        Dim I As Long
        Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")

        If Len(Value) = 0 Then Return False

        '文字列なかの文字を１つずつバイト数を調べる
        '1バイト以外の文字があったらおしまい
        For I = 1 To Len(Value)
            If sjisEnc.GetByteCount(Mid(Value, CInt(I), 1)) = 2 Then
                Return False
            End If
        Next I

        Return True
    End Function

    ''' <summary>
    ''' Mirror test: True only when no character encodes to a single Shift_JIS byte, e.g. "ＡＢ" is
    ''' True and "Ａb" is False. Empty input also returns False, so IsHalf and IsFull are both False
    ''' for "" and for mixed strings.
    ''' </summary>
    Private Function IsFull(ByVal Value As String) As Boolean

        Dim I As Long
        Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")

        If Len(Value) = 0 Then Return False

        '文字列なかの文字を１つずつバイト数を調べる
        '2バイト以外の文字があったらおしまい
        For I = 1 To Len(Value)
            If sjisEnc.GetByteCount(Mid(Value, CInt(I), 1)) = 1 Then
                Return False
            End If
        Next I

        Return True
    End Function
End Class

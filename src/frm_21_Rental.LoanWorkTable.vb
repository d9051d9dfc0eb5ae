' Builds the rental form's loan status work tables from the SQL Server loan, book and book detail
' tables, and undoes a loan or a return. CreateRental_WK1 reads loans lent in the current
' April-to-March fiscal year. It selects them by student number, or by department, grade and class
' when the guest code is "0". It fills m_tblRental_WK1 with a status mark and a status code, and
' counts overdue, unreturned and total loans in form fields. CreateRental_WK1_Kanendo appends
' loans from before this fiscal year that are still out into m_tblRental_Kanendo. Hensyu_Kasidasi
' deletes or reopens one loan row. Failures in the two builders are appended to SPJr_ERR.txt.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports Microsoft.VisualBasic

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    '--- ADO変数
    '--- 基本情報
    '--- 取消使用の設定

    '貸出状況関連
    '--- テーブル



    '/-------------------------------------------------------------------------------
    '/   [機能]  個人貸出状況ワークテーブル作成(SQLServer)
    '/   [IN ]   なし
    '/   [OUT]   個人貸出状況ワークテーブル
    '/-------------------------------------------------------------------------------
    Private Sub CreateRental_WK1()

        Dim strSQL As String
        Dim myReader As SqlDataReader
        Dim iCnt As Integer = 0
        Dim iKensu As Integer = 0
        ' Holds a tick count for timing; it is reset just before the reader runs, so the logged
        ' time covers only reading and loading rows.
        Dim time As Integer = Environment.TickCount
        Dim iTime As Integer
        Dim INSTUDENTNO2 As Double

        ' The student number is held as a Double and concatenated straight into the WHERE clause
        ' below. Only the rows of m_tblRental_WK1 are cleared, so its existing columns must match
        ' the 9- or 10-value arrays added in the loop.
        INSTUDENTNO2 = INSTUDENTNO

        '// 個人貸出状況ワークテーブルをクリアする。
        m_tblRental_WK1.Rows.Clear()

        '--- StrSQL作成
        strSQL = "SELECT "
        ' The masked literal keeps the alias 書名, so the reader code below reads the same column
        ' name whether or not titles are hidden.
        If m_gBaseInfo.Information_Protect Then
            strSQL &= "'**************' AS 書名, "
        Else
            strSQL &= "Ｔ＿図書詳細.書名, "
        End If
        strSQL &= "Ｔ＿貸出.登録番号, "
        strSQL &= "Ｔ＿貸出.貸出年月日, "
        strSQL &= "Ｔ＿貸出.返却予定日, "
        strSQL &= "T＿貸出.貸出中フラグ, "
        strSQL &= "Ｔ＿貸出.返却年月日, "
        strSQL &= "Ｔ＿図書.請求番号, "
        strSQL &= "Ｔ＿図書.媒体種別CD "
        ' These image columns are selected only while Group_Code is visible. The rows built below
        ' take their image paths from ImagePath directly, not from these columns.
        If Group_Code.Visible = True Then
            strSQL &= ",(@ImagePath + 'en.jpg') AS 延長 "
            strSQL &= ",(@ImagePath + 'tori.jpg') AS 取消 "
        End If
        strSQL &= "FROM (Ｔ＿貸出 "
        strSQL &= "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) "
        strSQL &= "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "

        Dim StrHenkyaku As String = ""
        Dim StrHenkyaku_Fmr As String       '返却予定期間
        Dim StrHenkyaku_To As String        '返却予定期間

        ' Picks the fiscal year containing today, April 1 to March 31. For month 2 of year Y the
        ' range is Y-1/04/01 to Y/03/31. For month 5 of year Y it is Y/04/01 to Y+1/03/31.
        Select Case Month(Now)
            Case 1 To 3
                ' Each bound already carries its own single quotes.
                StrHenkyaku_Fmr = "'" & Year(DateAdd(DateInterval.Year, -1, Now)) & "/04/01'"
                StrHenkyaku_To = "'" & Year(Now) & "/03/31'"
            Case 4 To 12
                StrHenkyaku_Fmr = "'" & Year(Now) & "/04/01'"
                StrHenkyaku_To = "'" & Year(Now) + 1 & "/03/31'"
        End Select

        ' Quoting the bounds a second time produces doubled quotes such as ''Y/04/01''. The
        ' Replace that follows collapses them back to single quotes before the text is appended.
        StrHenkyaku = " Ｔ＿貸出.貸出年月日 between '" & StrHenkyaku_Fmr & "' and '" & StrHenkyaku_To & "' "

        '--- 貸出期間チェック
        If StrHenkyaku <> "" Then StrHenkyaku = Replace(StrHenkyaku, "''", "'")
        '--- 絞込み条件(生徒名)
        If txt_GuestCode.Text <> "0" Then
            ' A nonzero guest code filters by that student only. Otherwise the query takes group
            ' loans, stored with student number 0, that match the department, grade and class
            ' label texts bound as parameters.
            strSQL &= "Where Ｔ＿貸出.生徒番号=" & INSTUDENTNO2 & " "
        Else
            strSQL = strSQL & "Where Ｔ＿貸出.生徒番号=0 AND Ｔ＿貸出.学科=@Gakka AND Ｔ＿貸出.学年=@Gakunen AND Ｔ＿貸出.クラス=@Class "
        End If
        ' StrHenkyaku starts with a space, so it joins either WHERE branch cleanly. The ORDER BY
        ' that follows puts rows with flag 0 before flag 1, then sorts by due date newest first;
        ' the 36-row cap on returned loans relies on this order.
        strSQL &= "AND" & StrHenkyaku

        '--- 貸出中日付降順
        strSQL &= "ORDER BY Ｔ＿貸出.貸出中フラグ ASC, Ｔ＿貸出.返却予定日 DESC, Ｔ＿貸出.貸出年月日 DESC, Ｔ＿貸出.登録番号 ASC "


        Try
            ' The command is created from Cn and then gets all four parameters, even when the
            ' chosen WHERE branch uses only @ImagePath.
            SQL = Cn.CreateCommand()
            SQL.CommandText = strSQL
            SQL.Parameters.Add(New SqlParameter("@ImagePath", ImagePath & ""))
            SQL.Parameters.Add(New SqlParameter("@Gakka", Me.lbl_Gakka.Text))
            SQL.Parameters.Add(New SqlParameter("@Gakunen", Me.lbl_Gakunen.Text))
            SQL.Parameters.Add(New SqlParameter("@Class", Me.lbl_Class.Text))
            If Cn Is Nothing Then
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = m_Connection
                    SQL.Connection() = Cn
                    Cn.Open()
                End If

            Else
                ' The shared connection is opened only if it is closed. The Finally block closes
                ' it again after the rows are read.
                If Cn.State = ConnectionState.Closed Then
                    SQL.Connection() = Cn
                    Cn.Open()
                Else
                    SQL.Connection() = Cn
                End If
            End If

            time = Environment.TickCount

            myReader = SQL.ExecuteReader()

            ' Each row is classified by its on-loan flag and by its due date against today. Both
            ' dates go through Format "yyyy/MM/dd" and CDate, which drops the time of day so the
            ' comparison is by whole days.
            Do While myReader.Read()

                '--- 全て返却しているか
                If myReader("貸出中フラグ") = True Then
                    '--- 全て返却はしていない
                    If Flg_Cancel = 1 Then
                        ' With Flg_Cancel = 1 each row has 10 values, including the cancel image;
                        ' the Else branch adds 9 without it. Status codes are 1 for overdue (×), 3
                        ' for due later (△), 4 for due today (△) and 5 for returned (○).
                        Dim dteHenkyaku As Date

                        dteHenkyaku = CDate(Format(myReader("返却予定日"), "yyyy/MM/dd"))

                        '. 期日チェック
                        If dteHenkyaku < CDate(Format(Now, "yyyy/MM/dd")) Then
                            '- 期日超過
                            If m_gBaseInfo.RentalResultsIndication < 2 Then
                                ' Rows are listed only while RentalResultsIndication is below 2,
                                ' but the counters below are updated either way. With a setting of
                                ' 2, an overdue loan is counted but not shown.
                                m_tblRental_WK1.Rows.Add(New Object() {CStr(myReader("書名")), CStr(myReader("登録番号")), CStr(myReader("貸出年月日")), CStr(myReader("返却予定日")), "×", myReader("返却年月日").ToString, myReader("請求番号").ToString, ImagePath & "en.jpg", ImagePath & "tori.jpg", 1})
                                ' AcceptChanges after each add leaves every row in the Unchanged
                                ' state.
                                m_tblRental_WK1.AcceptChanges()
                            End If
                            ' m_iEntai counts overdue loans. It is not reset in this method, so it
                            ' accumulates across calls unless reset elsewhere.
                            m_iEntai = m_iEntai + 1         '*2005/01/08 Add
                        Else
                            If dteHenkyaku > CDate(Format(Now, "yyyy/MM/dd")) Then
                                '- 期日未経過
                                If m_gBaseInfo.RentalResultsIndication < 2 Then
                                    m_tblRental_WK1.Rows.Add(New Object() {CStr(myReader("書名")), CStr(myReader("登録番号")), CStr(myReader("貸出年月日")), CStr(myReader("返却予定日")), "△", myReader("返却年月日").ToString, myReader("請求番号").ToString, ImagePath & "en.jpg", ImagePath & "tori.jpg", 3})
                                    m_tblRental_WK1.AcceptChanges()
                                End If
                                ' m_iKojinMihenkyaku counts loans still out and not yet overdue,
                                ' including those due today.
                                m_iKojinMihenkyaku = m_iKojinMihenkyaku + 1
                            Else
                                '. 期日当日
                                If dteHenkyaku = CDate(Format(Now, "yyyy/MM/dd")) Then
                                    '- 期日未経過
                                    If m_gBaseInfo.RentalResultsIndication < 2 Then
                                        m_tblRental_WK1.Rows.Add(New Object() {CStr(myReader("書名")), CStr(myReader("登録番号")), CStr(myReader("貸出年月日")), CStr(myReader("返却予定日")), "△", myReader("返却年月日").ToString, myReader("請求番号").ToString, ImagePath & "en.jpg", ImagePath & "tori.jpg", 4})
                                        m_tblRental_WK1.AcceptChanges()
                                    End If
                                    m_iKojinMihenkyaku = m_iKojinMihenkyaku + 1
                                End If
                            End If

                        End If
                    Else
                        ' Same classification as the branch above, but without the cancel column.
                        Dim dteHenkyaku As Date

                        dteHenkyaku = CDate(Format(myReader("返却予定日"), "yyyy/MM/dd"))

                        '. 期日チェック
                        If dteHenkyaku < CDate(Format(Now, "yyyy/MM/dd")) Then
                            '- 期日超過
                            If m_gBaseInfo.RentalResultsIndication < 2 Then
                                m_tblRental_WK1.Rows.Add(New Object() {CStr(myReader("書名")), CStr(myReader("登録番号")), CStr(myReader("貸出年月日")), CStr(myReader("返却予定日")), "×", myReader("返却年月日").ToString, myReader("請求番号").ToString, ImagePath & "en.jpg", 1})
                                m_tblRental_WK1.AcceptChanges()
                            End If
                            m_iEntai = m_iEntai + 1         '*2005/01/08 Add
                        Else
                            If dteHenkyaku > CDate(Format(Now, "yyyy/MM/dd")) Then
                                '- 期日未経過
                                If m_gBaseInfo.RentalResultsIndication < 2 Then
                                    m_tblRental_WK1.Rows.Add(New Object() {CStr(myReader("書名")), CStr(myReader("登録番号")), CStr(myReader("貸出年月日")), CStr(myReader("返却予定日")), "△", myReader("返却年月日").ToString, myReader("請求番号").ToString, ImagePath & "en.jpg", 3})
                                    m_tblRental_WK1.AcceptChanges()
                                End If
                                m_iKojinMihenkyaku = m_iKojinMihenkyaku + 1
                            Else
                                '. 期日当日
                                If dteHenkyaku = CDate(Format(Now, "yyyy/MM/dd")) Then
                                    '- 期日未経過
                                    If m_gBaseInfo.RentalResultsIndication < 2 Then
                                        m_tblRental_WK1.Rows.Add(New Object() {CStr(myReader("書名")), CStr(myReader("登録番号")), CStr(myReader("貸出年月日")), CStr(myReader("返却予定日")), "△", myReader("返却年月日").ToString, myReader("請求番号").ToString, ImagePath & "en.jpg", 4})
                                        m_tblRental_WK1.AcceptChanges()
                                    End If
                                    m_iKojinMihenkyaku = m_iKojinMihenkyaku + 1
                                End If
                            End If
                        End If
                    End If


                Else
                    '--- 全て返却している
                    If m_gBaseInfo.RentalResultsIndication = 1 Then
                        ' Returned loans are listed only when RentalResultsIndication is exactly
                        ' 1, and at most 36 of them (iCnt 0 to 35). Given the sort order, these
                        ' are the ones with the latest due dates. For example, with 40 returned
                        ' loans the last 4 read are not listed but are still counted.
                        If iCnt <= 35 Then
                            If Flg_Cancel = 1 Then
                                m_tblRental_WK1.Rows.Add(New Object() {CStr(myReader("書名")), CStr(myReader("登録番号")), CStr(myReader("貸出年月日")), CStr(myReader("返却予定日")), "○", myReader("返却年月日").ToString, myReader("請求番号").ToString, ImagePath & "en.jpg", ImagePath & "tori.jpg", 5})
                                m_tblRental_WK1.AcceptChanges()
                            Else
                                m_tblRental_WK1.Rows.Add(New Object() {CStr(myReader("書名")), CStr(myReader("登録番号")), CStr(myReader("貸出年月日")), CStr(myReader("返却予定日")), "○", myReader("返却年月日").ToString, myReader("請求番号").ToString, ImagePath & "en.jpg", 5})
                                m_tblRental_WK1.AcceptChanges()
                            End If
                            iCnt = iCnt + 1
                        End If
                    End If
                End If
                ' Counts every row read, whether it was listed or not.
                m_iKojinKasidasi = m_iKojinKasidasi + 1
            Loop
            myReader.Close()

            ' Elapsed milliseconds go only to debug output.
            iTime = Environment.TickCount - time
            Debug.WriteLine("CrRentalWK2 1：" & iTime.ToString & "ミリ秒")
            time = Environment.TickCount
        Catch ex As Exception
            '--- エラーファイル作成
            Dim ErrMsg As String
            Dim ErrWriter As StreamWriter

            ' The error is appended to SPJr_ERR.txt in the startup folder with the time and the
            ' method name, and is not rethrown. Rows added before the failure stay in the table.
            ErrMsg = vbCrLf & vbCrLf & Now & ":" & ex.ToString & " :CreateRental_WK1"
            ErrWriter = New StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            '--- エラーテキスト書き込み
            ErrWriter.Write(ErrMsg)
            '--- エラー書き込みクローズ
            ErrWriter.Close()

            '   /--------------------------------------------------
            '/   DB操作中のエラーのため、DBをクローズ
            '   \--------------------------------------------------
            If Not myReader Is Nothing Then myReader.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        Finally
            ' Also runs after a normal finish. myReader is still Nothing if the failure happened
            ' before ExecuteReader.
            If Not myReader Is Nothing Then myReader.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Adds loans from earlier fiscal years that are still out and were due before this fiscal
    ''' year's April 1, and counts each one as overdue.
    ''' </summary>
    Private Sub CreateRental_WK1_Kanendo()
        Dim strSQL As String
        Dim strHenkyakuJissekibi As String
        Dim strHenkyakuJissekiWhere As String
        Dim myReader As SqlDataReader
        Dim INSTUDENTNO2 As Double
        INSTUDENTNO2 = INSTUDENTNO

        ' Columns are built only on the first call. 取消 is included only if Flg_Cancel is 1 at that
        ' moment, and the row arrays below must match that layout. Rows are not cleared on later
        ' calls, so repeated calls append rows.
        If m_tblRental_Kanendo.Columns.Count = 0 Then
            m_tblRental_Kanendo.Clear()                 '// 個人貸出状況ワークテーブルをクリアする。
            m_tblRental_Kanendo.Columns.Clear()         '// カラムをクリア
            m_tblRental_Kanendo.Columns.Add(New System.Data.DataColumn("書名", GetType(System.String)))
            ' The registration number is typed Double, which matches the CDbl conversion when rows
            ' are added.
            m_tblRental_Kanendo.Columns.Add(New System.Data.DataColumn("登録番号", GetType(System.Double)))
            m_tblRental_Kanendo.Columns.Add(New System.Data.DataColumn("貸出年月日", GetType(System.String)))
            m_tblRental_Kanendo.Columns.Add(New System.Data.DataColumn("返却予定日", GetType(System.String)))
            m_tblRental_Kanendo.Columns.Add(New System.Data.DataColumn("貸出中フラグ", GetType(System.String)))
            m_tblRental_Kanendo.Columns.Add(New System.Data.DataColumn("返却年月日", GetType(System.String)))
            m_tblRental_Kanendo.Columns.Add(New System.Data.DataColumn("請求番号", GetType(System.String)))
            m_tblRental_Kanendo.Columns.Add(New System.Data.DataColumn("延長", GetType(System.String)))
            If Flg_Cancel = 1 Then
                m_tblRental_Kanendo.Columns.Add(New System.Data.DataColumn("取消", GetType(System.String)))
            End If
            m_tblRental_Kanendo.Columns.Add(New System.Data.DataColumn("状況_LONG", GetType(System.Int64)))
        End If

        '--- StrSQL作成
        strSQL = "SELECT "
        If m_gBaseInfo.Information_Protect Then
            strSQL &= "'**************' AS 書名, "
        Else
            ' ISNULL keeps CStr in the loop from meeting DBNull. The return date is left nullable
            ' and is converted with ToString instead.
            strSQL &= "ISNULL(Ｔ＿図書詳細.書名,'') AS 書名 , "
        End If
        strSQL &= "Ｔ＿貸出.登録番号, "
        strSQL &= "ISNULL(Ｔ＿貸出.貸出年月日,'')AS 貸出年月日, "
        strSQL &= "ISNULL(Ｔ＿貸出.返却予定日,'')AS 返却予定日, "
        ' Every selected row is overdue by the condition below, so the mark × and status code 0
        ' are constants here.
        strSQL &= "'×' AS 貸出フラグ, "
        strSQL &= "Ｔ＿貸出.返却年月日 AS 返却日 , "
        strSQL &= "ISNULL(Ｔ＿図書.請求番号,'') AS 請求番号, "
        strSQL &= "0 AS 状況_LONG "
        strSQL &= "FROM (Ｔ＿貸出 "
        strSQL &= "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) "
        strSQL &= "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "

        '--- 絞込み条件(生徒名)
        If txt_GuestCode.Text <> "0" Then
            ' Same individual or group filter as in CreateRental_WK1.
            strSQL = strSQL & "WHERE Ｔ＿貸出.生徒番号=" & INSTUDENTNO2 & " "
        Else
            strSQL = strSQL & "WHERE Ｔ＿貸出.生徒番号=0 AND Ｔ＿貸出.学科=@Gakka AND Ｔ＿貸出.学年=@Gakunen AND Ｔ＿貸出.クラス=@Class "
        End If

        strHenkyakuJissekiWhere = ""        ' 返却実績日

        ' Start of the current fiscal year: in January to March it is April 1 of the previous
        ' year.
        Select Case Month(Now)
            Case 1 To 3
                strHenkyakuJissekibi = "'" & Year(DateAdd(DateInterval.Year, -1, Now)) & "/04/01'"
            Case 4 To 12
                strHenkyakuJissekibi = "'" & Year(Now) & "/04/01'"
        End Select

        ' Keeps loans still flagged as out (flag 1) whose due date is before that start. The
        ' doubled quotes are collapsed by the Replace on the next line.
        strHenkyakuJissekiWhere = "Ｔ＿貸出.貸出中フラグ=1 AND Ｔ＿貸出.返却予定日 < '" & strHenkyakuJissekibi & "' "

        If strHenkyakuJissekiWhere <> "" Then strHenkyakuJissekiWhere = Replace(strHenkyakuJissekiWhere, "''", "'")
        strSQL = strSQL & " AND (" & strHenkyakuJissekiWhere & ") " & vbCrLf

        ' Every row has flag 1, so in practice the order is by return date, newest first.
        strSQL = strSQL & "ORDER BY T＿貸出.貸出中フラグ DESC ,Ｔ＿貸出.返却年月日 DESC"

        Try
            ' Uses the second connection Cn2 and command SQL2, so Cn and SQL are left for the
            ' other queries.
            SQL2 = Cn2.CreateCommand()

            SQL2.CommandText = strSQL
            SQL2.Parameters.Add(New SqlParameter("@Gakka", Me.lbl_Gakka.Text))
            SQL2.Parameters.Add(New SqlParameter("@Gakunen", Me.lbl_Gakunen.Text))
            SQL2.Parameters.Add(New SqlParameter("@Class", Me.lbl_Class.Text))

            If Cn2 Is Nothing Then
                If Cn2.State = ConnectionState.Closed Then
                    Cn2.ConnectionString = m_Connection
                    SQL2.Connection() = Cn2
                    Cn2.Open()
                End If

            Else
                ' The connection string is set again each time Cn2 has to be opened.
                If Cn2.State = ConnectionState.Closed Then
                    Cn2.ConnectionString = m_Connection
                    SQL2.Connection() = Cn2
                    Cn2.Open()
                Else
                    SQL2.Connection() = Cn2
                End If
            End If

            '----------------------------------------------------------
            'SQL実行 データテーブルに一括展開
            myReader = SQL2.ExecuteReader()

            ' Row values follow the column order built above, with status code 0 last.
            Do While myReader.Read()
                If Flg_Cancel = 1 Then
                    m_tblRental_Kanendo.Rows.Add(New Object() {CStr(myReader("書名")), CDbl(myReader("登録番号")), CStr(myReader("貸出年月日")), CStr(myReader("返却予定日")), CStr(myReader("貸出フラグ")), myReader("返却日").ToString, CStr(myReader("請求番号")), ImagePath & "en.jpg", ImagePath & "tori.jpg", 0})
                    m_tblRental_Kanendo.AcceptChanges()
                Else
                    m_tblRental_Kanendo.Rows.Add(New Object() {CStr(myReader("書名")), CDbl(myReader("登録番号")), CStr(myReader("貸出年月日")), CStr(myReader("返却予定日")), CStr(myReader("貸出フラグ")), myReader("返却日").ToString, CStr(myReader("請求番号")), ImagePath & "en.jpg", 0})
                    m_tblRental_Kanendo.AcceptChanges()
                End If
                ' Adds to the same overdue counter that CreateRental_WK1 increments.
                m_iEntai = m_iEntai + 1         '*2005/01/08 Add
            Loop

            ' Leaving from inside the Try still runs the Finally block, which closes the reader
            ' and Cn2.
            Exit Sub
        Catch ex As Exception
            Dim ErrMsg As String

            ' Logged to the same error file as the other builder, tagged with this method's name.
            ErrMsg = vbCrLf & vbCrLf & Now & ":" & ex.ToString & " :CreateRental_WK1_Kanendo"
            Dim ErrWriter As StreamWriter
            ErrWriter = New StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            ErrWriter.Write(ErrMsg)
            ErrWriter.Close()

            If Not myReader Is Nothing Then myReader.Close()
            If Cn2.State = ConnectionState.Open Then
                Cn2.Close()
            End If
        Finally

            If Not myReader Is Nothing Then myReader.Close()

            If Cn2.State = ConnectionState.Open Then
                Cn2.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' IN_Flag 1 deletes a loan row, which undoes a loan. IN_Flag 2 sets the row back to on loan
    ''' and clears its return date, which undoes a return. Rows are matched by book number, and by
    ''' lend date and due date formatted yyyy/MM/dd.
    ''' </summary>
    Private Function Hensyu_Kasidasi(ByVal IN_Flag As Integer, ByVal IN_RiyousyaNo As Double, ByVal IN_BookNo As Double, ByVal IN_HenkyakuYotei As DateTime, ByVal IN_Kasidasibi As DateTime, ByVal ROW_NO As Integer) As Object
        Dim strSQL As String

        ' Any runtime error jumps to PROC_ERR, which closes Cn and shows the message. Nothing is
        ' written to the error file.
        On Error GoTo PROC_ERR
        ' Cn is opened unconditionally, so it must be closed on entry; otherwise Open fails and
        ' control goes to PROC_ERR.
        Cn.ConnectionString = m_Connection
        SQL.Connection() = Cn
        Cn.Open()
        ' Clears parameters left on the shared command by earlier queries, such as those added in
        ' CreateRental_WK1.
        SQL.Parameters.Clear()

        Select Case IN_Flag
            Case 1
                '//-----------貸出----------//
                '//貸出キャンセル時

                If CDbl(CStr(IN_RiyousyaNo)) > 0 Then
                    strSQL = "DELETE FROM Ｔ＿貸出 "
                    strSQL = strSQL & "WHERE 生徒番号=" & IN_RiyousyaNo & " "
                    strSQL = strSQL & "AND 登録番号=" & IN_BookNo & " "
                    strSQL = strSQL & "AND 貸出年月日='" & Format(IN_Kasidasibi, "yyyy/MM/dd") & "'" & " " & "AND 返却予定日='" & Format(IN_HenkyakuYotei, "yyyy/MM/dd") & "'"
                Else
                    strSQL = "DELETE FROM Ｔ＿貸出 "
                    strSQL = strSQL & "WHERE 登録番号=" & (IN_BookNo) & " "
                    strSQL = strSQL & "AND 生徒番号=0 "
                    ' Each class field is matched by parameter when its label is not blank. A
                    ' blank department or class matches NULL or an empty string, but a blank grade
                    ' matches only NULL.
                    If Me.lbl_Gakka.Text.Trim = "" Then
                        strSQL = strSQL & "AND (学科 IS NULL OR 学科='') "
                    Else
                        strSQL = strSQL & "AND 学科=@Gakka "
                        SQL.Parameters.Add(New SqlParameter("@Gakka", Me.lbl_Gakka.Text.Trim))
                    End If

                    If Me.lbl_Gakunen.Text.Trim = "" Then
                        strSQL = strSQL & "AND 学年 IS NULL "
                    Else
                        strSQL = strSQL & "AND 学年=@Gakunen "
                        SQL.Parameters.Add(New SqlParameter("@Gakunen", Me.lbl_Gakunen.Text.Trim))
                    End If

                    If Me.lbl_Class.Text.Trim = "" Then
                        strSQL = strSQL & "AND (クラス IS NULL OR クラス='') "
                    Else
                        strSQL = strSQL & "AND クラス=@Class "
                        SQL.Parameters.Add(New SqlParameter("@Class", Me.lbl_Class.Text.Trim))
                    End If

                    strSQL = strSQL & "AND 貸出年月日='" & Format(IN_Kasidasibi, "yyyy/MM/dd") & "'" & " " & "AND 返却予定日='" & Format(IN_HenkyakuYotei, "yyyy/MM/dd") & "'"

                End If
                SQL.CommandText = strSQL
                SQL.ExecuteNonQuery()
                ' Parameters are cleared so the next use of SQL starts empty.
                SQL.Parameters.Clear()

            Case 2
                '//-----------返却----------//
                '//返却キャンセル時

                strSQL = "UPDATE Ｔ＿貸出 SET 貸出中フラグ=1,返却年月日=Null "
                strSQL = strSQL & "WHERE 返却予定日='" & Format(IN_HenkyakuYotei, "yyyy/MM/dd") & "'"
                strSQL = strSQL & " AND 生徒番号=" & IN_RiyousyaNo & " "
                strSQL = strSQL & "AND 登録番号=" & IN_BookNo & " "
                strSQL = strSQL & "AND 貸出年月日='" & Format(IN_Kasidasibi, "yyyy/MM/dd") & "'"
                SQL.CommandText = strSQL
                SQL.ExecuteNonQuery()
                SQL.Parameters.Clear()

        End Select

        ' Reached for any IN_Flag. Values other than 1 or 2 just open and close the connection.
        If Cn.State = ConnectionState.Open Then
            Cn.Close()
        End If

        Exit Function
PROC_ERR:

        ' Error path: close the connection if it is open, then show the error text.
        If Cn.State = ConnectionState.Open Then Cn.Close()

        MsgBox(Err.Description)

    End Function
End Class

' Records a book loan as a row in the Ｔ＿貸出 table and decides whether a book may be lent again to
' the same student. ClassRental_Insert and Rental_Insert build the same INSERT text. They differ
' in column order, in where department, grade and class come from (screen labels versus the
' m_strBefore* fields), and in how they run it: a data adapter Fill versus ExecuteNonQuery on the
' shared SQL command. Both then update the result labels, keep the last-loan values in form fields
' and refresh the rental and return counts. SerachDoitu reads this student's earlier loans of the
' scanned book and returns whether a new loan is allowed. All three share the form's Cn
' connection, opening it only when it is closed and closing it again before they return.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Inserts the loan using the department, grade and class shown in the labels, then refreshes
    ''' the screen and runs the thread passed in. It hands delRiyousya and delId from this loan to
    ''' that thread first. When no period covers today, the function exits without a value and
    ''' inserts nothing.
    ''' </summary>
    Private Function ClassRental_Insert(ByRef dtSet As DataSet, ByRef oDa As SqlClient.SqlDataAdapter, ByRef thrdelYoyaku As System.Threading.Thread)
        Dim strSQL As String
        ' Written into the 時間 column as a quoted literal, as hour, minute and millisecond with no
        ' padding; for example 14:05:07.042 gives 14:5:42.
        m_strBeforeTime = System.DateTime.Now.Hour & ":" & System.DateTime.Now.Minute & ":" & System.DateTime.Now.Millisecond
        Yoyaku_Before.Yoyaku_Date = DateValue("1900/01/01") '2008/05/01 Set DefaultBookCode

        ' Only the codes, dates and class values go in as parameters. The flag, year, month, day,
        ' period and time are concatenated as literals, so the VALUES order must keep matching
        ' this column list.
        strSQL = "INSERT INTO Ｔ＿貸出 ( 登録番号, 生徒番号,貸出中フラグ, 貸出年月日,返却予定日,学科,学年,クラス,年,月,日,学期,期間範囲,時間) "
        strSQL = strSQL & "VALUES("
        strSQL = strSQL & "@BooksCode,"
        strSQL = strSQL & "@GuestCode,"
        strSQL = strSQL & "1, "
        strSQL = strSQL & "@Nitiji_K,"    '2008/04/11
        strSQL = strSQL & "@Nitiji_H, "    '2008/04/11
        strSQL = strSQL & "@Gakka,"
        ' An empty grade writes the literal 0 in place of @Gakunen; the @Gakunen parameter is
        ' still added below.
        If lbl_Gakunen.Text = "" Then       '2001.12.15 学年が空白なら、0を挿入する
            strSQL = strSQL & "0,"
        Else
            strSQL = strSQL & "@Gakunen,"           '2002.06.07 項目名が変更されているため
        End If
        strSQL = strSQL & "@Class,"
        ' Year, month and day are each taken from Now, and the day also opens the quote of the 学期
        ' literal; on 5 April 2024 this appends 2024,4,5,'
        strSQL = strSQL & DatePart("yyyy", Now) & ","        '年

        strSQL = strSQL & DatePart("m", Now) & ","        '月
        strSQL = strSQL & DatePart("d", Now) & ",'"        '日
        ' A first period starting 1900/01/01 means no periods are set, so its title is used with
        ' range 0_month, e.g. 0_4 in April. Otherwise the first of the four periods whose start
        ' and end bracket today wins, compared as yyyy/MM/dd text. Its range is the title's first
        ' character, an underscore and the month, so a title Spring in April gives S_4.
        If CStr(m_gBaseInfo.gTotal1.Total1Start) = "1900/01/01" Then
            strSQL = strSQL & m_gBaseInfo.gTotal1.Total1Title & "','"
            strSQL = strSQL & "0" & "_" & Month(Now) & "','"   '2004.04.15
        Else
            If CStr(m_gBaseInfo.gTotal1.Total1Start) <= Format(Now, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= CStr(m_gBaseInfo.gTotal1.Total1End) Then
                strSQL = strSQL & m_gBaseInfo.gTotal1.Total1Title & "','"
                strSQL = strSQL & m_gBaseInfo.gTotal1.Total1Title.Substring(0, 1) & "_" & Month(Now) & "','"   '2004.04.15
            ElseIf CStr(m_gBaseInfo.gTotal2.Total2Start) <= Format(Now, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= CStr(m_gBaseInfo.gTotal2.Total2End) Then
                strSQL = strSQL & m_gBaseInfo.gTotal2.Total2Title & "','"
                strSQL = strSQL & m_gBaseInfo.gTotal2.Total2Title.Substring(0, 1) & "_" & Month(Now) & "','"   '2004.04.15
            ElseIf CStr(m_gBaseInfo.gTotal3.Total3Start) <= Format(Now, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= CStr(m_gBaseInfo.gTotal3.Total3End) Then
                strSQL = strSQL & m_gBaseInfo.gTotal3.Total3Title & "','"
                strSQL = strSQL & m_gBaseInfo.gTotal3.Total3Title.Substring(0, 1) & "_" & Month(Now) & "','"   '2004.04.15
            ElseIf CStr(m_gBaseInfo.gTotal4.Total4Start) <= Format(Now, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= CStr(m_gBaseInfo.gTotal4.Total4End) Then
                strSQL = strSQL & m_gBaseInfo.gTotal4.Total4Title & "','"
                strSQL = strSQL & m_gBaseInfo.gTotal4.Total4Title.Substring(0, 1) & "_" & Month(Now) & "','"   '2004.04.15
            Else
                ' No period covers today, so the user is asked to check the class-by-month range
                ' settings and the function returns before any database work.
                MessageBox.Show("基本ソフトの「クラス別月別集計」の範囲を確認してください。", "貸出返却エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                lbl_siryoumei.Text = ""
                Exit Function
            End If
        End If

        ' Closes the last quoted literal and the VALUES list.
        strSQL = strSQL & m_strBeforeTime & "')"

        ' Cn is shared with the rest of the form. It is opened only if closed, and SQL is bound to
        ' it only in that case.
        If Cn.State = ConnectionState.Closed Then
            Cn.ConnectionString = m_Connection
            SQL.Connection = Cn
            Cn.Open()
        End If
        ' The ByRef adapter is replaced, so the caller sees this new one; Fill runs the INSERT
        ' text as the select command against the 貸出中 table of dtSet.
        oDa = New SqlClient.SqlDataAdapter(strSQL, Cn)
        oDa.SelectCommand.Parameters.Add(New SqlParameter("@BooksCode", txt_BooksCode.Text))
        oDa.SelectCommand.Parameters.Add(New SqlParameter("@GuestCode", txt_GuestCode.Text))
        oDa.SelectCommand.Parameters.Add(New SqlParameter("@Nitiji_K", Nitiji_K & ""))
        oDa.SelectCommand.Parameters.Add(New SqlParameter("@Nitiji_H", Nitiji_H & ""))
        oDa.SelectCommand.Parameters.Add(New SqlParameter("@Gakka", lbl_Gakka.Text))
        oDa.SelectCommand.Parameters.Add(New SqlParameter("@Gakunen", lbl_Gakunen.Text))
        oDa.SelectCommand.Parameters.Add(New SqlParameter("@Class", lbl_Class.Text))
        oDa.Fill(dtSet, "貸出中")

        Cn.Close()

        If Me.Flg_Cancel = 1 Then
            btu_Torikesi.Enabled = True
        End If

        ' With Information_Protect set, the name and title are masked on screen, and the masked
        ' name is also what m_strBeforeSimei keeps.
        If m_gBaseInfo.Information_Protect = True Then
            lbl_Simei.Text = "********"
            lbl_siryoumei.Text = "****************"
            m_strBeforeSimei = "********"
        Else
            lbl_Simei.Text = txt_Simei.Text
            lbl_siryoumei.Text = lbl_BookName.Text
            m_strBeforeSimei = lbl_Simei.Text
        End If

        lbl1.Text = "さんが"
        lbl_action.Text = m_LOCAL_MSG(13)
        m_strBeforeGuest = txt_GuestCode.Text
        txt_BooksCode.Text = ""
        '2001.08.11 貸出と返却を同時処理出来るように
        txt_GuestCode.ReadOnly = True
        txt_GuestCode.Enabled = False
        txt_GuestCode.TabStop = False
        btn_Search.Enabled = False

        ' Cn is closed at this point, so its connection string can be set again. Join blocks until
        ' the thread ends, so the counts below are read only after it finishes. A Thread object
        ' can be started only once, so each call needs a fresh one.
        Cn.ConnectionString = m_Connection
        delRiyousya = m_strBeforeGuest
        delId = Id
        thrdelYoyaku.Start()
        thrdelYoyaku.Join()

        m_strBeforeSyoribi = Nitiji_K
        m_strBeforeSyori = lbl_Proc.Text
        ' Counts are shown with thousands separators, e.g. 1234 becomes 1,234.
        txt_Rental.Text = Format(m_clsResql.getRentalDataCount_Today(Me.m_Connection, Nothing), "#,##0")
        txt_Return.Text = Format(getReturnDataCount(Nothing), "#,##0")

        ' Focus returns to the barcode box in use: the all-in-one code box when it is visible,
        ' else the book code box.
        If txt_AllCode.Visible = True Then '全体バーコードが有効なら
            txt_AllCode.Focus()   'フォーカスを戻す
        Else
            txt_BooksCode.Focus()   'フォーカスを戻す
        End If
    End Function

    ''' <summary>
    ''' Same insert as ClassRental_Insert, but department, grade and class come from
    ''' m_strBeforeGakka, m_strBeforeGakunen and m_strBeforeClass, and it runs on the shared SQL
    ''' command inside a Try.
    ''' </summary>
    Private Function Rental_Insert(ByRef dtSet As DataSet, ByRef oDa As SqlClient.SqlDataAdapter, ByRef thrdelYoyaku As System.Threading.Thread)

        ' TickCount counts milliseconds; it is reset before each timed stage that goes to the
        ' debug output.
        Dim iEnvironmentTck As Integer = System.Environment.TickCount
        Dim strSQL As String
        m_strBeforeTime = System.DateTime.Now.Hour & ":" & System.DateTime.Now.Minute & ":" & System.DateTime.Now.Millisecond
        Yoyaku_Before.Yoyaku_Date = DateValue("1900/01/01") '2008/05/01 Set DefaultBookCode
        strSQL = "INSERT INTO Ｔ＿貸出 ( 登録番号, 生徒番号,学科,学年,クラス,貸出中フラグ, 貸出年月日,返却予定日,年,月,日,学期,期間範囲,時間) "
        strSQL = strSQL & "VALUES("
        strSQL = strSQL & "@BooksCode,"
        strSQL = strSQL & "@GuestCode,"
        strSQL = strSQL & "@Gakka,"      '2007/06/19 クラス別集計にも対応
        ' The grade test uses the stored m_strBeforeGakunen, so that field must already hold this
        ' student's grade; empty gives the literal 0.
        If m_strBeforeGakunen = "" Then       '2001.12.15 学年が空白なら、0を挿入する
            strSQL = strSQL & "0,"
        Else
            strSQL = strSQL & "@Gakunen,"           '2002.06.07 項目名が変更されているため
        End If
        strSQL = strSQL & "@Class,"              '2007/06/19 クラス別集計にも対応
        strSQL = strSQL & "1, "
        strSQL = strSQL & "@Nitiji_K,"    '2008/04/11
        strSQL = strSQL & "@Nitiji_H, "    '2008/04/11
        strSQL = strSQL & DatePart("yyyy", Now) & ","        '年

        strSQL = strSQL & DatePart("m", Now) & ","        '月
        strSQL = strSQL & DatePart("d", Now) & ",'"        '日
        ' Same period selection as ClassRental_Insert; keep both copies in step when the rules
        ' change.
        If CStr(m_gBaseInfo.gTotal1.Total1Start) = "1900/01/01" Then
            strSQL = strSQL & m_gBaseInfo.gTotal1.Total1Title & "','"
            strSQL = strSQL & "0" & "_" & Month(Now) & "','"   '2004.04.15
        Else
            If CStr(m_gBaseInfo.gTotal1.Total1Start) <= Format(Now, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= CStr(m_gBaseInfo.gTotal1.Total1End) Then
                strSQL = strSQL & m_gBaseInfo.gTotal1.Total1Title & "','"
                strSQL = strSQL & m_gBaseInfo.gTotal1.Total1Title.Substring(0, 1) & "_" & Month(Now) & "','"   '2004.04.15
            ElseIf CStr(m_gBaseInfo.gTotal2.Total2Start) <= Format(Now, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= CStr(m_gBaseInfo.gTotal2.Total2End) Then
                strSQL = strSQL & m_gBaseInfo.gTotal2.Total2Title & "','"
                strSQL = strSQL & m_gBaseInfo.gTotal2.Total2Title.Substring(0, 1) & "_" & Month(Now) & "','"   '2004.04.15
            ElseIf CStr(m_gBaseInfo.gTotal3.Total3Start) <= Format(Now, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= CStr(m_gBaseInfo.gTotal3.Total3End) Then
                strSQL = strSQL & m_gBaseInfo.gTotal3.Total3Title & "','"
                strSQL = strSQL & m_gBaseInfo.gTotal3.Total3Title.Substring(0, 1) & "_" & Month(Now) & "','"   '2004.04.15
            ElseIf CStr(m_gBaseInfo.gTotal4.Total4Start) <= Format(Now, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= CStr(m_gBaseInfo.gTotal4.Total4End) Then
                strSQL = strSQL & m_gBaseInfo.gTotal4.Total4Title & "','"
                strSQL = strSQL & m_gBaseInfo.gTotal4.Total4Title.Substring(0, 1) & "_" & Month(Now) & "','"   '2004.04.15
            Else
                MessageBox.Show("基本ソフトの「クラス別月別集計」の範囲を確認してください。", "貸出返却エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                lbl_siryoumei.Text = ""
                Exit Function
            End If
        End If

        strSQL = strSQL & m_strBeforeTime & "')"

        ' SQL is shared by other queries on the form, so its parameters are cleared before and
        ' after use. Appending an empty string turns Nothing into empty text.
        Try
            SQL.CommandText = strSQL
            SQL.Parameters.Clear()
            SQL.Parameters.Add(New SqlParameter("@BooksCode", txt_BooksCode.Text))
            SQL.Parameters.Add(New SqlParameter("@GuestCode", txt_GuestCode.Text))
            SQL.Parameters.Add(New SqlParameter("@Gakka", m_strBeforeGakka & ""))
            SQL.Parameters.Add(New SqlParameter("@Gakunen", m_strBeforeGakunen & ""))
            SQL.Parameters.Add(New SqlParameter("@Class", m_strBeforeClass & ""))
            SQL.Parameters.Add(New SqlParameter("@Nitiji_K", Nitiji_K & ""))
            SQL.Parameters.Add(New SqlParameter("@Nitiji_H", Nitiji_H & ""))
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            SQL.ExecuteNonQuery()
            Cn.Close()
            If Me.Flg_Cancel = 1 Then
                btu_Torikesi.Enabled = True
            End If

            If m_gBaseInfo.Information_Protect = True Then
                lbl_Simei.Text = "********"
                lbl_siryoumei.Text = "****************"
                m_strBeforeSimei = "********"
            Else
                lbl_Simei.Text = txt_Simei.Text
                lbl_siryoumei.Text = lbl_BookName.Text
                m_strBeforeSimei = lbl_Simei.Text
            End If

            lbl1.Text = "さんが"
            lbl_action.Text = m_LOCAL_MSG(13)
            m_strBeforeGuest = txt_GuestCode.Text
            ' When the all-in-one code box is hidden, the history grid is emptied and rebound to
            ' m_tblRental after each loan.
            If txt_AllCode.Visible = False Then
                m_tblRental.Rows.Clear()                                       'GRIDCLEAR ADD 2009/07/15
                dgHistory.DataSource = m_tblRental '列の非表示設定をするため ADD 2009/07/14
            End If
            txt_BooksCode.Text = ""

            delRiyousya = m_strBeforeGuest
            delId = Id
            Debug.WriteLine("Rental_Insert 1：" & (System.Environment.TickCount - iEnvironmentTck).ToString & "ミリ秒")


            iEnvironmentTck = System.Environment.TickCount
            m_strBeforeSyoribi = Nitiji_K
            Debug.WriteLine("Rental_Insert 2：" & (System.Environment.TickCount - iEnvironmentTck).ToString & "ミリ秒")
            m_strBeforeSyori = lbl_Proc.Text

            iEnvironmentTck = System.Environment.TickCount
            txt_Rental.Text = Format(m_clsResql.getRentalDataCount_Today(Me.m_Connection, Nothing), "#,##0")
            txt_Return.Text = Format(getReturnDataCount(Nothing), "#,##0")
            Debug.WriteLine("貸出冊数取得：" & (System.Environment.TickCount - iEnvironmentTck).ToString & "ミリ秒")
        Catch
            If Cn.State = ConnectionState.Open Then Cn.Close()
            Throw
        Finally
            If Cn.State = ConnectionState.Open Then Cn.Close()
            SQL.Parameters.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the scanned book may be lent to the current student, judged from that
    ''' student's earlier loans of the same book. An empty book code returns True without a query,
    ''' and no earlier loan returns False.
    ''' </summary>
    Private Function SerachDoitu()
        Dim SQL_R As SqlDataReader

        If txt_BooksCode.Text = "" Then
            SerachDoitu = True
            Exit Function
        End If

        '==========================================================================
        '2002.06.06 別の生徒に貸し出し中でないか、チェック
        '==========================================================================
        Dim strSql As String = "Select Ｔ＿貸出.返却年月日,Ｔ＿貸出.貸出年月日 "
        strSql = strSql & "FROM Ｔ＿貸出 "
        strSql = strSql & "WHERE Ｔ＿貸出.登録番号 ="
        strSql = strSql & "@BooksCode "
        strSql = strSql & "And Ｔ＿貸出.生徒番号 ="                             '--2002.06.07 生徒コードのチェックに変更
        strSql = strSql & "@GuestCode "

        Try
            SQL.CommandText = strSql
            SQL.Parameters.Clear()
            SQL.Parameters.Add(New SqlParameter("@BooksCode", txt_BooksCode.Text))
            SQL.Parameters.Add(New SqlParameter("@GuestCode", txt_GuestCode.Text))
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If

            SQL_R = SQL.ExecuteReader
            If SQL_R.HasRows = False Then
                SerachDoitu = False
                Exit Function
            End If
            ' The first row that matches a case decides the result. Rows that match neither case
            ' are skipped; if none matches, the loop ends with no value assigned and the function
            ' returns Nothing.
            Do While SQL_R.Read = True
                ' A row with no return date is still out on loan, and the result follows
                ' ReturntoRental directly.
                If SQL_R.Item("返却年月日") Is DBNull.Value Then
                    If m_gBaseInfo.ReturntoRental = True Then   '返却中に貸出する
                        SerachDoitu = True
                        Exit Function
                    Else
                        SerachDoitu = False
                        Exit Function
                    End If

                ElseIf Format(Now, "yyyy/MM/dd") = Format(SQL_R.Item("返却年月日"), "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") = Format(SQL_R.Item("貸出年月日"), "yyyy/MM/dd") Then        '2002.02.28 当日貸出した資料も、もう一度同一生徒に貸出処理出来るようにした
                    If m_gBaseInfo.ReturntoRental = False Then  '当日返却した資料を、同一生徒へ再度の貸し出しを可能とする。
                        SerachDoitu = True
                        Exit Function
                    Else
                        SerachDoitu = False
                        Exit Function
                    End If
                End If
            Loop
        Catch ex As Exception
            ' The error is appended with the time and method name to SPJr_ERR.txt in the startup
            ' folder, using the system default encoding. The check then returns False.
            Dim strMsg As String = vbCrLf & vbCrLf & VB.Now & ":" & ex.ToString & " :" & "SerachDoitu"
            Dim sw As New System.IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(strMsg)
            sw.Close()
            If SQL_R Is Nothing = False Then SQL_R.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
            SerachDoitu = False
            Exit Function
        Finally
            ' Every Exit Function inside the Try still passes through here, so the reader and
            ' connection are closed and the parameters cleared on each path.
            If SQL_R Is Nothing = False Then SQL_R.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
            SQL.Parameters.Clear()
        End Try

    End Function
End Class

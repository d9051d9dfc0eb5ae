' Handles undoing the last rental or return, saving and restoring one reservation row, choosing
' the rental and due dates on the form, and two book status actions. delYoyaku, GetYoyakuData,
' RestorYoyakuData and HenkyakuDate share the form-level command SQL and connection Cn; each opens
' Cn only when it is closed, and closes it and clears SQL's parameters in its Finally, so the next
' caller starts with an empty parameter list. Yoyaku_Before holds one saved reservation, and a
' date of 1900/01/01 marks it as empty. delYoyaku fills it through GetYoyakuData before deleting
' the row, and Delbefore can later reinsert it through RestorYoyakuData while it undoes a rental.
' Errors are appended to SPJr_ERR.txt in the application folder and are not rethrown.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form
    'SELECT,INSERTなどSQL文を発行するために使用

#Region "Windows フォーム デザイナで生成されたコード"
#End Region

    ''' <summary>
    ''' Deletes the reservation matching delId and delRiyousya, but first saves it in Yoyaku_Before
    ''' so an undo can put it back, then refreshes the reservation display for the guest on screen.
    ''' </summary>
    Private Sub delYoyaku()
        Dim StrSQL As String
        StrSQL = "DELETE " & _
        "FROM Ｔ＿予約 " & _
        "WHERE Ｔ＿予約.ID=@ID AND Ｔ＿予約.生徒番号=@生徒番号"
        SQL.CommandText = StrSQL
        If Cn.State = ConnectionState.Closed Then
            Cn.ConnectionString = m_Connection
            SQL.Connection = Cn
            Cn.Open()
        End If

        Try
            ' GetYoyakuData takes Double arguments, so these strings are converted back implicitly
            ' under Option Strict Off. It clears Yoyaku_Before before querying, so a zero ID and
            ' zero student number afterwards mean no row was found or the query failed.
            GetYoyakuData(CStr(delRiyousya), CStr(delId))
            If Yoyaku_Before.Yoyaku_ID = 0 And Yoyaku_Before.Yoyaku_UserNo = 0 Then
                '復元すべき予約は無し（全体の中で該当者の一番古い予約がすでに更新済みの時に該当する）
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
                ' Exit Sub inside Try still runs Finally. This path also skips the
                ' GetFirstYoyakuData refresh below.
                Exit Sub
            End If


            ' GetYoyakuData closed Cn in its own Finally, so the connection has to be opened again
            ' here.
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            ' GetYoyakuData left its SELECT text on the shared SQL command. Without this reset the
            ' SELECT would run again and nothing would be deleted.
            SQL.CommandText = StrSQL
            SQL.Parameters.Add(New SqlParameter("@ID", SqlDbType.Int))
            SQL.Parameters("@ID").Value = delId
            SQL.Parameters.Add(New SqlParameter("@生徒番号", SqlDbType.Float))
            SQL.Parameters("@生徒番号").Value = delRiyousya

            SQL.ExecuteNonQuery()
            SQL.Parameters.Clear()

        Catch ex As Exception
            '-----------------------------
            'デバッグ用ログ
            'Application.StartupPath(アプリケーションパス)
            Dim stEX As String
            stEX = VB.vbCrLf & VB.vbCrLf & Now & ":" & ex.ToString & " " & ":" & "delYoyaku"
            ' Appends to the log file in the system default encoding. The exception is swallowed,
            ' so the refresh after End Try still runs.
            Dim sw As New StreamWriter(Application.StartupPath + "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(stEX)
            sw.Close()
            '-----------------------------
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

        Finally
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            ' Clears the parameters on both success and failure, so the next method that uses SQL
            ' does not inherit @ID and @生徒番号.
            SQL.Parameters.Clear()

        End Try

        '他に古い予約が有れば表示、無ければ二重予約赤色表示を消去する
        GetFirstYoyakuData(txt_GuestCode.Text)
        '貸出しの古い予約者が有る時、残っていた本の処理メッセージを表示する

        If Mssage.Text = "" Then
            ' Builds a message only when nothing is shown yet, so a message already on screen is
            ' kept.
            CreateMessage()
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Saves the reservation for one student and one ID into Yoyaku_Before and returns True when a
    ''' row was read, or False when none matched.
    ''' </summary>
    Private Function GetYoyakuData(ByVal IN_STUDENT_NO As Double, ByVal IN_BOOK_ID As Double)
        Dim StrSQL As String
        Dim funcValue As Object
        Dim myREADER As SqlDataReader

        StrSQL = "SELECT 予約日, " & _
        "ID, " & _
        "生徒番号 " & _
        "FROM Ｔ＿予約 " & _
        "WHERE 生徒番号= @生徒番号 " & _
        "AND ID= @ID " & _
        "ORDER BY 予約日 ASC "

        ' Resets the saved reservation to the empty sentinel first, so a failed or empty lookup
        ' never leaves an older reservation behind.
        Yoyaku_Before.Yoyaku_Date = DateValue("1900/01/01")
        Yoyaku_Before.Yoyaku_ID = 0
        Yoyaku_Before.Yoyaku_UserNo = 0
        Try
            SQL.CommandText = StrSQL
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            SQL.Parameters.Add(New SqlParameter("@生徒番号", SqlDbType.Float)).Value = IN_STUDENT_NO
            SQL.Parameters.Add(New SqlParameter("@ID", SqlDbType.Float)).Value = IN_BOOK_ID

            myREADER = SQL.ExecuteReader()

            ' Returning from inside Try still passes through Finally, which closes the reader and
            ' Cn and clears the parameters.
            If Not myREADER.HasRows Then
                funcValue = False
                Return funcValue
            End If

            ' Rows are sorted by reservation date ascending and only one Read is made, so when
            ' several rows match, the earliest is kept.
            myREADER.Read()
            Yoyaku_Before.Yoyaku_Date = myREADER.Item("予約日")
            ' Only the date comes from the row; the ID and student number are taken from the
            ' arguments.
            Yoyaku_Before.Yoyaku_ID = CInt(IN_BOOK_ID)
            Yoyaku_Before.Yoyaku_UserNo = IN_STUDENT_NO


        Catch ex As Exception
            '-----------------------------
            'デバッグ用ログ
            'Application.StartupPath(アプリケーションパス)
            Dim stEX As String
            stEX = VB.vbCrLf & VB.vbCrLf & Now & ":" & ex.ToString & " " & ":"
            Dim sw As New StreamWriter(Application.StartupPath + "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(stEX)
            sw.Close()


            '-----------------------------
            Yoyaku_Before.Yoyaku_Date = DateValue("1900/01/01")
            Yoyaku_Before.Yoyaku_ID = 0
            Yoyaku_Before.Yoyaku_UserNo = 0

            If Not myREADER Is Nothing Then
                myREADER.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            Return funcValue

        Finally
            If Not myREADER Is Nothing Then
                myREADER.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            SQL.Parameters.Clear()
        End Try
        funcValue = True
        Return funcValue

    End Function


    ''' <summary>
    ''' Reinserts the reservation saved in Yoyaku_Before, and returns True when the INSERT ran.
    ''' </summary>
    Private Function RestorYoyakuData()
        Dim StrSQL As String
        Dim funcValue As Object

        ' DateValue of this text is midnight on the sentinel day, the same value the other methods
        ' store, so an empty save exits here without touching the database.
        If Yoyaku_Before.Yoyaku_Date = DateValue("1900/01/01 0:00:00") Then
            Exit Function
        End If

        StrSQL = "INSERT INTO Ｔ＿予約 ("
        StrSQL = StrSQL & "予約日,"
        StrSQL = StrSQL & "ID, "
        StrSQL = StrSQL & "生徒番号) "
        StrSQL = StrSQL & "VALUES("
        StrSQL = StrSQL & "@予約日, "
        StrSQL = StrSQL & "@ID,"
        StrSQL = StrSQL & "@生徒番号"
        StrSQL = StrSQL & ")"
        Try

            SQL.CommandText = StrSQL
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            ' The date is sent as its ToString text in an NVarChar parameter, so its format
            ' follows the current culture and the server converts it into the column.
            SQL.Parameters.Add(New SqlParameter("@予約日", SqlDbType.NVarChar)).Value = Yoyaku_Before.Yoyaku_Date.ToString
            SQL.Parameters.Add(New SqlParameter("@ID", SqlDbType.Float)).Value = Yoyaku_Before.Yoyaku_ID
            SQL.Parameters.Add(New SqlParameter("@生徒番号", SqlDbType.Float)).Value = Yoyaku_Before.Yoyaku_UserNo

            SQL.ExecuteNonQuery()

        Catch ex As Exception
            '-----------------------------
            'デバッグ用ログ
            'Application.StartupPath(アプリケーションパス)
            Dim stEX As String
            stEX = VB.vbCrLf & VB.vbCrLf & Now & ":" & ex.ToString & " " & ":" & "RestorYoyakuData"
            Dim sw As New StreamWriter(Application.StartupPath + "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(stEX)
            sw.Close()
            '-----------------------------

            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            Return funcValue

        Finally
            ' The saved reservation is cleared whether or not the INSERT succeeded, so a restore
            ' happens at most once; a second undo finds only the sentinel.
            Yoyaku_Before.Yoyaku_Date = DateValue("1900/01/01")
            Yoyaku_Before.Yoyaku_ID = 0
            Yoyaku_Before.Yoyaku_UserNo = 0

            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            SQL.Parameters.Clear()

        End Try
        funcValue = True
        Return funcValue

    End Function
    ''' <summary>
    ''' Undoes the last rental or return recorded in the m_strBefore fields, by deleting the rental
    ''' row or by marking the book as on loan again.
    ''' </summary>
    Private Function Delbefore()
        Dim strSQL As String
        ' Uses its own connection and command, so the shared Cn and SQL, which RestorYoyakuData
        ' uses during setup below, do not clash with the parameters built here.
        Dim cn_backtrack As New SqlConnection
        Dim sqlCm_backtrack As New SqlCommand

        ' An empty guest code means there is no previous operation to undo; Joseki can leave it
        ' empty.
        If m_strBeforeGuest = "" Then
            '直前の登録で登録ミスが合った時の為に記録している
            Exit Function
        End If

        ' Each operation is matched under two labels. Any other value builds no statement.
        Select Case m_strBeforeSyori
            Case "貸出", "本をかりる"
                strSQL = "DELETE "
                strSQL = strSQL & "FROM Ｔ＿貸出 "
                strSQL = strSQL & _
                "WHERE Ｔ＿貸出.生徒番号=@生徒番号 "
                strSQL = strSQL & _
                "AND Ｔ＿貸出.登録番号=@登録番号 "
                strSQL = strSQL & _
                "AND Ｔ＿貸出.貸出年月日=@処理日"
                sqlCm_backtrack.Parameters.Add(New SqlParameter("@生徒番号", SqlDbType.NVarChar)).Value = m_strBeforeGuest
                sqlCm_backtrack.Parameters.Add(New SqlParameter("@登録番号", SqlDbType.NVarChar)).Value = m_strBeforeBookNo
                ' A Nothing processing date becomes an empty string, so the parameter always has a
                ' value.
                sqlCm_backtrack.Parameters.Add(New SqlParameter("@処理日", SqlDbType.NVarChar)).Value = If(m_strBeforeSyoribi, "")
                ' The reservation is restored during setup, before this method's DELETE runs.
                If Yoyaku_Before.Yoyaku_Date <> DateValue("1900/01/01") Then
                    '復元すべき予約がある時
                    RestorYoyakuData()
                End If

            Case "返却", "本をかえす"
                ' Reverses a return: the loan flag goes back to 1 and the return date is cleared,
                ' but only on the row returned on the recorded processing date for that book and
                ' student.
                strSQL = "UPDATE Ｔ＿貸出 SET Ｔ＿貸出.貸出中フラグ = 1, Ｔ＿貸出.返却年月日 = Null "
                strSQL = strSQL & "WHERE Ｔ＿貸出.返却年月日="
                strSQL = strSQL & "@処理日"
                strSQL = strSQL & " AND Ｔ＿貸出.登録番号="
                strSQL = strSQL & "@登録番号 "
                strSQL = strSQL & "AND Ｔ＿貸出.生徒番号="
                strSQL = strSQL & "@生徒番号"
                sqlCm_backtrack.Parameters.Add(New SqlParameter("@処理日", SqlDbType.NVarChar)).Value = If(m_strBeforeSyoribi, "")
                sqlCm_backtrack.Parameters.Add(New SqlParameter("@登録番号", SqlDbType.NVarChar)).Value = m_strBeforeBookNo
                sqlCm_backtrack.Parameters.Add(New SqlParameter("@生徒番号", SqlDbType.NVarChar)).Value = m_strBeforeGuest
        End Select

        Try

            If cn_backtrack.State = ConnectionState.Closed Then
                cn_backtrack.ConnectionString = m_Connection
                sqlCm_backtrack.Connection = cn_backtrack
                cn_backtrack.Open()
            End If

            sqlCm_backtrack.CommandText = strSQL
            sqlCm_backtrack.ExecuteNonQuery()

        Catch ex As Exception
            '-----------------------------
            'デバッグ用ログ
            'Application.StartupPath(アプリケーションパス)
            Dim stEX As String
            stEX = VB.vbCrLf & VB.vbCrLf & Now & ":" & ex.ToString & " " & ":" & "Delbefore"
            Dim sw As New StreamWriter(Application.StartupPath + "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(stEX)
            sw.Close()
            '-----------------------------
            If cn_backtrack.State = ConnectionState.Open Then
                cn_backtrack.Close()
            End If

        Finally
            If cn_backtrack.State = ConnectionState.Open Then
                cn_backtrack.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Runs when the due date is picked, and also whenever code sets dtp_HenkouYotei.Value. It
    ''' records and shows the date, hides the picker and moves focus.
    ''' </summary>
    Private Sub dtp_HenkouYotei_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtp_HenkouYotei.ValueChanged
        Henkyakubi(0)

        ' Stores the due date as yyyy/MM/dd text. When dtp_Now_ValueChanged triggers this handler,
        ' it overwrites this value with the converted text right afterwards.
        STR_DATEW_RENTAL = Format(dtp_HenkouYotei.Value, "yyyy/MM/dd")
        lbl_Yotei.Text = MC.Str.GetWareki(STR_DATEW_RENTAL) & Format(dtp_HenkouYotei.Value, "(ddd)")
        dtp_HenkouYotei.Visible = False
        If Group_Code.Visible Then
            txt_AllCode.Focus()
        Else
            ' With no guest entered, the history grid is emptied before focus returns to the guest
            ' code box.
            If txt_GuestCode.Text = "" Then
                m_tblRental.Rows.Clear()
                dgHistory.DataSource = m_tblRental
                txt_GuestCode.Focus()
            Else
                txt_BooksCode.Focus()
            End If
        End If
    End Sub
    Private Sub dtp_HenkouYotei_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles dtp_HenkouYotei.KeyPress
        Select Case e.KeyChar
            ' Enter closes the picker without changing its value.
            Case Chr(13)
                dtp_HenkouYotei.Visible = False
                If Group_Code.Visible Then
                    txt_AllCode.Focus()
                Else
                    txt_GuestCode.Focus()
                End If
        End Select


    End Sub
    Private Sub txt_Simei_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub txt_Simei_TextChanged1(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Simei.TextChanged
        If txt_Simei.Text = "*クラス貸出*" Then
            ' Format followed by CDate drops the time of day. With a period of 14, a change made
            ' at 15:30 gives a due date 14 days later at 0:00. Setting Value also runs
            ' dtp_HenkouYotei_ValueChanged.
            dtp_HenkouYotei.Value = CDate(Format(DateAdd(DateInterval.Day, m_gBaseInfo.ClassRentalPeriod, Now), "yyyy/MM/dd"))
        Else
            dtp_HenkouYotei.Value = CDate(Format(DateAdd(DateInterval.Day, m_gBaseInfo.gIndiviRentalPeriod.IndRenPer_Stu, Now), "yyyy/MM/dd"))
        End If
        Color_Chenge()
    End Sub

    ''' <summary>
    ''' Runs when a rental date is picked. It recomputes the due date from the guest type and
    ''' refreshes both date labels.
    ''' </summary>
    Private Sub dtp_Now_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtp_Now.ValueChanged
        Dim wkdate As DateTime

        Dim Overlap_Total_Yes As Boolean

        dtp_Now.Visible = False


        ' Each of the four periods counts only when both of its bounds parse as dates, and the
        ' bounds are inclusive.
        If IsDate(m_gBaseInfo.gTotal1.Total1Start) AndAlso IsDate(m_gBaseInfo.gTotal1.Total1End) Then
            If Format(dtp_Now.Value, "yyyy/MM/dd") >= DateValue(m_gBaseInfo.gTotal1.Total1Start) AndAlso Format(dtp_Now.Value, "yyyy/MM/dd") <= DateValue(m_gBaseInfo.gTotal1.Total1End) Then
                Overlap_Total_Yes = True

            End If
        End If

        If IsDate(m_gBaseInfo.gTotal2.Total2Start) AndAlso IsDate(m_gBaseInfo.gTotal2.Total2End) Then
            If Format(dtp_Now.Value, "yyyy/MM/dd") >= DateValue(m_gBaseInfo.gTotal2.Total2Start) AndAlso Format(dtp_Now.Value, "yyyy/MM/dd") <= DateValue(m_gBaseInfo.gTotal2.Total2End) Then
                Overlap_Total_Yes = True

            End If
        End If

        If IsDate(m_gBaseInfo.gTotal3.Total3Start) AndAlso IsDate(m_gBaseInfo.gTotal3.Total3End) Then
            If Format(dtp_Now.Value, "yyyy/MM/dd") >= DateValue(m_gBaseInfo.gTotal3.Total3Start) AndAlso Format(dtp_Now.Value, "yyyy/MM/dd") <= DateValue(m_gBaseInfo.gTotal3.Total3End) Then
                Overlap_Total_Yes = True

            End If
        End If

        If IsDate(m_gBaseInfo.gTotal4.Total4Start) AndAlso IsDate(m_gBaseInfo.gTotal4.Total4End) Then
            If Format(dtp_Now.Value, "yyyy/MM/dd") >= DateValue(m_gBaseInfo.gTotal4.Total4Start) AndAlso Format(dtp_Now.Value, "yyyy/MM/dd") <= DateValue(m_gBaseInfo.gTotal4.Total4End) Then
                Overlap_Total_Yes = True

            End If
        End If

        If Not Overlap_Total_Yes And InitForm <> 1 Then
        End If



        If txt_GuestCode.Text <> "" Then
            '生徒通学カードならば日付の変更を行う
            Select Case m_clsResql.Get_Styudent(txt_GuestCode.Text, m_Connection)
                Case 1
                    ' Setting Value runs dtp_HenkouYotei_ValueChanged at once, which stores
                    ' yyyy/MM/dd text. The next line replaces it with the converted text, so this
                    ' order decides what lbl_Yotei shows. DateAdd keeps dtp_Now's time of day
                    ' here.
                    dtp_HenkouYotei.Value = DateAdd(DateInterval.Day, m_gBaseInfo.gIndiviRentalPeriod.IndRenPer_Stu, dtp_Now.Value)
                    STR_DATEW_RENTAL = MC.Str.GetWareki(Format(dtp_HenkouYotei.Value, "yyyy/MM/dd"))
                Case 2
                    dtp_HenkouYotei.Value = DateAdd(DateInterval.Day, m_gBaseInfo.gIndiviRentalPeriod.IndRenPer_Sta, dtp_Now.Value)
                    STR_DATEW_RENTAL = MC.Str.GetWareki(Format(dtp_HenkouYotei.Value, "yyyy/MM/dd"))
            End Select



            STR_DATES_RENTAL = MC.Str.GetWareki(Format(dtp_Now.Value, "yyyy/MM/dd"))
        Else
            STR_DATES_RENTAL = MC.Str.GetWareki(Format(dtp_Now.Value, "yyyy/MM/dd"))
            wkdate = DateAdd(DateInterval.Day, m_gBaseInfo.gIndiviRentalPeriod.IndRenPer_Stu, dtp_Now.Value)
            ' Rebuilding the date from its year, month and day drops the time. With dtp_Now at
            ' 10:00 and a period of 7, the due date is 7 days later at 0:00.
            dtp_HenkouYotei.Value = New Date(CInt(CStr(CStr(wkdate.Year))), CInt(CStr(wkdate.Month)), CInt(CStr(wkdate.Day)))
            STR_DATEW_RENTAL = MC.Str.GetWareki(Format(dtp_HenkouYotei.Value, "yyyy/MM/dd"))
        End If
        Henkyakubi(0)

        lbl_Kasidasi.Text = STR_DATES_RENTAL & Format(dtp_Now.Value, "(ddd)")
        lbl_Yotei.Text = STR_DATEW_RENTAL & Format(dtp_HenkouYotei.Value, "(ddd)")

        dtp_Now.Visible = False


        If txt_AllCode.Visible Then
            txt_AllCode.Focus()
        Else
            If txt_GuestCode.Text <> "" Then
                txt_BooksCode.Focus()
            Else
                txt_GuestCode.Focus()
            End If
        End If
    End Sub

    Private Sub dtp_Now_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles dtp_Now.KeyPress
        Select Case e.KeyChar
            Case Chr(13)
                dtp_Now.Visible = False
                If Group_Code.Visible Then
                    txt_AllCode.Focus()
                Else
                    txt_GuestCode.Focus()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Shows the rental date picker and sends Alt+Down to the focused picker to open its calendar.
    ''' Picking a date or pressing Enter hides it again.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        dtp_Now.Visible = True
        dtp_Now.Focus()
        System.Windows.Forms.SendKeys.Send("%{DOWN}")
    End Sub

    ''' <summary>
    ''' Applies m_clsResql.Joseki to the last book number. On failure it returns False and leaves
    ''' the screen unchanged; on success it resets the labels and input boxes and returns True.
    ''' </summary>
    Private Overloads Function Joseki(Optional ByVal opCnn As SqlConnection = Nothing) As Boolean
        If Not m_clsResql.Joseki(m_strBeforeBookNo, m_Connection, Nothing) Then
            Return False
        End If
        'true
        Mssage.Text = ""
        Mssage.Text = m_LOCAL_MSG(20)
        lbl_Simei.Text = ""
        lbl_siryoumei.Text = ""
        lbl_action.Text = ""

        Chenge_Color(2)

        If txt_AllCode.Visible Then
            txt_AllCode.Focus()
        Else
            ' When the guest code is locked, only the book code is cleared, so the same guest can
            ' keep scanning books.
            If txt_GuestCode.ReadOnly Then
                txt_BooksCode.Text = ""
                txt_BooksCode.Focus()
            Else
                txt_GuestCode.Text = ""
                txt_GuestCode.Focus()
            End If

        End If

        ' This is recorded after the guest box may have been cleared. When the box was editable
        ' the value is empty, and a later Delbefore then exits without undoing anything.
        m_strBeforeGuest = txt_GuestCode.Text

        txt_BooksCode.Text = ""
        lbl_BookName.Text = ""
        lbl_Seikyu.Text = ""
        Return True
    End Function

    ''' <summary>
    ''' Follows the same flow as Joseki but with m_clsResql.Fumei. Because the guest box is not
    ''' cleared first, the current guest code is always recorded as the previous guest.
    ''' </summary>
    Private Overloads Function Fumei(Optional ByVal opCnn As SqlConnection = Nothing) As Boolean
        If Not m_clsResql.Fumei(m_strBeforeBookNo, m_Connection, Nothing) Then
            Return False
        End If
        'true
        Mssage.Text = ""
        Mssage.Text = m_LOCAL_MSG(20)
        lbl_Simei.Text = ""
        lbl_siryoumei.Text = ""
        lbl_action.Text = ""

        Chenge_Color(2)


        If txt_AllCode.Visible Then
            txt_AllCode.Focus()
        Else
            If txt_GuestCode.ReadOnly Then
                txt_BooksCode.Focus()
            Else
                txt_GuestCode.Focus()
            End If
        End If

        m_strBeforeGuest = txt_GuestCode.Text

        txt_BooksCode.Text = ""
        lbl_BookName.Text = ""
        lbl_Seikyu.Text = ""
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the last book number has an active loan, with the loan flag set to 1,
    ''' dated within the current April-to-March year.
    ''' </summary>
    Private Overloads Function HenkyakuDate() As Boolean


        Dim StrSQL_1 As String
        Dim StrSQL As String

        Dim dbBeginDate As String
        Dim dbEndDate As String
        Dim myREADER As SqlDataReader
        Dim funcValue As Boolean


        StrSQL = "SELECT Ｔ＿図書.登録番号 "
        StrSQL = StrSQL & "FROM Ｔ＿図書 INNER JOIN Ｔ＿貸出 ON Ｔ＿図書.登録番号 = Ｔ＿貸出.登録番号 "
        StrSQL = StrSQL & "WHERE Ｔ＿貸出.貸出中フラグ=1 "
        StrSQL = StrSQL & "AND Ｔ＿図書.登録番号= @登録番号"

        StrSQL_1 = ""
        '月度の設定
        Select Case VB.Month(Now)
            Case 1, 2, 3
                dbBeginDate = "'" & CStr(VB.Year(DateAdd(DateInterval.Year, -1, Now))) & "/04/01'"
                dbEndDate = "'" & CStr(VB.Year(Now)) & "/03/31'"
            Case 4, 5, 6, 7, 8, 9, 10, 11, 12
                dbBeginDate = "'" & CStr(VB.Year(Now)) & "/04/01'"
                dbEndDate = "'" & CStr(VB.Year(Now) + 1) & "/03/31'"
        End Select

        ' The bounds already carry quotes, so wrapping them again gives doubled quotes such as
        ' ''Y/04/01''. The Replace on the next line collapses them to one.
        StrSQL_1 = " Ｔ＿貸出.貸出年月日 between '" & dbBeginDate & "' and '" & dbEndDate & "' "

        If StrSQL_1 <> "" Then StrSQL_1 = Replace(StrSQL_1, "''", "'")



        StrSQL = StrSQL & " AND (" & StrSQL_1 & ") " & vbCrLf

        Try
            SQL.CommandText = StrSQL
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            SQL.Parameters.Add(New SqlParameter("@登録番号", SqlDbType.NVarChar)).Value = m_strBeforeBookNo

            myREADER = SQL.ExecuteReader()

            If Not myREADER.HasRows Then
                funcValue = False
                ' Exit Try jumps past the Read, and Finally still closes the reader and
                ' connection.
                Exit Try
            End If

            myREADER.Read()

            funcValue = True

        Catch ex As Exception
            '-----------------------------
            'デバッグ用ログ
            'Application.StartupPath(アプリケーションパス)
            Dim stEX As String
            stEX = VB.vbCrLf & VB.vbCrLf & Now & ":" & ex.ToString & " " & ":" & "HenkyakuDate"
            Dim sw As New StreamWriter(Application.StartupPath + "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(stEX)
            sw.Close()
            '-----------------------------
            If Not myREADER Is Nothing Then
                myREADER.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

        Finally
            If Not myREADER Is Nothing Then
                myREADER.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            SQL.Parameters.Clear()

        End Try

        ' False when no row matched or the query failed, because funcValue starts as False and is
        ' set to True only after a row is read.
        Return funcValue

    End Function
End Class

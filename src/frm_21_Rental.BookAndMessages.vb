' Handles the book code scanned into the rental form and reads book details, lendable counts,
' today's return count and stored messages from SQL Server. The queries written here share the
' form-level command SQL and connection Cn. Each builds its SQL text by concatenation and reads
' through a SqlDataReader. Each closes Cn in a Finally block, so no caller can count on the
' connection staying open afterwards. Errors are appended to SPJr_ERR.txt in the startup folder
' and turned into a plain return value such as False, 0 or an empty string. GetBookInfo records
' the looked-up book in form fields, and FormInfoClear resets the screen between transactions.
Option Strict Off
Option Explicit On 
Imports System.Data.SqlClient
Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    '相互遷移で使用する情報

    '除籍、不明判定用パラメータ

    '10ケタ請求番号

    '予約件数

    Private Sub txt_BooksCode_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_BooksCode.Validating

        ' An empty entry passes validation with nothing done, which also keeps the Substring(0, 1)
        ' check below from running on an empty string.
        If Me.txt_BooksCode.Text = "" Then
            Exit Sub
        End If

        '10ケタ請求番号
        '半角数値は前に0をつけ10ケタに拡張
        If IsNumeric(Me.txt_BooksCode.Text.Trim) Then
            ' A numeric entry that evaluates to zero, such as "0000000000", is wiped and
            ' validation is cancelled so focus stays in the field; any other number falls through
            ' with its text unchanged.
            Dim dl As Double = CDbl(Me.txt_BooksCode.Text.Trim)
            If dl = 0 Then
                Me.txt_BooksCode.Text = ""
                e.Cancel = True
                Exit Sub
            Else
            End If
        End If
        '功能ボタン動作
        If Me.txt_BooksCode.Text.Substring(0, 1) = "F" Then
            ' Codes starting with "F" act as scanned function keys: F000000001 to F000000008 and
            ' F000000010 run the matching keyDownF handler or send a keystroke, then empty the
            ' box, while any other F code, e.g. "F000000009", hits Case Else and stays in the box;
            ' codes 1, 2 and 10 clear the form first.
            Select Case Me.txt_BooksCode.Text
                Case "F000000001"
                    FormInfoClear()
                    keyDownF1()
                    Me.txt_BooksCode.Text = ""
                    ' After code 1 focus goes to the guest code box; codes 2, 3, 5, 7 and 8 put it
                    ' back in the book code box, and codes 4, 6 and 10 leave focus wherever their
                    ' handler puts it.
                    Me.txt_GuestCode.Focus()
                Case "F000000002"
                    FormInfoClear()
                    keyDownF2()
                    Me.txt_BooksCode.Text = ""
                    Me.txt_BooksCode.Focus()
                Case "F000000003"
                    ' F3 and F8 are delivered to the active application as keystrokes through
                    ' SendKeys instead of being handled by a direct call here.
                    SendKeys.Send("{F3}")
                    Me.txt_BooksCode.Text = ""
                    Me.txt_BooksCode.Focus()
                Case "F000000004"
                    keyDownF4()
                    Me.txt_BooksCode.Text = ""
                Case "F000000005"
                    keyDownF5()
                    Me.txt_BooksCode.Text = ""
                    Me.txt_BooksCode.Focus()
                Case "F000000006"
                    keyDownF6()
                    Me.txt_BooksCode.Text = ""
                Case "F000000007"
                    keyDownF7()
                    Me.txt_BooksCode.Text = ""
                    Me.txt_BooksCode.Focus()
                Case "F000000008"
                    SendKeys.Send("{F8}")
                    Me.txt_BooksCode.Text = ""
                    Me.txt_BooksCode.Focus()
                Case "F000000010"
                    FormInfoClear()
                    keyDownF10()
                    Me.txt_BooksCode.Text = ""
                Case Else
                    'DO NOTHING 
            End Select
        End If
        Return
    End Sub
    ''' <summary>
    ''' Looks up one book by 登録番号, joining Ｔ＿図書 to Ｔ＿図書詳細 on ID. It returns False when no row
    ''' matches or an error occurs, and True otherwise. A book barred from loan also returns True,
    ''' so True alone does not mean the book may be lent.
    ''' </summary>
    Private Function GetBookInfo(ByVal IN_BOOK_NO As Double) As Boolean

        Dim SDR As SqlDataReader
        ' intTick times the whole call for the debug output in Finally, and intTick2 times the
        ' reservation count step.
        Dim intTick As Integer = System.Environment.TickCount
        Dim intTick2 As Integer = System.Environment.TickCount
        Dim blnIdSet As Boolean = False

        Dim message As String
        Dim strsql As String = "SELECT Ｔ＿図書詳細.書名, "
        strsql = strsql & "Ｔ＿図書.請求番号"
        strsql = strsql & ",Ｔ＿図書.ID"
        strsql = strsql & ",Ｔ＿図書.帯出禁止フラグ"
        strsql = strsql & ",Ｔ＿図書.除籍フラグ"
        strsql = strsql & ",Ｔ＿図書.不明図書フラグ"

        '10ケタ請求番号
        strsql = strsql & ",Ｔ＿図書.媒体種別 "
        strsql = strsql & "FROM Ｔ＿図書 "
        strsql += "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        ' The number is appended directly into the WHERE clause, e.g. 12345 gives "WHERE Ｔ＿図書.登録番号
        ' = 12345".
        strsql = strsql & "WHERE Ｔ＿図書.登録番号 = " & IN_BOOK_NO

        Try
            With SQL
                .CommandText = strsql
                ' The connection string, binding and Open happen only when Cn is closed; if Cn is
                ' already open, the command runs on whatever Connection it already holds.
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = m_Connection
                    .Connection = Cn
                    Cn.Open()
                End If

                SDR = .ExecuteReader()

            End With

            ' Only the first matching row is read; any further rows for the same 登録番号 are ignored.
            If SDR.HasRows Then
                SDR.Read()
            Else
                ' With no match, the previous Id and the m_strBefore fields keep their old values,
                ' because they are assigned only after a row is found.
                message = m_LOCAL_MSG(17)
                Mssage.Text = message
                Chenge_Color(2)
                GetBookInfo = False
                Exit Function
            End If

            '帯出禁止フラグ
            If m_gBaseInfo.NotToBeTakenOutFlag Then

                ' This check runs only when NotToBeTakenOutFlag is on. A barred book clears both
                ' code boxes and the labels and moves focus to the all-in-one box or the guest
                ' box, whichever input group is visible. It then returns True without filling the
                ' book labels or Id.
                If SDR.Item("帯出禁止フラグ") = True Then
                    Me.Mssage.Text = m_LOCAL_MSG(20)
                    Me.lbl_Simei.Text = ""
                    Me.lbl_siryoumei.Text = ""
                    Me.lbl_action.Text = ""
                    Chenge_Color(2)
                    If Me.Group_Code.Visible = True Then '全て入力画面
                        Me.txt_AllCode.Text = ""
                        txt_BooksCode.Text = ""
                        Me.txt_AllCode.Focus()
                        txt_GuestCode.Text = ""
                    Else
                        '組み合わせ入力
                        txt_GuestCode.Text = ""
                        txt_BooksCode.Text = ""
                        txt_GuestCode.Focus()
                    End If
                    GetBookInfo = True
                    Exit Function
                End If
            End If


            '情報非表示フラグ
            If m_gBaseInfo.Information_Protect = True Then
                ' The mask also flows into lbl_siryoumei, but m_strBeforeBookName below still
                ' takes the real title from the reader.
                lbl_BookName.Text = "***************"
            Else
                lbl_BookName.Text = CStr(SDR.Item("書名")).ToString
            End If
            Me.lbl_siryoumei.Text = Me.lbl_BookName.Text
            ' A NULL 請求番号 becomes an empty string in both the label and m_strBeforeSeikyu, so
            ' later string use never meets DBNull.
            If SDR.Item("請求番号") Is DBNull.Value Then
                Me.lbl_Seikyu.Text = ""
                m_strBeforeSeikyu = ""
            Else
                Me.lbl_Seikyu.Text = CStr(SDR.Item("請求番号")).ToString
                m_strBeforeSeikyu = SDR.Item("請求番号")
            End If
            ' These fields keep the last book found; FormInfoClear checks whether
            ' m_strBeforeBookNo is Nothing to decide whether the book labels stay on screen.
            m_strBeforeBookNo = IN_BOOK_NO
            m_strBeforeBookName = SDR.Item("書名")


            Jyoseki = SDR.Item("除籍フラグ") 'Add 2008/06/12
            cFumei = SDR.Item("不明図書フラグ") 'Add 2008/06/12
            ' blnIdSet records that Me.Id now belongs to this lookup, which Finally checks before
            ' counting reservations.
            Me.Id = CInt(SDR.Item("ID"))
            blnIdSet = True

            '10ケタ請求番号
            If SDR.Item("媒体種別") Is DBNull.Value = True Then
                ' A NULL 媒体種別 is stored in S_baitai as an empty string.
                S_baitai = ""
            Else
                S_baitai = SDR.Item("媒体種別")
            End If

            ' Exit Try passes through Finally and then reaches the code after End Try, which
            ' returns True.
            Exit Try
        Catch ex As Exception
            ' The exception is appended with a timestamp to SPJr_ERR.txt using the system default
            ' encoding; the reader and connection are then closed and False is returned.
            Dim Str As String = vbNewLine + vbNewLine + Now + ":" + ex.ToString & " :GetBookInfo"
            Dim sw As New IO.StreamWriter(Windows.Forms.Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(Str)
            sw.Close()

            If SDR Is Nothing = False Then
                SDR.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            GetBookInfo = False
            Exit Function
        Finally
            ' Finally runs on every exit, including the not-found, barred and error returns, so
            ' the reservation count is fetched only once Me.Id has been set from this lookup.
            If Cn.State <> ConnectionState.Closed Then
                Cn.Close()
            End If

            '予約件数取得
            If txt_GuestCode.Text <> "" AndAlso blnIdSet Then
                intTick2 = System.Environment.TickCount
                YOYAKU_CNT = m_clsResql.getYayakuDataCount2(Me.Id, txt_GuestCode.Text, m_Connection, Nothing)

                Debug.WriteLine("GetYayakuDataCount2 ：" & (System.Environment.TickCount - intTick2).ToString & "ミリ秒")
            End If

            intTick2 = System.Environment.TickCount

            Debug.WriteLine("GetRentalOK_Count ：" & (System.Environment.TickCount - intTick2).ToString & "ミリ秒")

            Debug.WriteLine("GetbookInfo ：" & (System.Environment.TickCount - intTick).ToString & "ミリ秒")
            intTick = System.Environment.TickCount
        End Try
        ' Calling Close on a SqlConnection that is already closed has no effect, so this second
        ' close after Finally is harmless.
        If Cn Is Nothing = False Then
            Cn.Close()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Reads 貸出可能冊数 from Ｑ＿貸出可能冊数 for one ID, and returns 0 both when no row matches and on any
    ''' error. Cn.Open is called unconditionally, so Cn must be closed and already configured on
    ''' entry; otherwise the exception is logged and 0 is returned.
    ''' </summary>
    Private Function GetRentalOK_Count(ByVal IN_BOOK_ID As Double) As Long

        Dim SDR As SqlDataReader
        Dim intTick As Integer = System.Environment.TickCount

        Dim strsql As String = "SELECT 貸出可能冊数 "
        strsql = strsql & "FROM Ｑ＿貸出可能冊数 "
        strsql = strsql & "WHERE ID=" & IN_BOOK_ID
        Try
            With SQL
                .CommandText = strsql
                Cn.Open()
                SDR = .ExecuteReader()

            End With

            If SDR.HasRows Then
                SDR.Read()
            Else
                GetRentalOK_Count = 0
                Exit Function
            End If

            ' Under Option Strict Off the value is converted implicitly to Long, and a NULL fails
            ' that conversion, which is caught and returns 0.
            GetRentalOK_Count = SDR.Item("貸出可能冊数")

        Catch ex As Exception
            Dim Str As String = vbNewLine + vbNewLine + Now + ":" + ex.ToString & " :GetRentalOK_Count"
            Dim sw As New IO.StreamWriter(Windows.Forms.Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(Str)
            sw.Close()
            GetRentalOK_Count = 0
        Finally
            If Cn.State <> ConnectionState.Closed Then
                Cn.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' With DEL_DATATABLE True, the default, it clears the guest entries, the personal totals and
    ''' the rental grid; with False it clears the book code box and, depending on Mssage, the book
    ''' labels.
    ''' </summary>
    Private Sub FormInfoClear(Optional ByVal DEL_DATATABLE As Boolean = True)

        Mssage.BackColor = System.Drawing.Color.LightYellow

        If DEL_DATATABLE = True Then

            Me.txt_AllCode.Text = "" 'Add 2008/06/20
            Me.txt_GuestCode.Text = ""

            Me.lbl_Gakka.Text = ""
            Me.lbl_Gakunen.Text = ""
            Me.lbl_Class.Text = ""
            Me.txt_Simei.Text = ""

            Me.lbl_Simei.Text = ""
            Me.lbl_siryoumei.Text = "" 'Add 2008/06/20
            Me.lbl_action.Text = "" 'Add 2008/06/20
            Me.m_tblRental.Rows.Clear()

            Me.dgHistory.DataSource = m_tblRental
            Me.txt_KojinMihenkyaku.Text = ""
            Me.txt_KojinKasidasi.Text = ""
            Me.txt_KojinYoyaku.Text = ""
            Me.txt_KojinEntai.Text = ""

        End If

        Me.txt_BooksCode.Text = ""


        ' Book labels are wiped when Mssage holds text other than m_LOCAL_MSG(18). When Mssage is
        ' empty or equals that message, they are wiped only if no book has been recorded. For
        ' example, with an empty Mssage after an earlier lookup, the last title and 請求番号 stay
        ' shown.
        If Mssage.Text <> m_LOCAL_MSG(18) And Not Me.Mssage.Text.Length = 0 Then

            Me.lbl_BookName.Text = ""
            Me.lbl_Seikyu.Text = ""
            Me.lbl_Simei.Text = ""
            Me.lbl1.Text = "さんが"
            Me.lbl_siryoumei.Text = "" 'Add 2008/06/20
            Me.lbl_action.Text = "" 'Add 2008/06/20

        Else
            If m_strBeforeBookNo Is Nothing = True Then
                Me.lbl_BookName.Text = ""
                Me.lbl_Seikyu.Text = ""
                Me.lbl_Simei.Text = ""
                Me.lbl1.Text = "さんが"
                Me.lbl_siryoumei.Text = "" 'Add 2008/06/20
                Me.lbl_action.Text = "" 'Add 2008/06/20
            End If
        End If

        ' With RentalResultsIndication equal to 2 the grid rows are cleared whatever DEL_DATATABLE
        ' says; otherwise only when it is True. In both cases the grid is rebound and its caption
        ' emptied.
        If m_gBaseInfo.RentalResultsIndication = 2 Then
            Me.m_tblRental.Rows.Clear()

            Me.dgHistory.DataSource = Me.m_tblRental
            Me.dgHistory.CaptionText = ""
        Else

            If DEL_DATATABLE Then
                Me.m_tblRental.Rows.Clear()
            End If
            Me.dgHistory.DataSource = Me.m_tblRental
            Me.dgHistory.CaptionText = ""

        End If
    End Sub

    ''' <summary>
    ''' Delegates to m_clsResql, passing the connection string and Nothing; it does not touch Cn or
    ''' SQL.
    ''' </summary>
    Private Function getRentalDataCount_Today() As Integer
        Return m_clsResql.getRentalDataCount_Today(m_Connection, Nothing)
    End Function
    ''' <summary>
    ''' Counts Ｔ＿貸出 rows with 貸出中フラグ=0 whose 返却年月日 equals the text of today's date in yyyy/MM/dd
    ''' form, taken from the local clock.
    ''' </summary>
    Private Function getReturnDataCount(Optional ByVal opCnn As SqlConnection = Nothing) As Integer
        Dim SDR As SqlDataReader
        '本日返却件数
        '本日の返却件数は本日返却した冊数をカウントする
        Dim strsql As String = "SELECT COUNT(*) AS 本日返却冊数  "
        strsql = strsql & "FROM Ｔ＿貸出 "
        strsql = strsql & "WHERE 貸出中フラグ=0 "
        strsql = strsql & "AND 返却年月日='" & Format(Now, "yyyy/MM/dd") & "'"

        Try
            ' SQL is replaced here by a new command created from Cn, so after this call the shared
            ' SQL object is that new command.
            SQL = Cn.CreateCommand

            SQL.CommandText = strsql

            '075-022 st
            If Cn Is Nothing Then
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = m_Connection
                    SQL.Connection = Cn
                    Cn.Open()
                End If
            Else
                ' Cn is configured and opened only when it is closed; an open Cn is reused as it
                ' is.
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = m_Connection
                    SQL.Connection = Cn
                    Cn.Open()
                Else
                    SQL.Connection = Cn
                End If
            End If
            '075-022 ed

            SDR = SQL.ExecuteReader

            ' COUNT(*) returns exactly one row, so Read needs no HasRows check, and a day with no
            ' returns yields 0.
            SDR.Read()
            getReturnDataCount = CInt(SDR.Item("本日返却冊数"))

        Catch ex As Exception
            Dim Str As String = vbNewLine + vbNewLine + Now + ":" + ex.ToString & " :getReturnDataCount"
            Dim sw As New IO.StreamWriter(Windows.Forms.Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(Str)
            sw.Close()

            If SDR Is Nothing = False Then
                SDR.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            ' Unlike the other lookups here, a failure also shows the exception in a message box
            ' before 0 is returned.
            MessageBox.Show(ex.ToString & " :getReturnDataCount")
            getReturnDataCount = 0
        Finally
            ' The reader and connection are closed after both success and failure.
            If SDR Is Nothing = False Then
                SDR.Close()
            End If
            If Cn.State <> ConnectionState.Closed Then
                Cn.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Empties Mssage, then joins every non-NULL メッセージ in Ｔ＿メッセージ with ID=2, in 生徒番号 order and with
    ''' no separator. It returns "" when there are no rows or an error occurs. The connection string
    ''' is set and Open is called unconditionally, so Cn must be closed on entry.
    ''' </summary>
    Function GetLibraryMessage() As String


        Dim SDR As SqlDataReader
        Me.Mssage.Text = ""

        Dim myMessage As String = ""


        Dim strsql As String = "SELECT メッセージ "
        strsql = strsql & "FROM Ｔ＿メッセージ "
        strsql = strsql & "WHERE ID=2 "
        strsql = strsql & "ORDER BY 生徒番号 ASC "


        Try
            Cn.ConnectionString = m_Connection
            SQL.Connection = Cn
            SQL.CommandText = strsql

            Cn.Open()


            SDR = SQL.ExecuteReader

            ' Exit Function still runs Finally, which closes the reader and connection.
            If SDR.HasRows = False Then
                GetLibraryMessage = ""
                Exit Function
            End If

            While SDR.Read()
                If myMessage.Trim.Length <> 0 Then
                    myMessage = myMessage & ""
                End If
                ' NULL rows are skipped, so the rows "A", NULL, "B" give "AB".
                If SDR.Item("メッセージ") Is DBNull.Value = True Then
                Else
                    myMessage = myMessage & CStr(SDR.Item("メッセージ")).ToString
                End If
            End While

        Catch ex As Exception
            Dim Str As String = vbNewLine + vbNewLine + Now + ":" + ex.ToString & " :GetLibraryMessage"
            Dim sw As New IO.StreamWriter(Windows.Forms.Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(Str)
            sw.Close()

            If SDR Is Nothing = False Then
                SDR.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            GetLibraryMessage = ""
            Exit Function
        Finally
            If SDR Is Nothing = False Then
                SDR.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        GetLibraryMessage = myMessage

    End Function
    ''' <summary>
    ''' Works like GetLibraryMessage but selects ID=1 rows for IN_STUDENT_NO. It opens Cn only when
    ''' it is closed, yet Finally closes it on every exit, so a connection that was open on entry is
    ''' closed on return.
    ''' </summary>
    Function GetUserMessage(ByVal IN_STUDENT_NO As Double, Optional ByVal opCnn As SqlConnection = Nothing) As String

        Dim SDR As SqlDataReader
        Me.Mssage.Text = ""

        Dim myMessage As String = ""


        Dim strsql As String = "SELECT メッセージ "
        strsql = strsql & "FROM Ｔ＿メッセージ "
        ' The student number is concatenated into the text, e.g. 1001 gives "WHERE ID=1 AND
        ' 生徒番号=1001".
        strsql = strsql & "WHERE ID=1 AND 生徒番号=" & IN_STUDENT_NO & " "
        strsql = strsql & "ORDER BY 生徒番号 ASC "


        Try
            '075-022 st
            If Cn Is Nothing Then
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = m_Connection
                    SQL.Connection = Cn
                    Cn.Open()
                End If
            Else
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = m_Connection
                    SQL.Connection = Cn
                    Cn.Open()
                Else
                    SQL.Connection = Cn
                End If
            End If
            '075-022 ed



            SQL.CommandText = strsql

            SDR = SQL.ExecuteReader

            ' Mssage has already been emptied at this point, so a student with no messages leaves
            ' the message area blank.
            If SDR.HasRows = False Then
                GetUserMessage = ""
                Exit Function
            End If

            While SDR.Read()
                If myMessage.Trim.Length <> 0 Then
                    myMessage = myMessage & ""
                End If
                ' Only non-NULL messages are appended, directly one after another with no
                ' separator.
                If SDR.Item("メッセージ") Is DBNull.Value = False Then
                    myMessage = myMessage & CStr(SDR.Item("メッセージ")).ToString
                End If
            End While

        Catch ex As Exception
            Dim Str As String = vbNewLine + vbNewLine + Now + ":" + ex.ToString & " :GetUserMessage"
            Dim sw As New IO.StreamWriter(Windows.Forms.Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(Str)
            sw.Close()

            If SDR Is Nothing = False Then
                SDR.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            GetUserMessage = ""
            Exit Function
        Finally
            If SDR Is Nothing = False Then
                SDR.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        GetUserMessage = myMessage

    End Function

End Class

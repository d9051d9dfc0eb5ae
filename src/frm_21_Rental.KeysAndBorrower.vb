' Handles the rental screen's keyboard actions: the F6, F7 and F10 keys, the Enter key, filtering
' and validation of the user code box, the user lookup and the search button. Each function-key
' action first dismisses any open date picker. It then resets the labels, the message line and the
' open, focused box among txt_AllCode, txt_GuestCode and txt_BooksCode, according to the mode
' caption in lbl_Proc and whether Group_Code is visible. Enter moves the focus with validation
' switched off on the two code boxes, then runs the Validating and Validated handlers of the box
' it left, and afterwards checks whether they closed the form. GetStudentInfo reads one user
' through the shared SQL command and Cn connection, fills the name and affiliation, sets
' m_strGuestType, calls Henkyakubi with it and copies the result into the m_strBefore fields.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    '---■2008/08/10 今回の対応で新たに追加されたメンバー

    Private Sub keyDownF6()
        ' Any date picker still shown is dismissed first: it gets the focus so the Escape queued
        ' by SendKeys is aimed at it, and then it is hidden. keyDownF7, keyDownF10 and the inline
        ' F7 case in the KeyDown handler open with the same two steps.
        If dtp_HenkouYotei.Visible = True Then   '予定日変更が表示されていたら
            dtp_HenkouYotei.Focus()
            SendKeys.Send("{ESC}")
            dtp_HenkouYotei.Visible = False
        End If
        If dtp_Now.Visible = True Then   '予定日変更が表示されていたら
            dtp_Now.Focus()
            SendKeys.Send("{ESC}")
            dtp_Now.Visible = False
        End If

        ' The name, title and action labels go back to their idle text before the class rental
        ' dialog opens, so nothing from the previous user stays on screen behind it.
        lbl_Simei.Text = ""
        lbl1.Text = "さんが"
        lbl_siryoumei.Text = ""
        lbl_action.Text = ""

        ' Cls is a form-level field and frm_ClassRental gets this form's name as OwnerFormName;
        ' every later test of Cls runs after ShowDialog has returned.
        Cls = 1  '貸出し、返却メニューからきたときは個人貸出し
        Dim f As New frm_ClassRental
        f.OwnerFormName = Me.Name
        f.ShowDialog()
        '---■2008/10/30
        If Group_Code.Visible = True Then
            ' Both arms focus txt_AllCode, so the class-rental marker changes nothing while the
            ' group code is shown; without the group code, the book box gets the focus only when
            ' txt_Simei does not hold the marker.
            If txt_Simei.Text = "*クラス貸出*" Then
                txt_AllCode.Focus()
            Else
                txt_AllCode.Focus()
            End If
        Else
            If txt_Simei.Text = "*クラス貸出*" Then
            Else
                txt_BooksCode.Focus()
            End If
        End If
        '---■2007/09/01
        If Mssage.Text = m_LOCAL_MSG(28) OrElse Mssage.Text = m_LOCAL_MSG(29) & m_LOCAL_MSG(27) Then
            ' The message line is cleared only when it holds one of the listed combinations of
            ' m_LOCAL_MSG entries; any other message stays until a branch below replaces it.
            Mssage.Text = ""
        ElseIf Mssage.Text = m_LOCAL_MSG(28) Then
            Mssage.Text = ""
        ElseIf Mssage.Text = m_LOCAL_MSG(28) & m_LOCAL_MSG(27) Then
            Mssage.Text = ""
        End If
        ' With SerchRentalPeriod False, the return modes reopen txt_GuestCode when Cls is 1. With
        ' True, the same modes lock the user box, disable the search button and show
        ' T_LibraryMessage.
        If SerchRentalPeriod() = False Then
            Call Color_Chenge()
            ' lbl_Proc holds the mode caption; the kanji and the hiragana captions for lending are
            ' handled alike, and so are the two for returning.
            Select Case lbl_Proc.Text
                Case "貸出"
                    ' For lending, the form is cleared only when Cls is not 1 after the dialog, so
                    ' a user already entered stays on screen.
                    If Cls <> 1 Then
                        FormInfoClear(True)
                    End If
                    Call Chenge_Color(1)
                Case "返却" '返却
                    Call FormInfoClear(True)
                    '---■2008/10/30
                    If Group_Code.Visible = True Then
                        txt_AllCode.Focus()
                    Else
                        If Cls = 1 Then
                            ' The user box is made editable, enabled and a tab stop again, and the
                            ' search button is enabled; the True branch below sets all four back
                            ' the other way.
                            txt_GuestCode.ReadOnly = False
                            txt_GuestCode.Enabled = True
                            txt_GuestCode.TabStop = True
                            btn_Search.Enabled = True
                            txt_GuestCode.Focus()
                        Else
                            txt_BooksCode.Focus()
                        End If
                    End If
                    Call Chenge_Color(1)
                Case "本をかりる"
                    If Cls = 1 Then
                    Else
                        FormInfoClear(True)
                    End If

                    Call Chenge_Color(1)
                Case "本をかえす"
                    Call FormInfoClear(True)
                    '---■2008/10/30
                    If Group_Code.Visible = True Then
                        txt_AllCode.Focus()
                    Else
                        If Cls = 1 Then
                            txt_GuestCode.ReadOnly = False
                            txt_GuestCode.Enabled = True
                            txt_GuestCode.TabStop = True
                            btn_Search.Enabled = True
                            txt_GuestCode.Focus()
                        Else
                            txt_BooksCode.Focus()
                        End If
                    End If
                    Call Chenge_Color(1)
            End Select
        Else
            Select Case lbl_Proc.Text
                Case "貸出"
                    If Cls <> 1 Then
                        FormInfoClear(True)
                    End If
                    Mssage.Text = T_LibraryMessage
                    Call Chenge_Color(1)
                Case "返却" '返却
                    Call FormInfoClear(True)
                    '---■2008/10/30
                    If Group_Code.Visible = True Then
                        txt_AllCode.Focus()
                    Else
                        txt_GuestCode.ReadOnly = True
                        txt_GuestCode.Enabled = False
                        txt_GuestCode.TabStop = False
                        btn_Search.Enabled = False

                        txt_BooksCode.Focus()
                    End If
                    Mssage.Text = T_LibraryMessage
                    Call Chenge_Color(1)
                Case "本をかりる"
                    If Cls = 1 Then
                    Else
                        FormInfoClear(True)
                    End If
                    Mssage.Text = T_LibraryMessage
                    Call Chenge_Color(1)
                Case "本をかえす"
                    Call FormInfoClear(True)
                    '---■2008/10/30
                    If Group_Code.Visible = True Then
                        txt_AllCode.Focus()
                    Else
                        txt_GuestCode.ReadOnly = True
                        txt_GuestCode.Enabled = False
                        txt_GuestCode.TabStop = False
                        btn_Search.Enabled = False

                        txt_BooksCode.Focus()
                    End If
                    Mssage.Text = T_LibraryMessage
                    Call Chenge_Color(1)
            End Select
            Mssage.Text = T_LibraryMessage
            ' Only when Cls is 1 is the user box locked and Update1 called with SelectGakka,
            ' SelectGakunen and SelectClass; for any other value the grid is left as the Select
            ' Case above set it.
            If Cls = 1 Then '個人貸出しであればグリッドは更新しない
                '---■2008/10/30
                If Group_Code.Visible = True Then
                    txt_AllCode.Focus()
                Else
                    txt_GuestCode.ReadOnly = True
                    txt_GuestCode.Enabled = False
                    txt_GuestCode.TabStop = False
                    btn_Search.Enabled = False
                    txt_BooksCode.Focus()
                End If
                Call Update1(SelectGakka, SelectGakunen, SelectClass)
            End If
            Mssage.Text = T_LibraryMessage

            ' The True path ends with the same idle labels as the start of the method, whatever
            ' the calls above wrote into them.
            lbl_Simei.Text = ""
            lbl1.Text = "さんが"
            lbl_siryoumei.Text = ""
            lbl_action.Text = ""
        End If
    End Sub

    Private Sub keyDownF7()
        '検索

        If dtp_HenkouYotei.Visible = True Then   '予定日変更が表示されていたら
            dtp_HenkouYotei.Focus()
            SendKeys.Send("{ESC}")
            dtp_HenkouYotei.Visible = False
        End If
        If dtp_Now.Visible = True Then   '予定日変更が表示されていたら
            dtp_Now.Focus()
            SendKeys.Send("{ESC}")
            dtp_Now.Visible = False
        End If

        ' The form is cleared both before and after the focus is chosen, and then the library
        ' message and colour 1 are restored, putting the screen back into its waiting state.
        Call FormInfoClear(True)
        If Group_Code.Visible = True Then
            txt_AllCode.Focus()
        Else
            ' When neither the group code nor txt_AllCode is shown, the user box is opened. In the
            ' return modes it is closed again at once and the focus goes to the book box, so a
            ' return starts from the book code.
            If txt_AllCode.Visible = False Then
                txt_GuestCode.Enabled = True
                txt_GuestCode.ReadOnly = False
                If lbl_Proc.Text = "本をかえす" Or lbl_Proc.Text = "返却" Then
                    txt_GuestCode.Enabled = False
                    txt_GuestCode.ReadOnly = True
                    txt_BooksCode.Focus()
                Else
                    txt_GuestCode.Focus()
                End If
            End If
        End If
        Call FormInfoClear(True)
        Mssage.Text = T_LibraryMessage
        Call Chenge_Color(1)
    End Sub

    Private Sub keyDownF10()
        '閉じる
        If dtp_HenkouYotei.Visible = True Then   '予定日変更が表示されていたら
            dtp_HenkouYotei.Focus()
            SendKeys.Send("{ESC}")
            dtp_HenkouYotei.Visible = False
        End If
        If dtp_Now.Visible = True Then   '予定日変更が表示されていたら
            dtp_Now.Focus()
            SendKeys.Send("{ESC}")
            dtp_Now.Visible = False
        End If
        ' Close comes after the picker reset, so the form shuts from the same state that F6 and F7
        ' start from.
        Me.Close()
    End Sub

    Private Sub frm_21_Rental_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Only Enter is acted on here, and Chr(13) is the carriage return it produces; every other
        ' key passes through untouched.
        If e.KeyChar = Chr(13) Then
            '---■蔵書コードの処理中か確認
            If Me.ActiveControl.Name = "txt_BooksCode" And txt_BooksCode.Text = "" And txt_Simei.Text = "*クラス貸出*" Then
                e.Handled = False
                Exit Sub
            End If
            ' Full-width characters in the book code are narrowed before any validation reads it,
            ' e.g. "１２３" becomes "123".
            If IsHalf(txt_BooksCode.Text) = False Then
                txt_BooksCode.Text = StrConv(Me.txt_BooksCode.Text, VbStrConv.Narrow, 0)
            End If
            '---■Enter/Tabキーの挙動を logic_onepro.vb/Method_KeyPress() から移動
            ' Mono validates the box being left while that box still has the focus, so a Focus() on
            ' it in its Validated code is lost and the Enter's move wins. The move is made without
            ' validation, and the box left is validated after it, where its Focus() calls hold.
            Dim leaving As Control = Me.ActiveControl
            ' A single CancelEventArgs goes to whichever Validating handler runs, and its Cancel
            ' decides between putting the focus back in that box and running its Validated
            ' handler.
            Dim check As New System.ComponentModel.CancelEventArgs
            ' With CausesValidation off, SelectNextControl raises no Validating or Validated
            ' events for these two boxes, so the calls below are the only validation of this move.
            ' Both flags must be turned back on afterwards, or Tab and mouse moves would skip
            ' validation from then on.
            txt_GuestCode.CausesValidation = False
            txt_BooksCode.CausesValidation = False
            ' The arguments move forward in tab order, stop only at tab stops, enter nested
            ' containers and wrap around after the last control.
            SelectNextControl(Me.ActiveControl, True, True, True, True)
            If leaving Is Me.ActiveControl Then
                ' No box was left: with the user box locked the book box keeps the focus, and the
                ' code below validates it.
            ElseIf leaving Is txt_GuestCode Then
                txt_GuestCode_Validating(txt_GuestCode, check)
                If check.Cancel Then txt_GuestCode.Focus() Else txt_GuestCode_Validated(txt_GuestCode, Nothing)
            ElseIf leaving Is txt_BooksCode Then
                txt_BooksCode_Validating(txt_BooksCode, check)
                If check.Cancel Then txt_BooksCode.Focus() Else txt_BooksCode_Validated(txt_BooksCode, Nothing)
            End If
            txt_GuestCode.CausesValidation = True
            txt_BooksCode.CausesValidation = True
            ' Marking Enter as handled keeps it from any further default processing once the move
            ' has been made.
            e.Handled = True
            ' The close card (F000000010) has closed the screen in the validation of the box left,
            ' or, below, in the book box's own validation.
            If Me.IsDisposed Then Exit Sub

            '22/10/26
            If Me.ActiveControl.Name = "txt_BooksCode" And txt_GuestCode.TabStop = False Then
                ' The book box still has the focus and the user box is locked, so the move above
                ' validated nothing and the book box is validated here. Both handlers get Nothing
                ' as their event argument and may close the form, which is why the disposal check
                ' follows.
                txt_BooksCode_Validating(txt_BooksCode, Nothing)
                txt_BooksCode_Validated(txt_BooksCode, Nothing)
                If Me.IsDisposed Then Exit Sub
            End If

            '---■2008/10/30
            If Me.ActiveControl.Name = "txt_AllCode" Then
                ' When txt_AllCode has the focus after the move, its Validating and Validated
                ' handlers run in that order, each with Nothing as its argument.
                txt_AllCode_Validating(txt_AllCode, Nothing)
                txt_AllCode_Validated(txt_AllCode, Nothing)
            End If
        End If
    End Sub

    Private Sub frm_21_Rental_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' The F3 and F8 cases are empty and do nothing; F1, F2, F4 and F5 hand off to their own
        ' handlers.
        Select Case e.KeyCode
            Case Keys.F1
                '貸出
                Call keyDownF1()
            Case Keys.F2
                '返却
                Call keyDownF2()
            Case Keys.F3 '拡大印刷
            Case Keys.F4
                '終了
                Call keyDownF4()
            Case Keys.F5
                '直前の利用者に戻る
                Call keyDownF5()
            Case Keys.F6
                Call keyDownF6()
            Case Keys.F7
                ' Unlike keyDownF7, this inline copy leaves txt_GuestCode enabled and editable in
                ' the return modes, and it clears the form only once.
                If dtp_HenkouYotei.Visible = True Then   '予定日変更が表示されていたら
                    dtp_HenkouYotei.Focus()
                    SendKeys.Send("{ESC}")
                    dtp_HenkouYotei.Visible = False
                End If
                If dtp_Now.Visible = True Then   '予定日変更が表示されていたら
                    dtp_Now.Focus()
                    SendKeys.Send("{ESC}")
                    dtp_Now.Visible = False
                End If

                Call FormInfoClear(True)
                If Group_Code.Visible = True Then
                    txt_AllCode.Focus()
                Else
                    If txt_AllCode.Visible = False Then
                        txt_GuestCode.Enabled = True
                        txt_GuestCode.ReadOnly = False
                        If lbl_Proc.Text = "本をかえす" Or lbl_Proc.Text = "返却" Then
                            txt_BooksCode.Focus()
                        Else
                            txt_GuestCode.Focus()
                        End If
                    End If
                End If
                Mssage.Text = T_LibraryMessage
                Call Chenge_Color(1)
            Case Keys.F8
            Case Keys.F10
                Call keyDownF10()
        End Select
    End Sub

    Private Sub txt_GuestCode_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_GuestCode.KeyPress
        '数字、修正、Ａ-Ｚ以外は入力されない
        If (e.KeyChar < Chr(&H30) Or e.KeyChar > Chr(&H39)) And e.KeyChar <> vbBack _
        And (Char.ToUpper(e.KeyChar) < Chr(&H41) Or Char.ToUpper(e.KeyChar) > Chr(&H5A)) Then
            ' A key is dropped unless it is a digit 0 to 9, Backspace, or a letter A to Z in
            ' either case, because the letter test uses the upper-case form. For example, 'a'
            ' passes as 'A', while '-' and full-width digits are dropped.
            e.Handled = True
        End If
        ' The message line is cleared on every key press, including the ones rejected above.
        Mssage.Text = ""
    End Sub
    '--------------------------------------------------------------------------------
    '機能：利用者コードのValidatingイベント
    '引数：sender : イベントの発生元
    '          e : イベント
    '戻値：なし
    '備考：
    '--------------------------------------------------------------------------------
    Private Sub txt_GuestCode_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_GuestCode.Validating
        '必須チェックは、外部フォームで行っているため、削除 2006/08/30
        're3/07/26Start メッセージクリア
        lbl_BookName.Text = ""
        ' Each validation starts by blanking lbl_BookName, lbl_Seikyu and the name, title and
        ' action labels, so no text from the previous user stays on screen.
        lbl_Seikyu.Text = ""
        lbl_Simei.Text = ""
        lbl1.Text = "さんが"       '---■2008/9/29
        lbl_siryoumei.Text = ""
        lbl_action.Text = ""
        're3/07/26End
        If txt_GuestCode.Text = "" Then
            '---■2009/1/27 変更
            m_tblRental.Rows.Clear()
            ' Rebinding dgHistory to the emptied m_tblRental clears the history grid; an empty box
            ' then passes validation without cancelling.
            dgHistory.DataSource = m_tblRental
            Exit Sub
        Else
            If IsNumeric(txt_GuestCode.Text.Trim) = True Then
                ' Trimmed text that is numeric and equal to zero, such as "0" or " 000", is wiped
                ' and validation is cancelled, so the focus stays in the user box.
                If CDbl(txt_GuestCode.Text.Trim) = 0 Then
                    txt_GuestCode.Text = ""
                    '---■2009/1/27 変更
                    m_tblRental.Rows.Clear()
                    dgHistory.DataSource = m_tblRental
                    e.Cancel = True
                    Exit Sub
                End If
            End If
            '---Value Get
            If txt_GuestCode.Text.Substring(0, 1) <> "F" Then
                Dim op As String = txt_GuestCode.Text
                Select Case op
                    Case "F000000001"
                        Call FormInfoClear(True)
                        SendKeys.Send("{F1}")
                        txt_GuestCode.Text = ""
                        '---■2009/1/27 変更
                        m_tblRental.Rows.Clear()
                        dgHistory.DataSource = m_tblRental
                        txt_GuestCode.Focus()   '22/08/13
                        Exit Sub
                    Case "F000000002"
                        Call FormInfoClear(True)
                        SendKeys.Send("{F2}")
                        txt_GuestCode.Text = ""
                        '---■2009/1/27 変更
                        m_tblRental.Rows.Clear()
                        dgHistory.DataSource = m_tblRental
                        txt_GuestCode.Focus()   '22/08/13
                        Exit Sub
                    Case "F000000003"
                        SendKeys.Send("{F3}")
                        txt_GuestCode.Text = ""
                        '---■2009/1/27 変更
                        m_tblRental.Rows.Clear()
                        dgHistory.DataSource = m_tblRental
                        txt_GuestCode.Focus()   '22/08/13
                        Exit Sub
                    Case "F000000004"
                        SendKeys.Send("{F4}")
                        txt_GuestCode.Text = ""
                        '---■2009/1/27 変更
                        m_tblRental.Rows.Clear()
                        dgHistory.DataSource = m_tblRental
                        txt_GuestCode.Focus()   '22/08/13
                        Exit Sub
                    Case "F000000005"
                        SendKeys.Send("{F5}")
                        txt_GuestCode.Text = ""
                        '---■2009/1/27 変更
                        m_tblRental.Rows.Clear()
                        dgHistory.DataSource = m_tblRental
                        txt_GuestCode.Focus()   '22/08/13
                        Exit Sub
                    Case "F000000006"
                        SendKeys.Send("{F6}")
                        txt_GuestCode.Text = ""
                        '---■2009/1/27 変更
                        m_tblRental.Rows.Clear()
                        dgHistory.DataSource = m_tblRental
                        txt_GuestCode.Focus()   '22/08/13
                        Exit Sub
                    Case "F000000007"
                        SendKeys.Send("{F7}")
                        txt_GuestCode.Text = ""
                        '---■2009/1/27 変更
                        m_tblRental.Rows.Clear()
                        dgHistory.DataSource = m_tblRental
                        txt_GuestCode.Focus()   '22/08/13
                        Exit Sub
                    Case "F000000008"
                        SendKeys.Send("{F8}")
                        txt_GuestCode.Text = ""
                        '---■2009/1/27 変更
                        m_tblRental.Rows.Clear()
                        dgHistory.DataSource = m_tblRental
                        txt_GuestCode.Focus()   '22/08/13
                        Exit Sub
                    Case "F000000010"
                        SendKeys.Send("{F10}")
                        txt_GuestCode.Text = ""
                        '---■2009/1/27 変更
                        m_tblRental.Rows.Clear()
                        dgHistory.DataSource = m_tblRental
                    Case Else
                End Select
            Else
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the user is loaded or the number is zero, and False when no row matches or
    ''' an exception is raised.
    ''' </summary>
    Private Function GetStudentInfo(ByVal IN_STUDENT_NO As Double) As Boolean

        Dim mySqlDataReader As SqlDataReader
        ' Start_Time and the Debug.WriteLine calls time each stage in milliseconds using
        ' TickCount; they write only to debug output.
        Dim Start_Time As Integer = System.Environment.TickCount

        ' A zero number stands for class rental: txt_Simei gets the class marker, or the mask when
        ' Information_Protect is on, and the database is not touched.
        If CDbl(CStr(IN_STUDENT_NO)) = 0 Then
            If m_gBaseInfo.Information_Protect = True Then
                txt_Simei.Text = "************"
            Else
                txt_Simei.Text = "*クラス貸出*"
            End If
            Return True
        End If
        Dim SelectStr As String

        ' The user number is bound through the @利用者番号 parameter rather than written into the SQL
        ' text.
        SelectStr = "SELECT 利用者区分, 利用者氏名, 利用者, ふりがな "
        SelectStr = SelectStr & "FROM Ｔ＿利用者 WHERE 利用者番号=@利用者番号"

        Try
            SQL.CommandText = SelectStr
            ' SQL and Cn are shared with the rest of the form, so the parameters are cleared first
            ' and none left over from an earlier query is sent again.
            SQL.Parameters.Clear()
            SQL.Parameters.AddWithValue("@利用者番号", IN_STUDENT_NO)
            If Cn Is Nothing Then
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = m_Connection
                    SQL.Connection = Cn
                    Cn.Open()
                End If
            Else
                ' The connection string is set only while the connection is closed; in both arms
                ' the command is attached to Cn before it runs.
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = m_Connection
                    SQL.Connection = Cn
                    Cn.Open()
                Else
                    SQL.Connection = Cn
                End If
            End If

            System.Diagnostics.Debug.WriteLine("StudentInfo 1：" + (System.Environment.TickCount - Start_Time).ToString + "ミリ秒")
            Start_Time = System.Environment.TickCount

            mySqlDataReader = SQL.ExecuteReader()

            ' With no matching row the function returns False; that Return still runs Finally,
            ' which closes the reader and the connection.
            If mySqlDataReader.HasRows = False Then
                Return False
            Else
                mySqlDataReader.Read()

            End If

            System.Diagnostics.Debug.WriteLine("StudentInfo 2：" + (System.Environment.TickCount - Start_Time).ToString + "ミリ秒")
            Start_Time = System.Environment.TickCount
            '---■2009/06/03
            '非表示処理を追加
            If m_gBaseInfo.Information_Protect = True Then
                ' With Information_Protect on, the mask replaces the name and no name column is
                ' read.
                txt_Simei.Text = "************"
            Else
                '----------------------
                'ふりがな
                '2014/03/10 add start
                Dim furiname As String = ""
                ' When m_School_Mode is 0 the reading is shown, first widened and then turned into
                ' hiragana, e.g. half-width "ﾀﾅｶ" becomes "タナカ" and then "たなか". An empty reading
                ' falls back to the full name, and every other mode shows the full name.
                If m_School_Mode = 0 Then
                    If mySqlDataReader("ふりがな").ToString.Length = 0 Then
                        furiname = CStr(mySqlDataReader("利用者氏名")).ToString
                    Else
                        furiname = StrConv(mySqlDataReader("ふりがな").ToString, VbStrConv.Wide, 0)
                        furiname = StrConv(furiname, VbStrConv.Hiragana, 0)
                    End If
                Else
                    furiname = mySqlDataReader("利用者氏名").ToString
                End If
                System.Diagnostics.Debug.WriteLine("StudentInfo 2-1：" + (System.Environment.TickCount - Start_Time).ToString + "ミリ秒")
                Start_Time = System.Environment.TickCount
                txt_Simei.Text = furiname
                '----------------------
                System.Diagnostics.Debug.WriteLine("StudentInfo 2-2：" + (System.Environment.TickCount - Start_Time).ToString + "ミリ秒")
                Start_Time = System.Environment.TickCount

            End If

            '所属
            lbl_Gakka.Text = mySqlDataReader("利用者").ToString '2014/03/06 add

            ' A user type of "0" is stored as "1" and any other value is kept as read. The
            ' comparison is late-bound because Option Strict is Off.
            If mySqlDataReader("利用者区分") = "0" Then
                m_strGuestType = "1"
            Else

                m_strGuestType = mySqlDataReader("利用者区分")
            End If

            System.Diagnostics.Debug.WriteLine("StudentInfo 3：" + (System.Environment.TickCount - Start_Time).ToString + "ミリ秒")
            Start_Time = System.Environment.TickCount

            'Rentalしている本の表示（データグリッド）
            '---■2008/07/31 今回の対応で引数に利用者区分追加
            Call Henkyakubi(CInt(m_strGuestType))
            System.Diagnostics.Debug.WriteLine("StudentInfo 4：" + (System.Environment.TickCount - Start_Time).ToString + "ミリ秒")
            Start_Time = System.Environment.TickCount

            '---■2008/08/10
            m_strBeforeGakka = lbl_Gakka.Text
            ' lbl_Gakunen and lbl_Class are not set in this function, so their m_strBefore copies
            ' take whatever text those labels already hold, alongside the affiliation and name
            ' just loaded.
            m_strBeforeGakunen = lbl_Gakunen.Text
            m_strBeforeClass = lbl_Class.Text
            m_strBeforeSimei = txt_Simei.Text

        Catch exp As Exception
            Dim ErrString As String
            '---■2008/07/31 今回の対応で以下のエラーログを制作
            ErrString = vbCrLf & vbCrLf & Now & ":" & exp.ToString & vbCrLf
            ErrString = ErrString & "GetStudentInfo：IN_STUDENT_NO=" & CStr(IN_STUDENT_NO) & " opCnn=" & Cn.Database
            Dim sw As New System.IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default)
            sw.Write(ErrString)
            sw.Close()

            ' Returning False here also runs Finally, which performs the same two closes again.
            If mySqlDataReader Is Nothing = False Then
                mySqlDataReader.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            Return False
        Finally
            If mySqlDataReader Is Nothing = False Then
                mySqlDataReader.Close()
            End If
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return True

    End Function
    ''' <summary>
    ''' For a zero number the name label shows the class-rental marker and True is returned; any
    ''' other number falls through, leaves the label unchanged and returns the Boolean default,
    ''' False.
    ''' </summary>
    Private Function ClassKasidasi(ByVal IN_STUDENT_NO As Double) As Boolean
        If CDbl(CStr(IN_STUDENT_NO)) = 0 Then
            lbl_Simei.Text = "*クラス貸出*"
            Return True
        Else
        End If
    End Function


    ''' <summary>
    ''' The user search dialog opens modally with this form named as its owner; afterwards the focus
    ''' goes to txt_AllCode when the group code is shown, otherwise to the book box.
    ''' </summary>
    Private Sub btn_Search_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Search.Click
        Dim m As New frm_Etc_UserSearch
        m.OwnerFormName = Me.Name
        m.ShowDialog()
        If Group_Code.Visible = True Then
            txt_AllCode.Focus()
        Else
            txt_BooksCode.Focus()
        End If
        Exit Sub

    End Sub

End Class

' Two Validated handlers drive scanning on the rental form: one takes a guest code, the other a
' book code. Each handler first normalizes its box. Full-width text is narrowed, CD_FLG and
' CD_FLG2 can shorten the code, m_ClsSerchCute can replace it, and it is capped at 20 Shift_JIS
' bytes; guest codes starting with F act as function-key commands, and non-numeric codes are then
' rejected. The guest handler opens Cn, loads the student, the history, the user message and the
' limit checks, and stores the code in m_strBeforeGuest. The book handler branches on
' lbl_Proc.Text into lending or return, reads m_strBeforeGuest to rebuild the history, and chooses
' the box that takes focus for the next scan.
Option Strict Off
Option Explicit On 

Imports System.Text
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Data.SqlTypes
Imports Microsoft.Win32
Imports ADODB

Partial Public Class frm_21_Rental
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Runs when focus leaves a validated guest code box. F-command codes are handled before the
	''' numeric test because they contain a letter, and the code is cut and looked up before
	''' GetStudentInfo sees it. Every exit inside the Try still passes through Finally, so Cn is
	''' closed again whenever this handler leaves the Try.
	''' </summary>
	Private Sub txt_GuestCode_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_GuestCode.Validated

		' t0 is a lap timer reset after each Debug line; t1 is kept to report the whole handler's
		' time at the end.
		Dim t0, t1 As Integer

		Dim BookNo, strGuestCode As String
		Dim checkcode As Integer

		t0 = System.Environment.TickCount()
        t1 = System.Environment.TickCount()

        Mssage.Text = T_LibraryMessage
        Chenge_Color(1)

        ' An empty box leaves after only the reset above, so a blank guest field replaces any
        ' earlier error with T_LibraryMessage.
        If txt_GuestCode.Text.Length = 0 Then Exit Sub

		' Narrowing first lets full-width digits or a full-width F pass the F test and IsNumeric
		' below.
		If IsHalf(txt_GuestCode.Text) = False Then

			txt_GuestCode.Text = VB.StrConv(txt_GuestCode.Text, VbStrConv.Narrow)
		End If

		If txt_GuestCode.Text.Substring(0, 1) = "F" Then

			' Only an uppercase F at the start counts as a command. Codes 1, 2, 4, 5, 6 and 7 call
			' the matching keyDownF routine, 10 clears the form first, and 3, 8, 9 or any other F
			' code does nothing. In every case the box is emptied and the handler stops, so a
			' command code never reaches the student lookup.
			Select Case txt_GuestCode.Text
				Case "F000000001"
					Call keyDownF1()
				Case "F000000002"
					Call keyDownF2()
				Case "F000000003"
				Case "F000000004"
					Call keyDownF4()
				Case "F000000005"
					Call keyDownF5()
				Case "F000000006"
					Call keyDownF6()
				Case "F000000007"
					Call keyDownF7()
				Case "F000000008"
				Case "F000000009"
				Case "F000000010" : FormInfoClear() : keyDownF10()
				Case Else
			End Select

			txt_GuestCode.Text = ""
			Exit Sub
        End If

        ' Any other letter or symbol is rejected here: the guest fields and history grid are
        ' emptied, m_LOCAL_MSG(16) is shown, and focus stays on the guest box.
        If IsNumeric(txt_GuestCode.Text) = False Then

            txt_GuestCode.Text = ""
            lbl_Gakka.Text = ""
            lbl_Gakunen.Text = ""
            lbl_Class.Text = ""
            txt_Simei.Text = ""

            Mssage.Text = m_LOCAL_MSG(16) ' 入力番号を確認してください。
            Chenge_Color(2)
            txt_GuestCode.Focus()
            m_tblRental.Rows.Clear()
            dgHistory.DataSource = m_tblRental
            Exit Sub
        Else

            ' CD_FLG keeps at most the first 10 characters, and CD_FLG2 then drops the last one.
            ' With both set, "123456789012" becomes "1234567890" and then "123456789". A
            ' one-character code becomes empty, which later sends control through _OverIf to the
            ' clearing branch.
            If CD_FLG = True Then

                txt_GuestCode.Text = VB.Mid(txt_GuestCode.Text, 1, 10)

            End If
            If Len(txt_GuestCode.Text) > 0 Then
                If CD_FLG2 = True Then
                    Cute_Len = Len(txt_GuestCode.Text)
                    txt_GuestCode.Text = VB.Mid(txt_GuestCode.Text, 1, Cute_Len - 1)
                End If
            End If
        End If

		BookNo = "" 'COMBINATION  CC-101 20210821
		' When m_bOthersGuestNo1 is set, SerchGuestNo may map the scanned code to another number;
		' an empty result keeps the scanned code.
		If m_bOthersGuestNo1 = True Then
			BookNo = m_ClsSerchCute.SerchGuestNo(txt_GuestCode.Text)
			If BookNo <> "" Then
				txt_GuestCode.Text = BookNo
			End If

			Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
			' The code is capped at 20 Shift_JIS bytes: a 24-digit code (24 bytes) is cut to its
			' first 20 digits, while a code of 19 or 20 bytes comes back unchanged. The caret is
			' then moved to the end.
			If sjisEnc.GetByteCount(txt_GuestCode.Text) > 19 Then
				txt_GuestCode.Text = New String(sjisEnc.GetChars(sjisEnc.GetBytes(txt_GuestCode.Text), 0, 20))
				txt_GuestCode.SelectionStart = Len(txt_GuestCode.Text)
			End If
		Else
			Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
		End If
		' Checked again because the lookup above can replace the code. The error wording depends
		' on m_School_Mode, and mode 0 uses kana-only text.
		If Len(txt_GuestCode.Text) > 0 Then
			If IsNumeric(txt_GuestCode.Text) = False Then
				' 入力した番号が、間違っています。
				If m_School_Mode = 0 Then
                    MessageBox.Show("にゅうりょくされたばんごうが、まちがっています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show("入力した番号が、間違っています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
				txt_GuestCode.Focus()
				txt_GuestCode.Text = ""
                Exit Sub
			End If
        End If

        Try

            ' Cn is opened only when closed, and the Finally block closes it again, so each
            ' validation normally opens a fresh connection.
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn

                Cn.Open()
            End If

            ' An empty code here, for example after CD_FLG2 removed the only character, skips the
            ' lookups and falls to the clearing branch after _OverIf.
            If txt_GuestCode.Text.Length = 0 Then GoTo _OverIf

            ' When GetStudentInfo finds nothing, every guest, book and count field is cleared and
            ' m_LOCAL_MSG(14) is shown. Focus returns to txt_AllCode if the group panel is
            ' visible, or to txt_GuestCode otherwise.
            If GetStudentInfo(txt_GuestCode.Text) = False Then

                m_tblRental.Clear()

                txt_AllCode.Text = ""
                txt_GuestCode.Text = ""

                ''20080924
                m_tblRental.Rows.Clear()
                dgHistory.DataSource = m_tblRental
                ''20080924

                txt_BooksCode.Text = ""
                txt_Simei.Text = ""
                lbl_Gakka.Text = ""
                lbl_Gakunen.Text = ""
                lbl_Class.Text = ""
                txt_KojinKasidasi.Text = ""
                txt_KojinMihenkyaku.Text = ""
                txt_KojinEntai.Text = ""
                txt_KojinYoyaku.Text = ""
                lbl_BookName.Text = ""
                lbl_Seikyu.Text = ""
                lbl_Simei.Text = ""
                lbl1.Text = "さんが"
                lbl_siryoumei.Text = ""
                lbl_action.Text = ""

                Mssage.Text = ""
                '利用者登録されていません
                Mssage.Text = m_LOCAL_MSG(14)
                Chenge_Color(2)
                If Group_Code.Visible = False Then
                    txt_GuestCode.Focus()
                Else
                    txt_AllCode.Focus()
                End If
                Exit Sub
            End If

            System.Diagnostics.Debug.WriteLine("処理時間 1：" + (System.Environment.TickCount - t0).ToString() + "ミリ秒")
            t0 = System.Environment.TickCount()
            System.Diagnostics.Debug.WriteLine("処理時間 2：" + (System.Environment.TickCount - t0).ToString() + "ミリ秒")
            t0 = System.Environment.TickCount()

            If CreateRentalHistory(txt_GuestCode.Text) = False Then GoTo _OverIf

' Both an empty code and a built history arrive here, whatever CreateRentalHistory returned. From
' here the code length alone decides between loading the guest's message and limits or clearing
' the form.
_OverIf:
            System.Diagnostics.Debug.WriteLine("処理時間 3：" + (System.Environment.TickCount - t0).ToString() + "ミリ秒")
            t0 = System.Environment.TickCount()

            If Len(txt_GuestCode.Text) > 0 Then
                ' m_strBeforeGuest is the guest the book handler uses to rebuild the history after
                ' each lending or return.
                m_strBeforeGuest = txt_GuestCode.Text

                ' Reopens Cn if one of the calls above left it closed.
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = m_Connection
                    SQL.Connection = Cn

                    Cn.Open()
                End If

                ' A guest-specific message from GetUserMessage takes precedence; only when it is
                ' empty does T_LibraryMessage return to the message area.
                Mssage.Text = T_LibraryMessage
                U_LibraryMessage = ""
                U_LibraryMessage = GetUserMessage(txt_GuestCode.Text, Nothing)

                Mssage.Text = ""
                Mssage.Text = U_LibraryMessage

                If Mssage.Text = "" Then
                    Mssage.Text = ""
                    Mssage.Text = T_LibraryMessage
                Else
                End If

                S_baitai = ""

                ' Message texts built from m_LOCAL_MSG entries 27, 28 and 29 in the listed
                ' combinations are blanked rather than shown.
                Select Case Mssage.Text

                    Case m_LOCAL_MSG(28), m_LOCAL_MSG(29) + m_LOCAL_MSG(27), m_LOCAL_MSG(28), m_LOCAL_MSG(28) + m_LOCAL_MSG(27)

                        Mssage.Text = ""
                End Select

                System.Diagnostics.Debug.WriteLine("処理時間 5：" + (System.Environment.TickCount - t0).ToString() + "ミリ秒")
                t0 = System.Environment.TickCount()

                ' If SerchRentalPeriod fails, the entry is abandoned. With txt_AllCode visible,
                ' that box and the book labels are cleared; otherwise the guest code is cleared.
                ' Focus goes back to the box just emptied.
                If SerchRentalPeriod() = False Then

                    txt_BooksCode.Focus()
                    If txt_AllCode.Visible = True Then

                        txt_AllCode.Text = ""

                        lbl_BookName.Text = ""
                        lbl_Seikyu.Text = ""
                        txt_AllCode.Focus()
                    Else

                        txt_BooksCode.Focus()
                        txt_GuestCode.Text = ""
                        txt_GuestCode.Focus()
                    End If
                    Exit Sub
                End If

                ' Guest types 0, 1 and 2 run the same check: SerchKasidasiSassuu is called only
                ' when Mediumcheck is False, and a False result keeps focus on the guest code and
                ' stops here. Any other guest type, or Mediumcheck True, skips the check.
                Select Case m_strGuestType
                    Case 0, 1
                        If m_gBaseInfo.Mediumcheck = True Then
                        ElseIf m_gBaseInfo.Mediumcheck = False Then

                            S_baitai = ""
                            If SerchKasidasiSassuu("", Nothing) = False Then
                                txt_GuestCode.Focus()

                                Exit Sub
                            Else
                                '貸出OK
                            End If
                        End If
                    Case 2
                        If m_gBaseInfo.Mediumcheck = True Then
                        ElseIf m_gBaseInfo.Mediumcheck = False Then

                            S_baitai = ""
                            If SerchKasidasiSassuu("", Nothing) = False Then
                                txt_GuestCode.Focus()

                                Exit Sub
                            Else
                                '貸出OK
                            End If
                        End If
                    Case Else
                        '不明
                End Select

                System.Diagnostics.Debug.WriteLine("処理時間 4：" + (System.Environment.TickCount - t0).ToString() + "ミリ秒")
                t0 = System.Environment.TickCount()

                ' The reservation path runs only when txt_KojinYoyaku shows something other than
                ' "0" or empty. CreateMessage fills the message area only if nothing else has
                ' claimed it.
                If txt_KojinYoyaku.Text <> "0" And txt_KojinYoyaku.Text <> "" Then

                    GetFirstYoyakuData(txt_GuestCode.Text)

                    If Mssage.Text = "" Then
                        CreateMessage()
                    End If
                End If
            Else

                ' Reached when the code became empty: the history grid is emptied and
                ' FormInfoClear(True) resets the form.
                m_tblRental.Rows.Clear()
                dgHistory.DataSource = m_tblRental

                FormInfoClear(True)

            End If

            ' An empty history drops the grid caption. Otherwise the table is rebound, the row of
            ' the current cell is selected again, and the caption notes that only 40 returned
            ' lending records are listed.
            If m_tblRental.Rows.Count = 0 Then
                dgHistory.CaptionText = ""
            Else
                dgHistory.DataSource = m_tblRental
                dgHistory.Select(dgHistory.CurrentCell.RowNumber)
                dgHistory.CurrentCell = New DataGridCell(dgHistory.CurrentCell.RowNumber, dgHistory.CurrentCell.ColumnNumber)

                ''20080924
                dgHistory.CaptionText = "※返却処理済貸出データは40件のみ表示されます。"
                ''20080924
            End If

            System.Diagnostics.Debug.WriteLine("処理時間 6：" + (System.Environment.TickCount - t0).ToString() + "ミリ秒")

            System.Diagnostics.Debug.WriteLine("GuestCode_Validated：" + (System.Environment.TickCount - t1).ToString() + "ミリ秒")

        Catch ex As Exception
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
            MessageBox.Show("ErrCode:" & ex.Message)

        Finally

            If Cn.State = System.Data.ConnectionState.Open Then
                Cn.Close()
            End If

        End Try

        ' Stamped only when the handler runs to this line; early exits, including those inside the
        ' Try, skip it.
        TextBox1.Text = Date.Now

	End Sub

	''' <summary>
	''' Runs when focus leaves a validated book code box. After the same normalization as the guest
	''' code, lbl_Proc.Text chooses the mode: m_LOCAL_MSG(10) lends the book to the current guest,
	''' m_LOCAL_MSG(11) processes a return, and any other text does nothing past the checks. Both
	''' modes rebuild the history from m_strBeforeGuest, and the closing block picks the box for the
	''' next scan.
	''' </summary>
	Private Sub txt_BooksCode_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_BooksCode.Validated
		' t0 times laps, t1 times individual calls, and t2 times the whole handler.
		Dim t0, t1, t2 As Integer
		t0 = System.Environment.TickCount()
		t1 = System.Environment.TickCount()
		t2 = System.Environment.TickCount()
        Dim ShiryouBango As String
        Dim num As Double
		Dim BookNo As String

        ' Trimming first means a blank-only entry counts as empty and only clears the book labels.
        txt_BooksCode.Text = txt_BooksCode.Text.Trim()


        If txt_BooksCode.Text = "" Then
            lbl_BookName.Text = ""
            lbl_Seikyu.Text = ""
            Exit Sub
        End If

        ShiryouBango = ""
        ' The same CD_FLG and CD_FLG2 cuts as for guest codes apply, so a 12-digit book code keeps
        ' its first 9 digits when both are set.
        If CD_FLG = True Then

            txt_BooksCode.Text = VB.Mid(txt_BooksCode.Text, 1, 10)
        End If
        If Len(txt_BooksCode.Text) > 0 Then
            If CD_FLG2 = True Then
                Cute_Len = Len(txt_BooksCode.Text)
                txt_BooksCode.Text = VB.Mid(txt_BooksCode.Text, 1, Cute_Len - 1)
            End If
        End If
        ' In lending mode without the group panel, a book code scanned before any guest code is
        ' discarded and focus is sent to the guest box.
        If Group_Code.Visible = False Then
            If lbl_Proc.Text = m_LOCAL_MSG(10) Then
                If txt_GuestCode.Text = "" Then
                    txt_BooksCode.Text = ""
                    txt_GuestCode.Focus()
                    Exit Sub
                Else
                End If
            Else
            End If
        Else
        End If

        ' A full-width entry is only narrowed here. The YOYAKU_CNT and RentalOK_CNT counters are
        ' zeroed only when the text was already half-width and numeric, before they are compared
        ' further down.
        If Len(txt_BooksCode.Text) > 0 Then
            If IsHalf(txt_BooksCode.Text) = False Then
                ''全角　20141218
                txt_BooksCode.Text = VB.StrConv(txt_BooksCode.Text, VbStrConv.Narrow)
            ElseIf IsNumeric(txt_BooksCode.Text) = True Then

                YOYAKU_CNT = 0
                RentalOK_CNT = 0
                num = CDbl(txt_BooksCode.Text)

            End If
        Else
            Exit Sub
        End If

        BookNo = ""
        ' When m_bOthersBookNo1 is set, SerchBookNo may replace the code, and the result is then
        ' capped at 20 Shift_JIS bytes as for guests.
        If m_bOthersBookNo1 = True Then
            BookNo = m_ClsSerchCute.SerchBookNo(txt_BooksCode.Text)
            If BookNo <> "" Then
                txt_BooksCode.Text = BookNo
            End If

            Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If sjisEnc.GetByteCount(txt_BooksCode.Text) > 19 Then
                txt_BooksCode.Text = New String(sjisEnc.GetChars(sjisEnc.GetBytes(txt_BooksCode.Text), 0, 20))
                txt_BooksCode.SelectionStart = Len(txt_BooksCode.Text)
            End If

        Else
            Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        End If

        ' ShiryouBango is still empty at this point, so a non-numeric code blanks the message
        ' area, clears the book name and keeps focus in the book box.
        If IsNumeric(txt_BooksCode.Text) = False Then
            Mssage.Text = ShiryouBango
            Chenge_Color(2)

            If ShiryouBango.Length > 0 Then
                ShiryouBango = "資料では数値を入力してください。"
                Chenge_Color(2)
            Else
                lbl_BookName.Text = ""
            End If
            txt_BooksCode.Focus()
            Exit Sub
        End If

        System.Diagnostics.Debug.WriteLine("BookValted 1：" + (System.Environment.TickCount - t0).ToString() + "ミリ秒")
        t0 = System.Environment.TickCount()
        Dim sjisEnc2 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        System.Diagnostics.Debug.WriteLine("BookValted 2：" + (System.Environment.TickCount - t0).ToString() + "ミリ秒")
        t0 = System.Environment.TickCount()

        Select Case lbl_Proc.Text
            Case m_LOCAL_MSG(10)

                t1 = System.Environment.TickCount()

                System.Diagnostics.Debug.WriteLine("BookInfo：" + (System.Environment.TickCount - t1).ToString() + "ミリ秒")

                ' An unknown book shows the not-found text in the book name label and empties the
                ' code for a new scan.
                If GetBookInfo(txt_BooksCode.Text) = False Then
                    '該当する資料がありません。
                    lbl_BookName.Text = "該当する資料がありません。".ToString()
                    Chenge_Color(2)

                    txt_BooksCode.Text = ""
                    lbl_Seikyu.Text = ""
                    txt_BooksCode.Focus()
                    Exit Sub
                End If

                ' When YOYAKU_CNT is nonzero, Yoyaku_z decides the outcome. A result of 1 lets
                ' YoyakuBook2 block the lending, with the current guest code placed in Riyousya_Ck
                ' first; a block clears the form and refocuses. Any other result shows
                ' m_LOCAL_MSG(18) in color 3, and lending continues.
                If YOYAKU_CNT <> 0 Then
                    If Yoyaku_z() = 1 Then
                        Riyousya_Ck = txt_GuestCode.Text
                        If YoyakuBook2(txt_BooksCode.Text) = False Then
                            Mssage.Text = ""
                            Mssage.Text = "先に予約している利用者がいるので、貸出できません。"
                            Chenge_Color(2)

                            FormInfoClear(True)
                            ''20080924
                            If Group_Code.Visible = True Then
                                txt_AllCode.Text = ""
                                txt_BooksCode.Text = ""
                                txt_AllCode.Focus()
                            Else
                                txt_GuestCode.Text = ""
                                txt_BooksCode.Text = ""
                                txt_GuestCode.Focus()
                            End If

                            Exit Sub
                        End If
                    Else
                        ShiryouBango = m_LOCAL_MSG(18)
                        Mssage.Text = ShiryouBango
                        Chenge_Color(3)
                    End If
                End If

                ' Return_bai runs only when Mediumcheck is True, the setting under which the guest
                ' handler skipped SerchKasidasiSassuu.
                If m_gBaseInfo.Mediumcheck = True Then
                    Return_bai(m_strGuestType)
                End If

                t1 = System.Environment.TickCount()

                DataSetKasidasi()

                ' With Option Strict Off the comparison with 0 is numeric. A remembered guest of
                ' "0000000000" therefore shows the class history and counts for m_strBeforeGakka,
                ' m_strBeforeGakunen and m_strBeforeClass, while "0000000123" rebuilds that
                ' guest's own history.
                If m_strBeforeGuest <> "" Then
                    If m_strBeforeGuest = 0 Then

                        CreateRental_Class(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)
                        '20091105
                        Call Class_Count(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)
                    Else
                        ' If the guest box has been emptied since, the grid and form are cleared
                        ' instead of rebuilding the history.
                        If txt_GuestCode.Text <> "" Then
                            CreateRentalHistory(m_strBeforeGuest)
                            If Group_Code.Visible = True Then
                                txt_AllCode.Focus()
                            ElseIf Me.ActiveControl.Name = "dgHistory" Then
                                txt_GuestCode.Focus()
                            End If

                        Else
                            m_tblRental.Rows.Clear()
                            dgHistory.DataSource = m_tblRental

                            FormInfoClear(True)

                            If Mssage.Text <> m_LOCAL_MSG(18) And Mssage.Text.Length <> 0 Then

                            End If

                        End If
                    End If
                End If

            Case m_LOCAL_MSG(11)


                If Len(txt_BooksCode.Text) > 0 Then
                    ' In return mode, m_strBeforeBookNo keeps the code, and the calls below read
                    ' it rather than the box.
                    m_strBeforeBookNo = txt_BooksCode.Text
                Else
                    Exit Sub
                End If

                t0 = System.Environment.TickCount()
                t1 = System.Environment.TickCount()

                ' GetRiyouysa and Henkyaku_K decide together. When GetRiyouysa succeeds, a False
                ' Henkyaku_K leads to DataSetHenkyaku and a True one to Kanendo_Henkyaku. When it
                ' fails, True still goes to Kanendo_Henkyaku, but False clears the whole form with
                ' m_LOCAL_MSG(21) and stops.
                If GetRiyouysa(m_strBeforeBookNo) = False Then

                    If Henkyaku_K(m_strBeforeBookNo) = False Then
                        '返却日が前日以前のFalse
                        txt_GuestCode.Text = ""
                        txt_Simei.Text = ""
                        lbl_Gakka.Text = ""
                        lbl_Gakunen.Text = ""
                        lbl_Class.Text = ""
                        lbl_BookName.Text = ""

                        m_tblRental.Rows.Clear()
                        dgHistory.Refresh()

                        lbl_Simei.Text = ""
                        lbl_siryoumei.Text = ""
                        lbl_action.Text = ""

                        txt_AllCode.Text = ""
                        txt_BooksCode.Text = ""
                        lbl_BookName.Text = ""
                        lbl_Seikyu.Text = ""

                        Mssage.Text = ""
                        Mssage.Text = m_LOCAL_MSG(21)
                        Chenge_Color(2)
                        If txt_AllCode.Visible = True Then
                            dgHistory.Focus()

                            txt_AllCode.Focus()
                        Else
                            dgHistory.Focus()
                            txt_BooksCode.Focus()
                        End If
                        Exit Sub
                    Else
                        ' The guest code now in the box becomes m_strBeforeGuest, so the history
                        ' rebuilt below follows that guest.
                        m_strBeforeGuest = txt_GuestCode.Text

                        GetStudentInfo(m_strBeforeGuest)
                        Kanendo_Henkyaku(m_strBeforeBookNo, False)
                    End If
                    System.Diagnostics.Debug.WriteLine("GetRiyouysa ：" + (System.Environment.TickCount - t1).ToString() + "ミリ秒")
                Else
                    System.Diagnostics.Debug.WriteLine("GetRiyouysa ：" + (System.Environment.TickCount - t1).ToString() + "ミリ秒")
                    t1 = System.Environment.TickCount()

                    m_strBeforeGuest = txt_GuestCode.Text
                    GetStudentInfo(m_strBeforeGuest)

                    If Henkyaku_K(m_strBeforeBookNo) = False Then
                        DataSetHenkyaku(CDbl(m_strBeforeBookNo))
                    Else
                        Kanendo_Henkyaku(m_strBeforeBookNo, False)
                    End If

                End If

                CreateMessage()

                ' Book info is reloaded after the return, and the counters are compared right
                ' after.
                GetBookInfo(CDbl(m_strBeforeBookNo))

                ' YoyakuBook runs when at least one counter is nonzero and RentalOK_CNT does not
                ' exceed YOYAKU_CNT. For example, 1 and 2 triggers it, while 3 and 1 or 0 and 0 do
                ' not.
                If (RentalOK_CNT <> 0 Or YOYAKU_CNT <> 0) And RentalOK_CNT <= YOYAKU_CNT Then
                    YoyakuBook(m_strBeforeBookNo)
                    Chenge_Color(3)
                End If

                ' The same numeric zero test as in lending mode: zero rebuilds the class history
                ' and counts, and any other value rebuilds that guest's history.
                If m_strBeforeGuest = 0 Then
                    CreateRental_Class(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)
                    '20091105
                    Call Class_Count(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)
                Else
                    CreateRentalHistory(m_strBeforeGuest)
                End If

                ' Any failure here, such as a code too large for Long, is ignored, so the return
                ' still completes.
                Try
                    Call GetRentalSerch(Long.Parse(m_strBeforeBookNo))
                Catch
                End Try

                dgHistory.Focus()
                txt_BooksCode.Focus()

                ' When ReserveIndication is -1, YoyakuBook is called whichever ReadOnly state
                ' txt_BooksCode has.
                If m_gBaseInfo.ReserveIndication = -1 Then
                    If txt_BooksCode.ReadOnly = True Then
                        YoyakuBook(m_strBeforeBookNo)
                    ElseIf txt_BooksCode.ReadOnly = False Then
                        YoyakuBook(m_strBeforeBookNo)
                    End If
                Else
                End If

                System.Diagnostics.Debug.WriteLine("返却 ：" + (System.Environment.TickCount - t0).ToString() + "ミリ秒")

            Case Else
        End Select

        ' With txt_AllCode visible, that box is cleared and focused. Otherwise, only when
        ' lbl_action holds text, a class lending ("*クラス貸出*" in txt_Simei) keeps the book box for
        ' the next book. Any other guest goes back to the guest box, which is emptied in lending
        ' mode.
        If txt_AllCode.Visible = True Then
            txt_AllCode.Text = ""
            txt_AllCode.Focus()

        Else
            '毎回同じコマンドでやる
            If lbl_action.Text <> "" Then
                If txt_Simei.Text = "*クラス貸出*" Then
                    txt_BooksCode.Focus()
                Else
                    If lbl_Proc.Text = m_LOCAL_MSG(10) Then
                        txt_GuestCode.Text = ""
                    End If
                    txt_GuestCode.Focus()
                End If
            End If
        End If

        System.Diagnostics.Debug.WriteLine("BookValted 4：" + (System.Environment.TickCount - t0).ToString() + "ミリ秒")

        t0 = System.Environment.TickCount()
        ' When the message area ends up showing m_LOCAL_MSG(17), both code boxes are emptied.
        If Mssage.Text = m_LOCAL_MSG(17) Then
            txt_BooksCode.Text = ""
            txt_GuestCode.Text = ""
        End If

        System.Diagnostics.Debug.WriteLine("BookCodeValidated：" + (System.Environment.TickCount - t2).ToString() + "ミリ秒")

    End Sub
End Class

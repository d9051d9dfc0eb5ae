' Handles the single barcode box on the rental form, which drives both lending and returning. The
' Validating handler catches codes beginning with "F" that act as function-key shortcuts. The
' Validated handler then normalizes other scanned text, sorts it into a book number or a user
' number using the ranges in m_gBaseInfo, and dispatches to lending, return or user lookup. The
' handlers share state through fields such as m_strBeforeGuest, m_strBeforeBookNo, YOYAKU_CNT and
' RentalOK_CNT, and through lbl_Proc.Text, which they compare with m_LOCAL_MSG(10) and
' m_LOCAL_MSG(11) to tell the current mode. Validating runs before Validated, so a recognized
' command code is cleared first and Validated returns at once on the empty text.
Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

#Region "↓↓↓ メソッド ↓↓↓"


	''-----------------------------------------------------------------------------------
	''　機能：　バーコード　入力
	''　戻値：　なし
	''　引数：　なし
	''　備考：　
	''-----------------------------------------------------------------------------------
	Private Sub txt_AllCode_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_AllCode.Validating

		' Returning on empty text guarantees that Substring(0, 1) below has a character to read.
		If txt_AllCode.Text = "" Then
			Return
		End If
		' Only text starting with "F" is treated as a command; anything else is left untouched for
		' the Validated handler.
		If txt_AllCode.Text.Substring(0, 1) <> "F" Then Return
		Select Case txt_AllCode.Text
			' Each recognized code clears the box, so the Validated handler that follows sees
			' empty text and does nothing more.
			Case "F000000001"
				FormInfoClear(True)
				keyDownF1()
				txt_AllCode.Text = ""
				txt_AllCode.Focus()
			Case "F000000002"
				FormInfoClear(True)
				keyDownF2()
				txt_AllCode.Text = ""
				txt_AllCode.Focus()
			Case "F000000003"
				' F3 and F8 are raised through SendKeys instead of a direct call, so they reach
				' the form's key handling as queued keystrokes.
				SendKeys.Send("{F3}")
				txt_AllCode.Text = ""
				txt_AllCode.Focus()
			Case "F000000004"
				keyDownF4()
				txt_AllCode.Text = ""
				txt_AllCode.Focus()
			Case "F000000005"
				keyDownF5()
				txt_AllCode.Text = ""
				txt_AllCode.Focus()
			Case "F000000006"
				' Puts the form into the m_LOCAL_MSG(10) mode before keyDownF6 runs; the Validated
				' handler later compares lbl_Proc.Text with this same message to choose the
				' lending path.
				Me.BackColor = System.Drawing.Color.AliceBlue
				lbl_Proc.Text = m_LOCAL_MSG(10)
				lbl_Proc.BackColor = System.Drawing.Color.Blue
				lbl_Proc.ForeColor = System.Drawing.Color.White
				keyDownF6()
				txt_AllCode.Text = ""
				txt_AllCode.Focus()
			Case "F000000007"
				keyDownF7()
				txt_AllCode.Text = ""
				txt_AllCode.Focus()
			Case "F000000008"
				SendKeys.Send("{F8}")

				txt_AllCode.Text = ""
				txt_AllCode.Focus()
			' Unlike the other cases, this one does not move focus back to the box.
			Case "F000000010"
				FormInfoClear(True)
				keyDownF10()
				txt_AllCode.Text = ""
			' An unrecognized F code stays in the box, so Validated goes on to process it; unless
			' a lookup there replaces it, the numeric check then rejects it with an error box.
			Case Else

		End Select

	End Sub


	''-----------------------------------------------------------------------------------
	''　機能：　バーコード　レフト達
	''　戻値：　なし
	''　引数：　なし
	''　備考：　
	''-----------------------------------------------------------------------------------
	Private Sub txt_AllCode_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_AllCode.Validated
		' Start_TickCount times the whole handler, while Start_TickCount2 is reset between stages
		' so each stage's Debug output shows only its own time.
		Dim Start_TickCount As Integer
		Dim Start_TickCount2 As Integer
		Dim SBookNo As String
		Dim strMsg As String

		Start_TickCount = System.Environment.TickCount

		Start_TickCount2 = System.Environment.TickCount

		If Me.txt_AllCode.Text = "" Then
			Return
		End If
		Mssage.BackColor = System.Drawing.Color.LightYellow
		Mssage.Text = ""

		' When IsHalf fails, StrConv Narrow turns full-width characters such as full-width digits
		' into half-width ones, so the numeric and range checks below can work.
		If IsHalf((txt_AllCode.Text)) = False Then
			''半角チェック追加 2005/07/13

			txt_AllCode.Text = StrConv((txt_AllCode.Text), VbStrConv.Narrow)
		End If

		' With CD_FLG, only the first 10 characters are kept; for example, a 12-character scan
		' becomes its first 10.
		If CD_FLG = True Then
			txt_AllCode.Text = Mid((txt_AllCode.Text), 1, 10)
		End If

		If Len(txt_AllCode.Text) > 0 Then
			' With CD_FLG2, the last character is dropped, and the length is kept in the shared
			' Cute_Len field. If both flags are set, a 12-character scan is first cut to 10
			' characters and then to 9.
			If CD_FLG2 = True Then
				Cute_Len = Len(txt_AllCode.Text)

				txt_AllCode.Text = Mid((txt_AllCode.Text), 1, Cute_Len - 1)
			End If
		End If
		''　手動入力で規定の桁以上を切り捨てるように　2005/07/13
        SBookNo = ""
        ' SerchBookNo may translate the scanned text into a book number. A non-empty result
        ' replaces the text; otherwise the guest-number lookup is tried when m_bOthersGuestNo1 is
        ' set.
        If m_bOthersBookNo1 Then
            SBookNo = m_ClsSerchCute.SerchBookNo((txt_AllCode.Text))         ''無駄の２重チェック 2005/07/13
        End If
        If SBookNo <> "" Then
            txt_AllCode.Text = SBookNo
        Else
            If m_bOthersGuestNo1 Then
                SBookNo = m_ClsSerchCute.SerchGuestNo((txt_AllCode.Text))         ''無駄の２重チェック 2005/07/13
                If SBookNo <> "" Then
                    txt_AllCode.Text = SBookNo
                End If
            End If
        End If
        Dim sjisEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        If m_bOthersBookNo1 OrElse m_bOthersGuestNo1 Then
            ' Text longer than 19 Shift_JIS bytes is rebuilt from its first 20 bytes; for example,
            ' 22 ASCII characters become 20. The cursor is then put at the end.
            If sjisEnc.GetByteCount(txt_AllCode.Text) > 19 Then
                ' Shift JISに変換する
                txt_AllCode.Text = New String(sjisEnc.GetChars(sjisEnc.GetBytes(txt_AllCode.Text), 0, 20))
                txt_AllCode.SelectionStart = Len(txt_AllCode.Text)
            End If
        End If

        If Len(txt_AllCode.Text) > 0 Then
			' Any non-numeric value ends processing here. m_School_Mode 0 selects the error
			' wording written entirely in hiragana.
			If Not IsNumeric(txt_AllCode.Text) Then
				If m_School_Mode = 0 Then
					' 校種によって表示分けるかな　2005/11/4
					MessageBox.Show("にゅうりょくされたばんごうが、まちがっています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
				Else
					MessageBox.Show("入力した番号が、間違っています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If
				txt_AllCode.Focus()
				txt_AllCode.Text = ""
				Exit Sub
			End If
		End If

		' The combined box is processed further only while Group_Code is visible.
		If Me.Group_Code.Visible Then
			If Len(txt_AllCode.Text) > 0 Then

				' These range tests compare strings, so they match numeric order only when the
				' values have the same length.
				If (m_gBaseInfo.BookStartNo <= txt_AllCode.Text) And (txt_AllCode.Text <= m_gBaseInfo.BookEndNo) Then

					'' 根本的に動作を直す　2005/07/13

					Mssage.BackColor = System.Drawing.Color.LightYellow
					' The book number is also kept in m_strBeforeBookNo, because the reservation
					' display near the end needs it after the boxes are cleared.
					txt_BooksCode.Text = txt_AllCode.Text
					Me.m_strBeforeBookNo = txt_BooksCode.Text

					' Lending happens only in the m_LOCAL_MSG(10) mode and only when a user is
					' already loaded in txt_GuestCode; otherwise control falls through to the
					' return path below.
					If lbl_Proc.Text = m_LOCAL_MSG(10) Then
						If txt_GuestCode.Text <> "" Then
							' When GetBookInfo fails, the book is unknown, so the book and
							' sentence labels are cleared and processing stops.
							If GetBookInfo(txt_AllCode.Text) = False Then
								txt_AllCode.Focus()
								txt_AllCode.Text = ""
								txt_BooksCode.Text = ""
								lbl_BookName.Text = ""
								lbl_Seikyu.Text = ""


								lbl_Simei.Text = ""
								lbl1.Text = "さんが"
								lbl_siryoumei.Text = ""
								lbl_action.Text = ""
								txt_AllCode.Focus()
								Mssage.BackColor = System.Drawing.Color.LightYellow
								Exit Sub
							End If
							If lbl_Proc.Text = m_LOCAL_MSG(10) Then

								' When reservations exist and Yoyaku_z returns 1, YoyakuBook2
								' checks the book against the current user stored in Riyousya_Ck.
								' False means another user reserved first, so lending is blocked
								' and the box in use gets focus again.
								If YOYAKU_CNT <> 0 Then
									If Yoyaku_z() = 1 Then
										Riyousya_Ck = CInt(txt_GuestCode.Text)
                                        If YoyakuBook2(CDbl(txt_BooksCode.Text)) = False Then
                                            Mssage.Text = ""
                                            Mssage.Text = "先に予約している利用者がいるので、貸出できません。"
                                            Chenge_Color(2)
                                            Call FormInfoClear(True)

                                            If Me.Group_Code.Visible = True Then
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
										' 2006/8/18
										strMsg = m_LOCAL_MSG(18)
										' For any other Yoyaku_z result, message 18 is shown but
										' lending still goes ahead.
										Mssage.Text = strMsg
										Chenge_Color(3)

									End If
									If txt_GuestCode.Text = "" Then
										FormInfoClear(True)
									End If
								End If
							End If

							' User "0" means lending to a class: after DataSetKasidasi, the class
							' list and counts are rebuilt from the remembered department, year and
							' class.
							If txt_GuestCode.Text = "0" Then
								If txt_BooksCode.Text = "" Then Exit Sub
								DataSetKasidasi()

								Call CreateRental_Class(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)
								Call Class_Count(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)

							Else
								If txt_BooksCode.Text = "" Then Exit Sub
								'貸出処理
								If m_gBaseInfo.Mediumcheck = True Then
									' With Mediumcheck on, Return_bai is called with the guest
									' type before the loan is recorded.
									Call Return_bai(CInt(m_strGuestType))

								End If

								DataSetKasidasi()
								If txt_GuestCode.Text <> "" Then
									' After the loan, the user's personal history grid is rebuilt.
									CreateRentalHistory(txt_GuestCode.Text)
								End If
							End If

							txt_AllCode.Focus()
							txt_AllCode.Text = ""
							Debug.WriteLine("貸出：" & (System.Environment.TickCount - Start_TickCount).ToString & "ミリ秒")

							Exit Sub
						End If
					End If

					''　戻す必要がある時　ここで問題発生つける　2005/04/15


					If GetRiyouysa(CDbl(txt_AllCode.Text)) = False Then 	'戻す場合にもっていかれます　2004/12/13
						''利用者コード
						If Henkyaku_K(CDbl(txt_AllCode.Text)) = False Then '''　返却する処理　2004/12/13
							'クリア
							txt_AllCode.Text = ""
							' This branch runs when GetRiyouysa and Henkyaku_K both return False:
							' the whole form, including the rental grid, is reset.
							txt_GuestCode.Text = ""
							txt_Simei.Text = ""
							lbl_Gakka.Text = ""
							lbl_Gakunen.Text = ""
							lbl_Class.Text = ""
							lbl_BookName.Text = ""
							m_tblRental.Rows.Clear()  ' 一覧クリア
							dgHistory.Refresh()
							lbl_Simei.Text = ""
							lbl_siryoumei.Text = ""
							lbl_action.Text = ""

							txt_BooksCode.Text = ""
							lbl_BookName.Text = ""
							lbl_Seikyu.Text = ""
							Mssage.Text = ""
							' Which error message appears depends on the current mode label.
							If lbl_Proc.Text = m_LOCAL_MSG(10) Then
								Mssage.Text = m_LOCAL_MSG(14)
							Else
								Mssage.Text = m_LOCAL_MSG(21)
							End If
							Chenge_Color(2)
							' ←★★★★★★★　2005/09/29　フォーカス移動
							dgHistory.Focus()
							' ←■■■■■■■　2005/09/29　フォーカス移動
							txt_AllCode.Focus()

							Debug.WriteLine("返却：" & (System.Environment.TickCount - Start_TickCount).ToString & "ミリ秒")
							Exit Sub

						Else
							' When Henkyaku_K returns True, the book is returned through
							' Kanendo_Henkyaku with False.
							Call Kanendo_Henkyaku(CDbl(txt_AllCode.Text), False)
						End If
					Else
						' 利用者コード　返却中かを判定　2004/12/17
						If Henkyaku_K(CDbl(txt_AllCode.Text)) = False Then
							' 2004/12/21
							Call CreateMessage()
						Else
							' When a user was found and Henkyaku_K allows it, the return is made
							' first and the message is built after it.
							Call Kanendo_Henkyaku(CDbl(txt_AllCode.Text), False)
							Call CreateMessage()
						End If

					End If


					' The user and book details are reloaded after the return so the labels show
					' current data.
					If txt_GuestCode.Text <> "" Then
						GetStudentInfo(txt_GuestCode.Text)
					End If

					If txt_AllCode.Text <> "" Then
						GetBookInfo(txt_AllCode.Text)
					End If


					''　ここから　追加 2005/06/06
					If Not (RentalOK_CNT = 0 And YOYAKU_CNT = 0) Then
						' Message 32 is shown when the available count does not exceed the
						' reservations; for example, RentalOK_CNT 1 and YOYAKU_CNT 2 triggers it,
						' while both zero skips the check.
						If (RentalOK_CNT <= YOYAKU_CNT) Then
							' '' 追加 2005/10/27
							strMsg = m_LOCAL_MSG(32)
							Mssage.Text = strMsg
							Chenge_Color(3)
						End If
					End If
					If txt_AllCode.Text <> "" Then

						' The return record for this book is written here.
						DataSetHenkyaku(CDbl(txt_AllCode.Text))
					End If
					' When lbl_action shows message 12, the form switches to the m_LOCAL_MSG(11)
					' mode. In the separate-box layout, guest entry is then locked and focus moves
					' to the book box.
					If lbl_action.Text = m_LOCAL_MSG(12) Then
						Cls = 0
						lbl_Proc.Text = m_LOCAL_MSG(11)
						Color_Chenge()

						If Me.Group_Code.Visible Then
							txt_AllCode.Focus()
						Else
							txt_GuestCode.ReadOnly = True
							txt_GuestCode.Enabled = False
							txt_GuestCode.TabStop = False
							btn_Search.Enabled = False

							txt_BooksCode.Enabled = True
							txt_BooksCode.TabStop = True
							txt_BooksCode.Focus()
							txt_BooksCode.Focus()

							Me.Refresh()
						End If


						' The general library message is shown only when no other message was set.
						If Mssage.Text = "" Then
							Mssage.Text = T_LibraryMessage
							Chenge_Color(1)
						End If

					End If

					' The list is refreshed for the last user; a value of 0 rebuilds the class
					' view instead of a personal history.
					If Len(Me.m_strBeforeGuest) > 0 Then

						If Me.m_strBeforeGuest = 0 Then
							Call CreateRental_Class(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)
							Call Class_Count(m_strBeforeGakka, m_strBeforeGakunen, m_strBeforeClass)
						Else
							CreateRentalHistory(CDbl(m_strBeforeGuest))
						End If
					End If

					txt_AllCode.Text = ""


					' With ReserveIndication 1, both branches call YoyakuBook with the remembered
					' book number, so the ReadOnly state does not change the result.
					If m_gBaseInfo.ReserveIndication = 1 Then
						If txt_BooksCode.ReadOnly = True Then
							'' ここ追加ね　2005/09/24
							YoyakuBook(CDbl(Me.m_strBeforeBookNo))
						Else
							If txt_BooksCode.ReadOnly = False Then
								YoyakuBook(CDbl(Me.m_strBeforeBookNo))
							End If
						End If
					End If

					txt_AllCode.Text = ""
					txt_BooksCode.Text = ""
					lbl_BookName.Text = ""
					lbl_Seikyu.Text = ""

				ElseIf (m_gBaseInfo.StudentStartNo <= txt_AllCode.Text) And (txt_AllCode.Text <= m_gBaseInfo.StudentEndNo) Then
					' User-number branch: the sentence labels are reset before the user is
					' handled.
					lbl_Simei.Text = ""
					lbl1.Text = "さんが"
					lbl_siryoumei.Text = ""
					lbl_action.Text = ""

					''　利用者番号はデータグリッドに表示　2005/08/19
					If lbl_Proc.Text = m_LOCAL_MSG(11) Then
						Mssage.Text = ""
						Mssage.Text = m_LOCAL_MSG(21)
						Chenge_Color(2)
						txt_AllCode.Text = ""
						Exit Sub

					End If

					If lbl_Proc.Text = m_LOCAL_MSG(10) Then
						txt_GuestCode.Text = txt_AllCode.Text
						Me.m_strBeforeGuest = txt_GuestCode.Text
						Debug.WriteLine("予約検索：" & (System.Environment.TickCount - Start_TickCount2).ToString & "ミリ秒")
						Start_TickCount2 = System.Environment.TickCount

						txt_BooksCode.Text = ""
						lbl_BookName.Text = ""
						lbl_Seikyu.Text = ""
						lbl_Proc.Text = m_LOCAL_MSG(10)
						' When GetStudentInfo fails, the user is unknown, so all user fields,
						' counts and the rental grid are cleared and message 14 is shown.
						If GetStudentInfo(txt_AllCode.Text) = False Then
							'返却処理
							'  もう一度再表示
							m_tblRental.Clear()	' 2005/10/27

							txt_AllCode.Text = ""
							txt_GuestCode.Text = ""
							m_tblRental.Rows.Clear()
							dgHistory.DataSource = m_tblRental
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
							Mssage.Text = m_LOCAL_MSG(14)
							Chenge_Color(2)

							txt_AllCode.Focus()
							Exit Sub
						Else

							' 利用者コードで検索しても履歴は作れるようにする 2003/12/08

							CreateRentalHistory(CDbl(Me.m_strBeforeGuest))
							Debug.WriteLine("利用者-１：" & (System.Environment.TickCount - Start_TickCount2).ToString & "ミリ秒")
							Start_TickCount2 = System.Environment.TickCount

							' m_strBeforeGuest is emptied before the comparison, so the block
							' below runs whenever txt_GuestCode is non-empty. The value is
							' restored at the end of the branch.
							Me.m_strBeforeGuest = ""
							If Me.m_strBeforeGuest <> txt_GuestCode.Text Then
								Mssage.Text = T_LibraryMessage
								Chenge_Color(1)
								Debug.WriteLine("利用者：" & (System.Environment.TickCount - Start_TickCount2).ToString & "ミリ秒")
								Start_TickCount2 = System.Environment.TickCount
								U_LibraryMessage = ""

								' A user-specific message takes priority; T_LibraryMessage is used
								' only when GetUserMessage returns an empty string.
								U_LibraryMessage = GetUserMessage(txt_GuestCode.Text, Nothing)

								Mssage.Text = ""
								Mssage.Text = U_LibraryMessage

								If Mssage.Text = "" Then
									Mssage.Text = ""
									Mssage.Text = T_LibraryMessage
									Chenge_Color(1)
								Else

								End If
								Debug.WriteLine("利用者１：" & (System.Environment.TickCount - Start_TickCount2).ToString & "ミリ秒")
								S_baitai = ""
								''　ここ　追加明日チェックや　2005/10/19
								If Mssage.Text = m_LOCAL_MSG(28) OrElse Mssage.Text = m_LOCAL_MSG(29) + m_LOCAL_MSG(27) Then
									Mssage.Text = ""
								ElseIf Mssage.Text = m_LOCAL_MSG(28) + m_LOCAL_MSG(27) Then
									Mssage.Text = ""
								End If
								' When SerchRentalPeriod fails, the entry is cleared and focus
								' goes back to whichever input box is in use.
								If SerchRentalPeriod() = False Then
									txt_AllCode.Focus()
									If txt_AllCode.Visible = True Then
										txt_AllCode.Text = ""
										lbl_BookName.Text = ""
										lbl_Seikyu.Text = ""
										lbl_Simei.Text = ""
										lbl_siryoumei.Text = ""
										lbl_action.Text = ""
										txt_AllCode.Focus()
									Else
										txt_BooksCode.Focus()
										txt_GuestCode.Text = ""
										lbl_Simei.Text = ""
										lbl_siryoumei.Text = ""
										lbl_action.Text = ""
										txt_GuestCode.Focus()
									End If
									Exit Sub
								End If
								Debug.WriteLine("利用者２：" & (System.Environment.TickCount - Start_TickCount2).ToString & "ミリ秒")
								Start_TickCount2 = System.Environment.TickCount
								' Guest types 0, 1 and 2 are handled the same way: with
								' Mediumcheck off, a failed SerchKasidasiSassuu check stops
								' processing. Other types skip the check.
								Select Case Me.m_strGuestType
									Case 0, 1
										If m_gBaseInfo.Mediumcheck = True Then
										Else

											If m_gBaseInfo.Mediumcheck = False Then
												If SerchKasidasiSassuu("", Nothing) = False Then

													txt_AllCode.Text = ""
													lbl_Simei.Text = ""
													lbl_siryoumei.Text = ""
													lbl_action.Text = ""

													txt_AllCode.Focus()

													Exit Sub
												End If
											End If
										End If
										Mssage.BackColor = System.Drawing.Color.LightYellow
									Case 2


										If m_gBaseInfo.Mediumcheck = True Then

										Else

											If m_gBaseInfo.Mediumcheck = False Then

												If SerchKasidasiSassuu("", Nothing) = False Then

													txt_AllCode.Text = ""
													lbl_Simei.Text = ""
													lbl_siryoumei.Text = ""
													lbl_action.Text = ""

													txt_AllCode.Focus()

													Exit Sub
												End If
											End If
										End If
										Mssage.BackColor = System.Drawing.Color.LightYellow
								End Select

								Start_TickCount2 = System.Environment.TickCount
								' When the personal reservation count is neither "0" nor empty,
								' the first reservation is loaded, and CreateMessage runs only if
								' no message is showing yet.
								If txt_KojinYoyaku.Text <> "0" And txt_KojinYoyaku.Text <> "" Then '' 予約があれば

									GetFirstYoyakuData(txt_GuestCode.Text)

									If Mssage.Text = "" Then
										'帰る前のMessage
										Call CreateMessage()   '2004/12/15
									End If
								End If
								Debug.WriteLine("予約検索：" & (System.Environment.TickCount - Start_TickCount2).ToString & "ミリ秒")
								Start_TickCount2 = System.Environment.TickCount
							End If
							Debug.WriteLine("利用者３：" & (System.Environment.TickCount - Start_TickCount2).ToString & "ミリ秒")

							' The user is remembered here so later book scans can refresh this
							' user's history.
							If m_strBeforeGuest = "" Then
								m_strBeforeGuest = txt_GuestCode.Text
							End If
						End If
						txt_AllCode.Focus()
						txt_AllCode.Text = ""
					End If

				Else
					' A number in neither range is rejected with message 22, and the form is
					' cleared.
					Mssage.Text = ""
					Mssage.Text = m_LOCAL_MSG(22)
					Chenge_Color(2)
					txt_AllCode.Text = ""
					' もう一度再表示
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
					txt_AllCode.Focus()
				End If
			End If
		End If
		' Logs the total time spent in the handler.
		Debug.WriteLine("利用者：" & (System.Environment.TickCount - Start_TickCount).ToString & "ミリ秒")


	End Sub

#End Region

End Class

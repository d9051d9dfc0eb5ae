' Decides whether the user typed into txt_GuestCode may borrow one more item, by counting that
' user's current loans in the database and comparing the count with configured limits. One
' function first builds a count query, then runs it through the form's shared SQL command and Cn
' connection. It reads the count to return True (lend, possibly with a warning), False (refuse) or
' a result left unset. The limits used depend on m_strGuestType ("0"/"1" use the _Stu settings and
' m_isMedium2, "2" uses the _Sta settings and m_sMedium1) and on whether m_gBaseInfo.Mediumcheck
' turns on per-medium limits. Warnings and refusals also write Mssage, call Chenge_Color and move
' focus.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Partial Public Class frm_21_Rental
	Inherits System.Windows.Forms.Form

#Region " 資料現品区分別貸出冊数チェック関数 "

	''' <summary>
	''' Returns Object: True to allow, False to refuse or on error, and Nothing when an Exit
	''' Function is reached before any assignment (an unknown flag value, or a bName that matches no
	''' entry of m_strMedium). An empty bName checks the overall limit for items outside the
	''' configured media; a non-empty bName checks that medium's own limit. The query-building
	''' Select and the evaluation Select must stay aligned, since sMaxCount and the parameters set
	''' in the first are used by the second.
	''' </summary>
	Private Function SerchKasidasiSassuu(Optional ByVal bName As String = "", Optional ByVal opCnn As SqlConnection = Nothing) As Object
		Dim dr As SqlDataReader
		Dim sMaxCount As Short
		Dim strSQL As String
		Dim iCnt As Integer

		' Reset so a value left by an earlier call does not carry over; it is set to 1 only at the
		' medium-limit refusals after the count + 1 comparison.
		fMessage = 0
		' SQL is a command shared across the form, so parameters from the previous call must be
		' removed before this call adds @Medium..., @MediumName, @GuestType and @GuestCode.
		SQL.Parameters.Clear()

		' Guest types "0" and "1" share one limit table; any type other than these and "2" leaves
		' strSQL unset.
		Select Case m_strGuestType
			Case "0", "1"
				If m_gBaseInfo.Mediumcheck Then
					If bName <> "" Then
						' The loop runs 0 To m_iMediumCount inclusive, so m_strMedium, m_isMedium2
						' and m_sMedium1 need m_iMediumCount + 1 entries.
						For iCnt = 0 To m_iMediumCount
							If m_strMedium(iCnt) = bName Then
								' A per-medium limit of 0 means no limit for that medium: strSQL
								' is handed to GetRentalFlagCountBai and Exit Select skips the
								' hand-built query below.
								If m_isMedium2(iCnt) = 0 Then
									m_clsResql.GetRentalFlagCountBai(strSQL, m_strGuestType, txt_GuestCode.Text, bName)
									Exit Select
								End If
								' Kept for the evaluation phase, which compares this medium's loan
								' count against it.
								sMaxCount = CShort(m_isMedium2(iCnt))
							End If
						Next
					End If
					' With no medium name, the loop only matches a configured medium whose name is
					' itself empty; if such an entry has limit 0, strSQL goes to
					' GetRentalflagCount and the query below is skipped.
					If bName = "" Then
						For iCnt = 0 To m_iMediumCount
							If m_strMedium(iCnt) = bName Then
								If m_isMedium2(iCnt) = 0 Then
									bName = ""
									m_clsResql.GetRentalflagCount(strSQL, m_strGuestType, txt_GuestCode.Text)
									Exit Select
								End If
							End If
						Next
						' Counts items currently on loan (flag = 1) for this user type and number,
						' joined to the book table so the medium can be filtered.
						strSQL = "SELECT Count(Ｔ＿貸出.貸出中フラグ) AS 貸出中フラグのカウント "
						strSQL &= "FROM (Ｔ＿利用者 INNER JOIN Ｔ＿貸出 ON Ｔ＿利用者.利用者番号 = Ｔ＿貸出.生徒番号) INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号 "
						strSQL &= "WHERE (((Ｔ＿利用者.利用者区分)=@GuestType"
						strSQL &= ") AND ((Ｔ＿貸出.生徒番号)=@GuestCode"
						strSQL &= ") AND ((Ｔ＿貸出.貸出中フラグ)=1)) "
						' Excludes every configured medium, so the overall limit counts only items
						' outside the per-medium limits. Example: m_iMediumCount = 2 adds three
						' conditions, 媒体種別 <> @Medium0, @Medium1 and @Medium2. Concatenating ""
						' turns a Nothing entry into an empty string.
						For iCnt = 0 To m_iMediumCount
							strSQL = strSQL & "AND ((Ｔ＿図書.媒体種別)<>@Medium" & iCnt & ")"
							SQL.Parameters.AddWithValue("@Medium" & iCnt, m_strMedium(iCnt) & "")
						Next
					Else
						strSQL = "SELECT Count(Ｔ＿貸出.貸出中フラグ) AS 貸出中フラグのカウント "
						strSQL &= "FROM (Ｔ＿利用者 INNER JOIN Ｔ＿貸出 ON Ｔ＿利用者.利用者番号 = Ｔ＿貸出.生徒番号) INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号 "
						strSQL &= "WHERE (((Ｔ＿利用者.利用者区分)=@GuestType"
						strSQL &= ") AND ((Ｔ＿貸出.生徒番号)=@GuestCode"
						strSQL &= ") AND ((Ｔ＿貸出.貸出中フラグ)=1)) "
						' Counts only current loans of the requested medium, for comparison with
						' that medium's limit.
						strSQL = strSQL & "AND ((Ｔ＿図書.媒体種別)=@MediumName) "
						SQL.Parameters.AddWithValue("@MediumName", bName)
					End If
				ElseIf Not m_gBaseInfo.Mediumcheck Then
					' Without per-medium checking the book table is not joined: every current loan
					' of the user counts toward one limit.
					strSQL = "SELECT Count(Ｔ＿貸出.貸出中フラグ) AS 貸出中フラグのカウント "
					strSQL &= "FROM Ｔ＿利用者 INNER JOIN Ｔ＿貸出 ON Ｔ＿利用者.利用者番号 = Ｔ＿貸出.生徒番号 "
					strSQL &= "WHERE (((Ｔ＿利用者.利用者区分)=@GuestType"
					strSQL &= ") AND ((Ｔ＿貸出.生徒番号)=@GuestCode"
					strSQL &= ") AND ((Ｔ＿貸出.貸出中フラグ)=1)) "
				End If
			' Staff-type branch; it mirrors the one above but reads medium limits from m_sMedium1.
			Case "2"
				If m_gBaseInfo.Mediumcheck Then
					If bName <> "" Then
						For iCnt = 0 To m_iMediumCount
							If m_strMedium(iCnt) = bName Then
								If m_sMedium1(iCnt) = 0 Then
									m_clsResql.GetRentalFlagCountBai(strSQL, m_strGuestType, txt_GuestCode.Text, bName)
									Exit Select
								End If
								sMaxCount = CShort(m_sMedium1(iCnt))
							End If
						Next
					End If
					If bName = "" Then
						For iCnt = 0 To m_iMediumCount
							If m_strMedium(iCnt) = bName Then
								If m_sMedium1(iCnt) = 0 Then
									bName = ""
									m_clsResql.GetRentalflagCount(strSQL, m_strGuestType, txt_GuestCode.Text)
									Exit Select
								End If
							End If
						Next
						strSQL = "SELECT Count(Ｔ＿貸出.貸出中フラグ) AS 貸出中フラグのカウント "
						strSQL &= "FROM (Ｔ＿利用者 INNER JOIN Ｔ＿貸出 ON Ｔ＿利用者.利用者番号 = Ｔ＿貸出.生徒番号) INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号 "
						strSQL &= "WHERE (((Ｔ＿利用者.利用者区分)=@GuestType"
						strSQL &= ") AND ((Ｔ＿貸出.生徒番号)=@GuestCode"
						strSQL &= ") AND ((Ｔ＿貸出.貸出中フラグ)=1)) "
						For iCnt = 0 To m_iMediumCount
							strSQL = strSQL & "AND ((Ｔ＿図書.媒体種別)<>@Medium" & iCnt & ")"
							SQL.Parameters.AddWithValue("@Medium" & iCnt, m_strMedium(iCnt) & "")
						Next
					Else
						strSQL = "SELECT Count(Ｔ＿貸出.貸出中フラグ) AS 貸出中フラグのカウント "
						strSQL &= "FROM (Ｔ＿利用者 INNER JOIN Ｔ＿貸出 ON Ｔ＿利用者.利用者番号 = Ｔ＿貸出.生徒番号) INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号 "
						strSQL &= "WHERE (((Ｔ＿利用者.利用者区分)=@GuestType"
						strSQL &= ") AND ((Ｔ＿貸出.生徒番号)=@GuestCode"
						strSQL &= ") AND ((Ｔ＿貸出.貸出中フラグ)=1)) "
						strSQL = strSQL & "AND ((Ｔ＿図書.媒体種別)=@MediumName) "
						SQL.Parameters.AddWithValue("@MediumName", bName)
					End If
				ElseIf Not m_gBaseInfo.Mediumcheck Then
					strSQL = "SELECT Count(Ｔ＿貸出.貸出中フラグ) AS 貸出中フラグのカウント "
					strSQL &= "FROM Ｔ＿利用者 INNER JOIN Ｔ＿貸出 ON Ｔ＿利用者.利用者番号 = Ｔ＿貸出.生徒番号 "
					strSQL &= "WHERE (((Ｔ＿利用者.利用者区分)=@GuestType"
					strSQL &= ") AND ((Ｔ＿貸出.生徒番号)=@GuestCode"
					strSQL &= ") AND ((Ｔ＿貸出.貸出中フラグ)=1)) "
				End If
		End Select

		' Connection string and command text are assigned on each call because Cn and SQL are
		' form-level objects.
		Try
			Cn.ConnectionString = m_Connection
			SQL.Connection = Cn
			SQL.CommandText = strSQL
			' Added after the medium parameters; SqlClient binds parameters by name, so the order
			' does not matter.
			SQL.Parameters.AddWithValue("@GuestType", m_strGuestType & "")
			SQL.Parameters.AddWithValue("@GuestCode", txt_GuestCode.Text)
			Cn.Open()
			dr = SQL.ExecuteReader()
			' If the reader returns no row, the loan is refused.
			If Not dr.HasRows Then
				SerchKasidasiSassuu = False
				Exit Function
			End If
			dr.Read()

			' The count read here is the loans already held; the item being lent would be count +
			' 1, which is why messages show count + 1 followed by 冊目 ("n-th item").
			Select Case m_strGuestType
				Case "0", "1"
					If m_gBaseInfo.Mediumcheck Then
						If bName = "" Then
							' A general limit of 0 means unlimited, so the loan is allowed without
							' looking at the count.
							If m_gBaseInfo.gMaxRentalCount.MaxRental_Stu = 0 Then
								SerchKasidasiSassuu = True
								Exit Function
							End If
							' Late-bound comparison under Option Strict Off. Example: limit 5 and
							' count 5 reaches the flag switch; count 3 does not.
							If dr("貸出中フラグのカウント") >= m_gBaseInfo.gMaxRentalCount.MaxRental_Stu Then
								Select Case m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Stu
									' Flag 0: the limit is ignored and the loan proceeds silently.
									Case 0
										SerchKasidasiSassuu = True
										Exit Function
									' Flag 1: warn that the limit is exceeded (count 5 shows the
									' 6th item) but still return True, sending focus to the item
									' entry so lending can continue.
									Case 1
										Mssage.Text = ""
										Mssage.Text = "貸出冊数の制限をこえています。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
										Chenge_Color(3)
										If txt_AllCode.Visible Then
											txt_AllCode.Focus()
										Else
											txt_BooksCode.Focus()
										End If
										SerchKasidasiSassuu = True
										Exit Function
									' Flag 2: refuse, show the block message, and return focus to
									' the user code with its text selected so the next code can be
									' typed over it.
									Case 2
										Mssage.Text = ""
										Mssage.Text = "貸出冊数の制限をこえています。貸し出せません。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
										Chenge_Color(2)
										If txt_AllCode.Visible Then
											txt_AllCode.Focus()
										Else
											txt_GuestCode.Focus()
											txt_GuestCode.SelectAll()
										End If
										SerchKasidasiSassuu = False
										Exit Function
									' Any other flag value exits with the result still Nothing.
									Case Else
										Exit Function
								End Select
							End If
							' For whole counts, count + 1 > limit holds exactly when count >=
							' limit, and every outcome of that case exits above, so code reaching
							' here takes the Else branch.
							If dr("貸出中フラグのカウント") + 1 > m_gBaseInfo.gMaxRentalCount.MaxRental_Stu Then
								Select Case m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Stu
									Case 0
										SerchKasidasiSassuu = True
										Exit Function
									Case 1
										Mssage.Text = ""
										Mssage.Text = "貸出冊数の制限をこえています。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
										Chenge_Color(3)
										If txt_AllCode.Visible Then
											txt_AllCode.Focus()
										Else
											txt_BooksCode.Focus()
										End If
										SerchKasidasiSassuu = True
										Exit Function
									Case 2
										Mssage.Text = ""
										Mssage.Text = "貸出冊数の制限をこえています。貸し出せません。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
										Chenge_Color(2)
										If txt_AllCode.Visible Then
											txt_AllCode.Focus()
										Else
											txt_GuestCode.Focus()
											txt_GuestCode.SelectAll()
										End If
										SerchKasidasiSassuu = False
										Exit Function
								End Select
							Else
								' Under the limit (count 3, limit 5) the loan is allowed.
								SerchKasidasiSassuu = True
								Exit Function
							End If
						Else
							' Looks up the requested medium again to get its limit; sMaxCount, set
							' while building the query, holds that same value.
							For iCnt = 0 To m_iMediumCount
								If bName = m_strMedium(iCnt) Then
									' Limit 0 for this medium means unlimited; a medium that took
									' the GetRentalFlagCountBai path also ends here.
									If m_isMedium2(iCnt) = 0 Then
										SerchKasidasiSassuu = True
										Exit Function
									End If
									' The medium limit uses the same MaxRentalCountFlag_Stu
									' setting as the general limit to choose between ignore, warn
									' and refuse.
									If dr("貸出中フラグのカウント") >= sMaxCount Then
										Select Case m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Stu
											Case 0
												SerchKasidasiSassuu = True
												Exit Function
											Case 1
												Mssage.Text = ""
												' The message is prefixed with the medium name so
												' the operator sees which medium's limit was hit.
												Mssage.Text = bName & "貸出冊数の制限をこえています。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
												Chenge_Color(3)
												If txt_AllCode.Visible Then
													txt_AllCode.Focus()
												Else
													txt_BooksCode.Focus()
												End If
												SerchKasidasiSassuu = True
												Exit Function
											Case 2
												Mssage.Text = ""
												Mssage.Text = bName & "貸出冊数の制限をこえています。貸し出せません。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
												Chenge_Color(2)
												If txt_AllCode.Visible Then
													txt_AllCode.Focus()
												Else
													txt_GuestCode.Focus()
													txt_GuestCode.SelectAll()
												End If
												SerchKasidasiSassuu = False
												Exit Function
											Case Else
												Exit Function
										End Select
									End If
									If dr("貸出中フラグのカウント") + 1 > m_isMedium2(iCnt) Then
										Select Case m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Stu
											Case 0
												SerchKasidasiSassuu = True
												Exit Function
											Case 1
												Mssage.Text = ""
												Mssage.Text = m_strMedium(iCnt) & "が貸出数の制限をこえています。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
												Chenge_Color(3)
												If txt_AllCode.Visible Then
													txt_AllCode.Focus()
												Else
													txt_BooksCode.Focus()
												End If
												SerchKasidasiSassuu = True
												Exit Function
											Case 2
												Mssage.Text = ""
												Mssage.Text = m_strMedium(iCnt) & "が貸出冊数の制限をこえています。貸し出せません。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
												Chenge_Color(2)
												If txt_AllCode.Visible Then
													txt_AllCode.Focus()
												Else
													txt_GuestCode.Focus()
													txt_GuestCode.SelectAll()
												End If
												' Set only here and in the matching staff branch; it
												' was reset to 0 at the start of the call.
												fMessage = 1
												SerchKasidasiSassuu = False
												Exit Function
										End Select
									Else
										SerchKasidasiSassuu = True
										Exit Function
									End If
								End If
							Next
						End If
					ElseIf Not m_gBaseInfo.Mediumcheck Then
						' Same zero-means-unlimited check as the medium-aware branch, but applied
						' to all current loans of the user.
						If m_gBaseInfo.gMaxRentalCount.MaxRental_Stu = 0 Then
							SerchKasidasiSassuu = True
							Exit Function
						End If
						' Example: limit 10 and count 10 gives count + 1 = 11 > 10, so the flag
						' decides; count 9 gives 10, which is allowed.
						If dr("貸出中フラグのカウント") + 1 > m_gBaseInfo.gMaxRentalCount.MaxRental_Stu Then
							Select Case m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Stu
								Case 0
									SerchKasidasiSassuu = True
									Exit Function
								Case 1
									Mssage.Text = ""
									Mssage.Text = "貸出冊数の制限をこえています。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
									Chenge_Color(3)
									If txt_AllCode.Visible Then
										txt_AllCode.Focus()
									Else
										txt_BooksCode.Focus()
									End If
									SerchKasidasiSassuu = True
									Exit Function
								Case 2
									Mssage.Text = ""
									Mssage.Text = "貸出冊数の制限をこえています。貸し出せません。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
									Chenge_Color(2)
									If txt_AllCode.Visible Then
										txt_AllCode.Focus()
									Else
										txt_GuestCode.Focus()
										txt_GuestCode.SelectAll()
									End If
									SerchKasidasiSassuu = False
									Exit Function
							End Select
						Else
							SerchKasidasiSassuu = True
							Exit Function
						End If
					End If
				' Staff branch uses MaxRental_Sta and MaxRentalCountFlag_Sta with the same flag
				' meanings 0, 1 and 2.
				Case "2"
					If m_gBaseInfo.Mediumcheck Then
						If bName = "" Then
							If m_gBaseInfo.gMaxRentalCount.MaxRental_Sta = 0 Then
								SerchKasidasiSassuu = True
								Exit Function
							End If
							If dr("貸出中フラグのカウント") >= m_gBaseInfo.gMaxRentalCount.MaxRental_Sta Then
								Select Case m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Sta
									Case 0
										SerchKasidasiSassuu = True
										Exit Function
									Case 1
										Mssage.Text = ""
										Mssage.Text = "貸出冊数の制限をこえています。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
										Chenge_Color(3)
										If txt_AllCode.Visible Then
											txt_AllCode.Focus()
										Else
											txt_BooksCode.Focus()
										End If
										SerchKasidasiSassuu = True
										Exit Function
									Case 2
										Mssage.Text = ""
										Mssage.Text = "貸出冊数の制限をこえています。貸し出せません。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
										Chenge_Color(2)
										If txt_AllCode.Visible Then
											txt_AllCode.Focus()
										Else
											txt_GuestCode.Focus()
											txt_GuestCode.SelectAll()
										End If
										SerchKasidasiSassuu = False
										Exit Function
									Case Else
										Exit Function
								End Select
							End If
							If dr("貸出中フラグのカウント") + 1 > m_gBaseInfo.gMaxRentalCount.MaxRental_Sta Then
								Select Case m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Sta
									Case 0
										SerchKasidasiSassuu = True
										Exit Function
									Case 1
										Mssage.Text = ""
										Mssage.Text = "貸出冊数の制限をこえています。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
										Chenge_Color(3)
										If txt_AllCode.Visible Then
											txt_AllCode.Focus()
										Else
											txt_BooksCode.Focus()
										End If
										SerchKasidasiSassuu = True
										Exit Function
									Case 2
										Mssage.Text = ""
										' Unlike the student branches, this refusal message omits
										' the item number, and the user code is focused without
										' selecting its text.
										Mssage.Text = "貸出冊数の制限をこえています。貸し出せません。"
										Chenge_Color(2)
										If txt_AllCode.Visible Then
											txt_AllCode.Focus()
										Else
											txt_GuestCode.Focus()
										End If
										SerchKasidasiSassuu = False
										Exit Function
								End Select
							Else
								SerchKasidasiSassuu = True
								Exit Function
							End If
						Else
							' Per-medium staff evaluation, matching the student logic but with
							' m_sMedium1 limits.
							For iCnt = 0 To m_iMediumCount
								If bName = m_strMedium(iCnt) Then
									If m_sMedium1(iCnt) = 0 Then
										SerchKasidasiSassuu = True
										Exit Function
									End If
									' Staff medium limits are also governed by the general
									' MaxRentalCountFlag_Sta setting.
									If dr("貸出中フラグのカウント") >= sMaxCount Then
										Select Case m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Sta
											Case 0
												SerchKasidasiSassuu = True
												Exit Function
											Case 1
												Mssage.Text = ""
												Mssage.Text = bName & "貸出冊数の制限をこえています。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
												Chenge_Color(3)
												If txt_AllCode.Visible Then
													txt_AllCode.Focus()
												Else
													txt_BooksCode.Focus()
												End If
												SerchKasidasiSassuu = True
												Exit Function
											Case 2
												Mssage.Text = ""
												Mssage.Text = bName & "貸出冊数の制限をこえています。貸し出せません。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
												Chenge_Color(2)
												If txt_AllCode.Visible Then
													txt_AllCode.Focus()
												Else
													txt_GuestCode.Focus()
													txt_GuestCode.SelectAll()
												End If
												SerchKasidasiSassuu = False
												Exit Function
											Case Else
												Exit Function
										End Select
									End If
									If dr("貸出中フラグのカウント") + 1 > m_sMedium1(iCnt) Then
										Select Case m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Sta
											Case 0
												SerchKasidasiSassuu = True
												Exit Function
											Case 1
												Mssage.Text = ""
												Mssage.Text = m_strMedium(iCnt) & "が貸出数の制限をこえています。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
												Chenge_Color(3)
												If txt_AllCode.Visible Then
													txt_AllCode.Focus()
												Else
													txt_BooksCode.Focus()
												End If
												SerchKasidasiSassuu = True
												Exit Function
											Case 2
												Mssage.Text = ""
												Mssage.Text = m_strMedium(iCnt) & "が貸出冊数の制限をこえています。貸し出せません。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
												Chenge_Color(2)
												If txt_AllCode.Visible Then
													txt_AllCode.Focus()
												Else
													txt_GuestCode.Focus()
													txt_GuestCode.SelectAll()
												End If
												fMessage = 1
												SerchKasidasiSassuu = False
												Exit Function
										End Select
									Else
										SerchKasidasiSassuu = True
										Exit Function
									End If
								End If
							Next
						End If
					ElseIf Not m_gBaseInfo.Mediumcheck Then
						If m_gBaseInfo.gMaxRentalCount.MaxRental_Sta = 0 Then
							SerchKasidasiSassuu = True
							Exit Function
						End If
						If dr("貸出中フラグのカウント") + 1 > m_gBaseInfo.gMaxRentalCount.MaxRental_Sta Then
							Select Case m_gBaseInfo.gMaxRentalCountFlag.MaxRentalCountFlag_Sta
								Case 0
									SerchKasidasiSassuu = True
									Exit Function
								Case 1
									Mssage.Text = ""
									Mssage.Text = "貸出冊数の制限をこえています。" & (dr("貸出中フラグのカウント") + 1) & "冊目"
									Chenge_Color(3)
									If txt_AllCode.Visible Then
										txt_AllCode.Focus()
									Else
										txt_BooksCode.Focus()
									End If
									SerchKasidasiSassuu = True
									Exit Function
								Case 2
									Mssage.Text = ""
									' Same shorter refusal as above, without the item number or
									' text selection.
									Mssage.Text = "貸出冊数の制限をこえています。貸し出せません。"
									Chenge_Color(2)
									If txt_AllCode.Visible Then
										txt_AllCode.Focus()
									Else
										txt_GuestCode.Focus()
									End If
									SerchKasidasiSassuu = False
									Exit Function
							End Select
						Else
							SerchKasidasiSassuu = True
							Exit Function
						End If
					End If
			End Select
		Catch ex As Exception
			' Any error (connection, SQL, or converting the count) is shown to the operator with
			' the function name and treated as a refusal.
			MessageBox.Show(ex.ToString() & " :SerchKasidasiSassuu")
			SerchKasidasiSassuu = False
		Finally
			' dr stays Nothing if the failure happened before ExecuteReader, hence the check. Cn
			' is closed here on every exit path, including the early Exit Function returns inside
			' Try, so the next call's Cn.Open does not find it already open.
			If Not dr Is Nothing Then dr.Close()
			If Cn.State = ConnectionState.Open Then Cn.Close()
		End Try
	End Function

#End Region

End Class

' Runs the lending step of the rental form. DataSetKasidasi needs both the guest and book codes.
' It then runs a fixed chain of checks: Joseki, Fumei, SerachRental, SerachRental_K, the
' per-medium counts from SerchKasidasiSassuu, SerchRentalPeriod and Serach_Same. Any check can
' stop the lend, clear the inputs and move the focus back, before ClassRental_Insert or
' Rental_Insert runs. For SerachRental, SerachRental_K and Serach_Same, a True result means stop.
' The database helpers share the SQL command and the Cn connection, opening Cn when it is closed
' and closing it when done. Errors are appended to text files in the startup folder or shown in a
' message box.
Imports System.Data.SqlClient
Imports System.Threading
Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets 貸出中フラグ to 0 on every Ｔ＿貸出 row of this registration number. The log line holds the time,
    ''' the number and the exception text. The connection is closed on both paths.
    ''' </summary>
    Private Function GetRentalSerch(ByVal TourokuNo As Long) As Object
        Dim ds As New DataSet("貸出")
        Dim strSQL As String

        strSQL = "UPDATE Ｔ＿貸出  "
        strSQL = strSQL & "SET Ｔ＿貸出.貸出中フラグ = 0 "
        strSQL = strSQL & "WHERE Ｔ＿貸出.登録番号=" & TourokuNo

        Try
            SQL.CommandText = strSQL
            ' Only a closed connection gets the connection string and is attached to SQL; when Cn
            ' is already open, SQL keeps whatever connection it was given earlier.
            If Cn.State = ConnectionState.Closed Then
                Cn.ConnectionString = m_Connection
                SQL.Connection = Cn
                Cn.Open()
            End If
            SQL.ExecuteNonQuery()
        Catch ex As Exception
            Dim strERRMSG As String
            ' The two leading blank lines keep each entry apart in the appended file.
            strERRMSG = vbNewLine & vbNewLine & Now & ":" & TourokuNo.ToString & ":" & ex.ToString & " :GetRentalSerch"
            ' The log file sits beside the executable and is written in the system's default ANSI
            ' encoding.
            Dim writer As New System.IO.StreamWriter(Application.StartupPath & "\SPJr_GetRentalSerch_ERR.txt", True, System.Text.Encoding.Default) '追加書き込み
            writer.Write(strERRMSG)
            writer.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' Both closes check the state first, so this line does nothing when the Catch has already
        ' closed the connection.
        If Cn.State = ConnectionState.Open Then Cn.Close()
    End Function

#Region "自動貸出"
    ''' <summary>
    ''' 貸出中の参考資料の処理
    ''' 参考資料が貸出可かをチェック
    ''' </summary>
    ''' <remarks></remarks>
    Private Function DataSetKasidasi()
        Dim da As SqlDataAdapter
        ' The thread is created here but never started here; it is handed to the insert routine
        ' below.
        Dim myThread As New Threading.Thread(AddressOf delYoyaku)
        ' iTick times each check on its own, while iTickSt measures elapsed time from a start
        ' point that is reset before the period check. The TickCount differences are in
        ' milliseconds.
        Dim iTick As Integer
        Dim iTickSt As Integer
        '
        iTick = Environment.TickCount
        iTickSt = Environment.TickCount
        ' If either code box is empty, the function leaves through the outer Else branches without
        ' changing the form.
        If Len(txt_GuestCode.Text) > 0 Then
            If Len(txt_BooksCode.Text) > 0 Then
                Dim ds As New DataSet("貸出中")

                Dim dHenkyaku As String
                '予定返却日
                dHenkyaku = dtp_HenkouYotei.Text
                ' With no book name shown, the lend stops here before any database work.
                If lbl_BookName.Text = "" Then Exit Function
                ' The book number is recorded before the checks run, so it is kept even when a
                ' later check refuses the lend. It is taken from the combined code box when that
                ' box is visible.
                If txt_AllCode.Visible = True Then
                    m_strBeforeBookNo = txt_AllCode.Text
                Else
                    m_strBeforeBookNo = txt_BooksCode.Text
                End If


                ' The connection is opened for the first three checks and closed again once
                ' SerachRental returns. SerachRental2 may already have closed it in its Finally.
                If Cn.State = ConnectionState.Closed Then   'ADD 2007/03/08
                    Cn.ConnectionString = m_Connection
                    Cn.Open()
                End If
                ''BookCDが正当な申込しているかをチェック
                If Joseki(Nothing) Then Exit Function
                ' Debug.WriteLine runs only in debug builds. Example: TickCount 5000 here and 5120
                ' at the next output means Fumei took 120 ms.
                Debug.WriteLine("DataSetKasi 1：" & (Environment.TickCount - iTick).ToString & "ミリ秒")
                iTick = Environment.TickCount
                ''利用者が利用資格再チェック
                If Fumei(Nothing) = True Then Exit Function
                Debug.WriteLine("DataSetKasi 2：" & (Environment.TickCount - iTick).ToString & "ミリ秒")
                iTick = Environment.TickCount
                '貸出チェック
                '貸出中だったら自動返却する
                If SerachRental() = True Then Exit Function
                Debug.WriteLine("DataSetKasi 3：" & (Environment.TickCount - iTick).ToString & "ミリ秒")
                iTick = Environment.TickCount
                ' SerachRental_K passes its own connection string to m_clsResql, so the shared
                ' connection is not needed past this point.
                If Cn.State = ConnectionState.Open Then Cn.Close()  'ADD 2007/03/08
                ''貸出中の資料をチェック
                If SerachRental_K() = True Then Exit Function

                ' The comparison is on the text, so only the exact text "0" skips these checks.
                ' "00" still runs them, and because CDbl("00") is 0 it then takes the class path
                ' below, running the period and duplicate checks a second time.
                If txt_GuestCode.Text <> "0" Then
                    ' The "0"/"1" and "2" branches have the same body, so a change to one must be
                    ' copied to the other. Any other guest type skips the count checks but still
                    ' gets the message reset and the period check.
                    Select Case m_strGuestType
                        Case "0", "1"
                            ''''MOD 2007/03/22 Start
                            If m_gBaseInfo.Mediumcheck = True Then
                                ''''MOD 2007/03/22 End
                                For i As Integer = 0 To m_iMediumCount
                                    ' The loop bound is inclusive, so m_strMedium must hold
                                    ' m_iMediumCount + 1 entries. The count is checked once for
                                    ' each entry equal to S_baitai.
                                    If m_strMedium(i) = S_baitai Then
                                        ' When the count check fails, the lend is refused. The
                                        ' inputs are cleared and the focus goes back to where the
                                        ' next entry starts, which depends on whether Group_Code
                                        ' is shown.
                                        If SerchKasidasiSassuu(m_strMedium(i), Nothing) = False Then
                                            ''''Add 07/9/29 Start
                                            If Group_Code.Visible = False Then
                                                ' With Group_Code hidden, the guest and book boxes
                                                ' are separate, so both are cleared.
                                                txt_GuestCode.Text = ""
                                                txt_BooksCode.Text = ""
                                                lbl_Simei.Text = ""
                                                lbl_siryoumei.Text = ""
                                                lbl_action.Text = ""
                                                txt_GuestCode.Focus()
                                                Exit Function
                                            Else
                                                ''''Add 07/9/29 end
                                                txt_AllCode.Text = ""
                                                lbl_Simei.Text = ""
                                                lbl_siryoumei.Text = ""
                                                lbl_action.Text = ""
                                                txt_AllCode.Focus()
                                                Exit Function

                                            End If
                                        End If
                                    End If
                                Next
                                ' An empty S_baitai is checked with an empty medium, the same call
                                ' the mode without medium checks makes. If m_strMedium holds an
                                ' empty entry, the loop above has already made this call once.
                                If S_baitai = "" Then
                                    If SerchKasidasiSassuu("", Nothing) = False Then
                                        If Group_Code.Visible = False Then
                                            txt_GuestCode.Text = ""
                                            txt_BooksCode.Text = ""
                                            lbl_Simei.Text = ""
                                            lbl_siryoumei.Text = ""
                                            lbl_action.Text = ""
                                            txt_GuestCode.Focus()
                                            Exit Function
                                        Else
                                            txt_AllCode.Text = ""
                                            lbl_Simei.Text = ""
                                            lbl_siryoumei.Text = ""
                                            lbl_action.Text = ""
                                            txt_AllCode.Focus()
                                            Exit Function
                                        End If
                                    End If
                                End If
                                ''''MOD 2007/03/22 Start
                            ElseIf m_gBaseInfo.Mediumcheck = False Then
                                ''''MOD 2007/03/22 End
                                If SerchKasidasiSassuu("", Nothing) = False Then
                                    ''''Add 07/9/29 Start
                                    If Group_Code.Visible = False Then
                                        txt_GuestCode.Text = ""
                                        txt_BooksCode.Text = ""
                                        lbl_Simei.Text = ""
                                        lbl_siryoumei.Text = ""
                                        lbl_action.Text = ""
                                        txt_GuestCode.Focus()
                                        Exit Function
                                    Else
                                        ''''Add 07/9/29 End
                                        txt_AllCode.Text = ""
                                        lbl_Simei.Text = ""
                                        lbl_siryoumei.Text = ""
                                        lbl_action.Text = ""
                                        txt_AllCode.Focus()
                                        Exit Function
                                    End If
                                End If
                            End If
                            ' The message background is set only after every count check has
                            ' passed.
                            Mssage.BackColor = Color.LightYellow
                        Case "2"
                            If m_gBaseInfo.Mediumcheck = True Then
                                For i As Integer = 0 To m_iMediumCount
                                    If m_strMedium(i) = S_baitai Then
                                        If SerchKasidasiSassuu(m_strMedium(i), Nothing) = False Then
                                            ''''Add 07/9/29 Start
                                            If Group_Code.Visible = False Then
                                                txt_GuestCode.Text = ""
                                                txt_BooksCode.Text = ""
                                                lbl_Simei.Text = ""
                                                lbl_siryoumei.Text = ""
                                                lbl_action.Text = ""
                                                txt_GuestCode.Focus()
                                                Exit Function
                                            Else
                                                ''''Add 07/9/29 End
                                                txt_AllCode.Text = ""
                                                lbl_Simei.Text = ""
                                                lbl_siryoumei.Text = ""
                                                lbl_action.Text = ""
                                                txt_AllCode.Focus()
                                                Exit Function

                                            End If
                                        End If
                                    End If
                                Next
                                If S_baitai = "" Then
                                    If SerchKasidasiSassuu("", Nothing) = False Then
                                        If Group_Code.Visible = False Then
                                            txt_GuestCode.Text = ""
                                            txt_BooksCode.Text = ""
                                            lbl_Simei.Text = ""
                                            lbl_siryoumei.Text = ""
                                            lbl_action.Text = ""
                                            txt_GuestCode.Focus()
                                            Exit Function
                                        Else
                                            txt_AllCode.Text = ""
                                            lbl_Simei.Text = ""
                                            lbl_siryoumei.Text = ""
                                            lbl_action.Text = ""
                                            txt_AllCode.Focus()
                                            Exit Function
                                        End If
                                    End If
                                End If
                            ElseIf m_gBaseInfo.Mediumcheck = False Then
                                If SerchKasidasiSassuu("", Nothing) = False Then
                                    ''''Add 07/9/29 Start
                                    If Group_Code.Visible = False Then
                                        txt_GuestCode.Text = ""
                                        txt_BooksCode.Text = ""
                                        lbl_Simei.Text = ""
                                        lbl_siryoumei.Text = ""
                                        lbl_action.Text = ""
                                        txt_GuestCode.Focus()
                                        Exit Function
                                    Else
                                        ''''Add 07/9/29 End
                                        txt_AllCode.Text = ""
                                        lbl_Simei.Text = ""
                                        lbl_siryoumei.Text = ""
                                        lbl_action.Text = ""
                                        txt_AllCode.Focus()                  ''''Add 07/9/29 end
                                        Exit Function
                                    End If
                                End If
                            End If
                            Mssage.BackColor = Color.LightYellow
                    End Select

                    ' Taken together, the two tests clear the message only when it is message 28,
                    ' message 29 followed by 27, or message 28 followed by 27. Any other text
                    ' stays.
                    If Mssage.Text = m_LOCAL_MSG(28) Or Mssage.Text = m_LOCAL_MSG(29) & m_LOCAL_MSG(27) Then
                        Mssage.Text = ""
                    ElseIf Mssage.Text <> m_LOCAL_MSG(28) Then
                        If Mssage.Text = m_LOCAL_MSG(28) & m_LOCAL_MSG(27) Then
                            Mssage.Text = ""
                        End If
                    End If
                    ''''MOD 2017/03/21 Start
                    iTickSt = Environment.TickCount
                    ' If the period check fails, combined-code mode clears the combined box and
                    ' the book labels; otherwise the guest code is cleared and the focus ends on
                    ' the guest box.
                    If SerchRentalPeriod() = False Then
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
                        Exit Function
                    End If
                    ' The time shown covers only the period check, because iTickSt was reset just
                    ' before it.
                    Debug.WriteLine("SerchRentalPeriod ：" & (Environment.TickCount - iTickSt).ToString & "ミリ秒")
                    ''''MOD 2017/03/21 End
                    ''同一資料があるかをチェック
                    If Serach_Same() = True Then Exit Function
                    ' This figure is measured from the same start, so it includes the period
                    ' check. For example, 40 ms for the period check plus 15 ms for the duplicate
                    ' check prints 55.
                    Debug.WriteLine("SerchDoitu ：" & (Environment.TickCount - iTickSt).ToString & "ミリ秒")
                End If
                ' The guest code must be numeric here; text such as "A1" makes CDbl throw, and
                ' nothing in this method catches it.
                If CDbl(txt_GuestCode.Text) = 0 Then
                    ''''MOD 2017/03/23 Start
                    If SerchRentalPeriod() = False Then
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
                        Exit Function
                    End If
                    ''''MOD 2017/03/21 End
                    ''''ADD 2017/03/23 ST
                    If Serach_Same() = True Then Exit Function
                    ''''ADD 2017/03/23 ED
                    ClassRental_Insert(ds, da, myThread)

                    ' delYoyaku runs on the calling thread right after the insert, apart from the
                    ' thread object passed in.
                    delYoyaku()

                Else
                    Rental_Insert(ds, da, myThread)

                    ' The same follow-up call as in the class path, made once the ordinary insert
                    ' returns.
                    delYoyaku()
                End If
            Else
                Exit Function
            End If
        Else
            Exit Function
        End If
        ' After a lend, the focus goes to the combined box, or to the book box while a guest code
        ' remains so the next book for the same guest can be scanned.
        If Group_Code.Visible = True Then
            txt_AllCode.Focus()
        Else
            If txt_GuestCode.Text.Length > 0 Then
                txt_BooksCode.Focus()
            Else
                txt_GuestCode.Focus()
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns True when SerachDoitu reports a match, after showing message 25 and clearing the
    ''' book inputs; DataSetKasidasi then stops the lend.
    ''' </summary>
    Private Function Serach_Same() As Boolean
        If SerachDoitu() = True Then
            Mssage.Text = ""
            Mssage.Text = m_LOCAL_MSG(25)
            lbl_siryoumei.Text = ""
            Chenge_Color(2)
            txt_BooksCode.Text = ""
            lbl_BookName.Text = ""
            lbl_Seikyu.Text = ""
            If txt_AllCode.Visible = True Then
                txt_AllCode.Focus()
            Else
                ' A read-only guest box keeps its guest and only the book box is reset; otherwise
                ' the guest box is cleared for a fresh entry.
                If txt_GuestCode.ReadOnly = True Then
                    txt_BooksCode.Text = ""
                    txt_BooksCode.Focus()
                Else
                    txt_GuestCode.Text = ""
                    txt_GuestCode.Focus()
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Counts the Ｔ＿貸出 rows of one 生徒番号 whose 貸出年月日 lies in the current April-to-March year, and
    ''' writes the count to txt_KojinKasidasi.
    ''' </summary>
    Private Sub SumRental(ByVal IN_利用者番号 As String)

        Dim strSQL As String
        Dim strDateBefor As String
        Dim strDateAfter As String
        Dim strDate_Now As String
        Dim DR As SqlDataReader

        strSQL = "SELECT Count(Ｔ＿貸出.登録番号) AS 登録番号のカウント "
        strSQL = strSQL & "FROM(Ｔ＿貸出) "
        strSQL = strSQL & "WHERE Ｔ＿貸出.生徒番号=@SeitoNo"

        strDate_Now = ""

        '年度制開始
        '去年度と今年度の判別
        Select Case Month(Now)
            ' January to March belong to the year that began the previous April. In month 2 of
            ' year N, the range is N-1/04/01 to N/03/31; in month 5, it is N/04/01 to N+1/03/31.
            Case 1, 2, 3
                ' These values already carry single quotes, and the between clause wraps them
                ' again. "''N/04/01''" therefore becomes "'N/04/01'" after the Replace below.
                strDateBefor = "'" & Year(DateAdd(DateInterval.Year, -1, Now)) & "/04/01'"
                strDateAfter = "'" & Year(Now) & "/03/31'"
            Case Else
                strDateBefor = "'" & Year(Now) & "/04/01'"
                strDateAfter = "'" & Year(Now) + 1 & "/03/31'"
        End Select

        strDate_Now = " Ｔ＿貸出.貸出年月日 between '" & strDateBefor & "' and '" & strDateAfter & "' "

        '初期値がスペースで判断する場合は後のReplaceが無いと処理ができない
        If strDate_Now <> "" Then
            strDate_Now = Replace(strDate_Now, "''", "'")
        End If

        ' The date range is joined with AND to the student filter, in parentheses.
        strSQL = strSQL + " AND (" & strDate_Now & ") " & vbNewLine
        '年度制終わり

        Try
            ' The connection string is set and Open is called with no state check, so Cn must be
            ' closed on entry. Setting it or opening it while open throws, and the error is
            ' logged.
            Cn.ConnectionString = m_Connection
            SQL.Connection = Cn
            SQL.CommandText = strSQL
            SQL.Parameters.Clear()
            ' A non-numeric user number makes CDec throw inside the Try, so it is logged rather
            ' than raised.
            SQL.Parameters.AddWithValue("@SeitoNo", CDec(IN_利用者番号))
            Cn.Open()

            DR = SQL.ExecuteReader
            If DR.HasRows = False Then  'データがない場合
                Cn.Close()
                Exit Sub
            End If

            DR.Read()


            '登録番号のカウント
            txt_KojinKasidasi.Text = DR("登録番号のカウント")

        Catch ex As Exception
            Dim strERRMSG As String
            ' The entry is tagged SumKasidasi and goes to the general SPJr_ERR.txt log.
            strERRMSG = vbNewLine & vbNewLine & Now & ":" & ex.ToString & " :SumKasidasi"
            Dim writer As New System.IO.StreamWriter(Application.StartupPath & "\SPJr_ERR.txt", True, System.Text.Encoding.Default) '追加書き込み
            writer.Write(strERRMSG)
            writer.Close()
            ' DR is still Nothing when the failure comes before ExecuteReader, hence the check.
            If Not DR Is Nothing Then
                DR.Close()
            End If
            If Cn.State = ConnectionState.Open Then Cn.Close()
        Finally
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
            ' Clearing the parameters keeps @SeitoNo from reaching the next command that reuses
            ' SQL.
            SQL.Parameters.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' 登録番号に返却日がNOTNULLの同一レコードが存在するか？
    ''' </summary>
    ''' <returns>
    ''' True  :存在する
    ''' False :存在しない
    ''' </returns>
    ''' <remarks></remarks>
    Private Function SerachRental(Optional ByVal opCnn As SqlClient.SqlConnection = Nothing)
        ' When m_clsResql reports the book, SerachRental2 loads its borrower into txt_Seito_No. If
        ' SerachRental2 finds no rows, txt_Seito_No keeps its earlier text.
        If m_clsResql.SerachRental(txt_BooksCode.Text, m_Connection, Nothing) = True Then
            SerachRental2(txt_BooksCode.Text, m_Connection, opCnn)
            ' The comparison is on text, and txt_Seito_No is zero-padded to 10 digits. So guest
            ' "0000000123" matches, but "123" does not and falls to the branch below.
            If txt_Seito_No.Text = txt_GuestCode.Text Then
                txt_BooksCode.Text = ""
                lbl_BookName.Text = ""
                lbl_siryoumei.Text = ""
                lbl_Simei.Text = ""
                lbl_action.Text = ""
                Return True
            Else
                ''''Add Start 2007/9/29
                If m_gBaseInfo.AutoReturn = True Then
                    Mssage.Text = ""
                    Mssage.Text = m_LOCAL_MSG(23)
                    Chenge_Color(1)
                    m_clsResql.DataSetAutomaticReturn(txt_BooksCode.Text, m_Connection)      ''''Add 2008/02/06
                    btu_Torikesi.Enabled = True
                    m_strBeforeGuest = txt_GuestCode.Text
                    m_strBeforeSyoribi = Format(Now, "yyyy/MM/dd")
                    m_strBeforeBookNo = txt_BooksCode.Text
                    m_strBeforeSyori = lbl_Proc.Text
                    ' Both of today's counts are refreshed, one from this form and one from
                    ' m_clsResql; "#,##0" shows 1234 as "1,234".
                    txt_Return.Text = Format(Me.getRentalDataCount_Today(), "#,##0")
                    txt_Rental.Text = Format(m_clsResql.getRentalDataCount_Today(m_Connection, Nothing), "#,##0")
                    If txt_AllCode.Visible = True Then
                        txt_AllCode.Focus()
                    Else
                        If txt_GuestCode.ReadOnly = True Then
                            txt_BooksCode.Focus()
                        Else
                            txt_GuestCode.Focus()
                        End If
                    End If
                    Return False
                    ''''Add End 2007/9/29
                Else

                    ' With automatic return off, the lend is refused with message 24 and the book
                    ' inputs are cleared.
                    Mssage.Text = ""
                    Mssage.Text = m_LOCAL_MSG(24)
                    Chenge_Color(2)
                    txt_BooksCode.Text = ""
                    lbl_BookName.Text = ""
                    lbl_Seikyu.Text = ""
                    ' The guest is recorded even though the lend is refused.
                    m_strBeforeGuest = txt_GuestCode.Text
                    If txt_AllCode.Visible = True Then
                        txt_AllCode.Focus()
                    Else
                        If txt_GuestCode.ReadOnly = True Then
                            txt_BooksCode.Text = ""
                            txt_BooksCode.Focus()
                        Else
                            txt_GuestCode.Text = ""
                            txt_GuestCode.Focus()
                        End If
                    End If
                    Return True
                End If
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Writes into txt_Seito_No the 生徒番号 of the Ｔ＿貸出 rows for the book whose 貸出中フラグ is 0, the value
    ''' GetRentalSerch sets.
    ''' </summary>
    Public Function SerachRental2(ByVal BooksCode As String, ByVal sCnnString As String, Optional ByVal opCnn As SqlClient.SqlConnection = Nothing) As Object
        Dim strSQL As String
        Dim DR As SqlDataReader

        ' Only a single space returns early. An empty or non-numeric code makes CDec throw, and
        ' the Catch shows the error and returns False.
        If BooksCode = " " Then
            Return False
        End If

        strSQL = "SELECT Ｔ＿貸出.生徒番号, Ｔ＿貸出.貸出年月日, Ｔ＿貸出.返却年月日 "
        strSQL = strSQL & "FROM Ｔ＿貸出 "
        strSQL = strSQL & "WHERE Ｔ＿貸出.登録番号 ="
        strSQL = strSQL & "@BooksCode" & " "
        strSQL = strSQL & "And Ｔ＿貸出.貸出中フラグ = 0 "
        ' Grouping on all three selected columns merges identical rows.
        strSQL = strSQL & "GROUP BY Ｔ＿貸出.生徒番号, Ｔ＿貸出.貸出年月日, Ｔ＿貸出.返却年月日"

        Try
            SQL.CommandText = strSQL
            SQL.Parameters.Clear()
            SQL.Parameters.AddWithValue("@BooksCode", CDec(BooksCode))
            If Cn Is Nothing Then
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = sCnnString
                    SQL.Connection = Cn
                    Cn.Open()
                End If
            Else
                ' A closed connection is opened with the given string; an open one is reused as it
                ' is.
                If Cn.State = ConnectionState.Closed Then
                    Cn.ConnectionString = sCnnString
                    SQL.Connection = Cn
                    Cn.Open()
                Else
                    SQL.Connection = Cn
                End If
            End If

            DR = SQL.ExecuteReader
            If DR.HasRows = False Then  'データがない場合

                ' With no rows, the function returns Nothing; the Finally still closes the reader
                ' and the connection.
                Exit Function
            End If
            ' With several rows, the student number from the last row read wins; the number 123 is
            ' shown as "0000000123".
            While DR.Read = True
                txt_Seito_No.Text = Format(DR("生徒番号"), "0000000000")
            End While

        Catch ex As Exception
            If Not DR Is Nothing Then DR.Close()
            If Cn.State = ConnectionState.Open Then Cn.Close()
            ' The exception is shown to the user instead of being logged, and the message is
            ' tagged SerachRental.
            MessageBox.Show(ex.ToString & " :SerachRental")
            Return False
        Finally
            If Not DR Is Nothing Then DR.Close()
            ' Callers that opened Cn beforehand find it closed after this returns.
            If Cn.State = ConnectionState.Open Then Cn.Close()
            SQL.Parameters.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Asks m_clsResql about the book through m_Connection_Kanendo, then either returns it
    ''' automatically or refuses the lend. True means the lend stops.
    ''' </summary>
    Private Function SerachRental_K() As Object
        If m_clsResql.SerachRental_K(txt_BooksCode.Text, m_Connection_Kanendo) = True Then
            '''''Mod 2007/9/29 Start
            If m_gBaseInfo.AutoReturn = True Then
                Mssage.Text = ""
                Mssage.Text = m_LOCAL_MSG(23)
                Chenge_Color(1)
                ' The book code is converted with CDbl, so non-numeric text throws here; False
                ' lets the lend continue after the return.
                Kanendo_Henkyaku(CDbl(txt_BooksCode.Text), True)

                Return False
            Else
                ' Without automatic return, message 24 is shown and the book inputs are cleared;
                ' True makes DataSetKasidasi stop.
                Mssage.Text = ""
                Mssage.Text = m_LOCAL_MSG(24)
                Chenge_Color(2)
                txt_BooksCode.Text = ""
                lbl_BookName.Text = ""
                lbl_Seikyu.Text = ""

                If txt_AllCode.Visible = True Then
                    txt_AllCode.Focus()
                Else
                    If txt_GuestCode.ReadOnly = True Then
                        txt_BooksCode.Focus()
                    Else
                        txt_GuestCode.Focus()
                    End If
                End If
                Return True
                '''''Mod 2007/9/29 End
            End If
        Else
            Return False
        End If
    End Function
#End Region

End Class

' Handles clicks on the rental history grid and on the form's function buttons, and carries out
' the F1 to F5 key actions. A click in the grid's action column either extends a loan's due date
' or, when Flg_Cancel is 1, removes the loan through Hensyu_Kasidasi; afterwards the grid is
' rebuilt by CreateRentalHistory or CreateRental_Class and the today counters are refreshed. The
' key routines share form-level state (Cls, lbl_Proc.Text, m_strBeforeGuest, m_strBeforeSyori,
' Flg_YmdRep) that decides which input box is enabled and focused. The F1 to F4 routines close any
' open date picker before they change the form's mode.
Option Strict Off
Option Explicit On

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    '--------------------------------------------------------------------'
    '   変数定義                                                                          '
    '--------------------------------------------------------------------'

    '###################固定化############################'

    '★2007.04.20 Add
    '★2007.04.20 Add

    Private Sub dgHistory_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgHistory.Click

        ' Held as a Double, so under Option Strict Off the guest code text is converted implicitly
        ' when assigned; text that is not numeric raises a cast exception at that assignment.
        Dim strStudentCode As Double                '奉仕者コード
        Dim strDataffff As Double                   '資料コード
        Dim dteAgreedReturnDate As Date             '返却予定日 
        Dim dteAnyway As Date                       '予定日繰り返し_変更日保持
        Dim dteAnyway_Delay As Date                 '予定日繰り返し_変更後予定日取得
        Dim dteRentalDate As Date                   '貸出日
        Dim strAnyway As String                     'カレンダー表示用
        Dim strAnyway_Delay As String               'カレンダー表示用
        Dim dteAnyway_Delay_LIBMRY As Date          '図書館休館日完了日
        Dim strAction As String                     '処理名
        Dim lngGuestAuthority As Double             '権利数
        Dim i As Integer                            '行方向カウント
        Dim ColCount As Integer                     '列方向カウント

        '2007.04.24 クラス貸出をクリック
        If m_tblRental.Rows.Count > 0 Then

            ' Highlights the whole row under the current cell, so the row the later steps read
            ' through CurrentRowIndex is the one shown as selected.
            dgHistory.Select(dgHistory.CurrentCell.RowNumber)

            ' ColCount is the offset back from the last column that marks the extension column.
            ' For example, with 10 columns and Flg_Cancel 1, extension is column 7 and
            ' cancellation is column 8 (Count - 2). With Flg_Cancel 0, extension moves to column
            ' 8.
            ColCount = 3        '2007.06.09

            If Flg_Cancel = 0 Then
                ColCount = 2
            End If

            If m_tblRental.Rows.Count = 0 Then
                dgHistory.CaptionText = ""
                Exit Sub
            End If

            dgHistory.Select(dgHistory.CurrentCell.RowNumber)
            dgHistory.CaptionText = "※返却処理済貸出データは40件のみ表示されます。".ToString


            ' The extension logic runs only when the clicked cell is in the extension column;
            ' clicks in other columns skip straight to the cancel check and the grid reload.
            If dgHistory.CurrentCell.ColumnNumber = m_tblRental.Columns.Count - ColCount Then '3

                '2006.9.21 Begin
                '======================
                If m_gBaseInfo.RentalPeriodFlag = True Then
                    ' A "△" in column 4 extends from the stored due date in column 3. The new date
                    ' is the old date plus RentalPeriodElongation days, so day D with an
                    ' elongation of 7 becomes D+7. HenkyakubiEncyou then adjusts it, and the
                    ' result is written to column 3 and saved with Set_Extension.
                    If m_tblRental.Rows(dgHistory.CurrentRowIndex)(4) = "△" Then            '2007.06.09
                        Mssage.Text = ""
                        '2007.08.17
                        Mssage.Text = txt_Simei.Text + m_LOCAL_MSG(19)
                        '2007.08.17
                        Chenge_Color(1)

                        ' An empty guest box means the loan belongs to the guest of the previous
                        ' operation, so m_strBeforeGuest supplies the code.
                        If (txt_GuestCode.Text) <> "" Then  '2007.04.20
                            strStudentCode = txt_GuestCode.Text    '奉仕者コード  '2007.04.20
                        Else                                    '2007.04.20
                            strStudentCode = m_strBeforeGuest   '2007.04.20
                        End If                                  '2007.04.20


                        strDataffff = m_tblRental.Rows(dgHistory.CurrentRowIndex)(1)          '資料コード 2007.07.10
                        dteAgreedReturnDate = m_tblRental.Rows(dgHistory.CurrentRowIndex)(3)  '返却予定日 2007.07.10
                        ' The old due date is kept as text here; it is read nowhere else in this
                        ' method.
                        strAnyway = dteAgreedReturnDate

                        dteRentalDate = m_tblRental.Rows(dgHistory.CurrentRowIndex)(2)  '貸出日 2007.07.10


                        ' Format returns a "yyyy/MM/dd" string that is converted back to a Date,
                        ' so any time part of the due date is dropped before the date is passed
                        ' on.
                        dteAgreedReturnDate = Format(DateAdd(DateInterval.Day, m_gBaseInfo.RentalPeriodElongation, dteAgreedReturnDate), "yyyy/MM/dd")

                        dteAgreedReturnDate = HenkyakubiEncyou(dteAgreedReturnDate)

                        ' The grid row is updated in memory before the database write, so the
                        ' displayed date changes even if Set_Extension fails afterwards.
                        m_tblRental.Rows(dgHistory.CurrentRowIndex)(3) = CStr(dteAgreedReturnDate)

                        m_clsResql.Set_Extension(strStudentCode, strDataffff, dteRentalDate, dteAgreedReturnDate, m_Connection)

                    ElseIf m_tblRental.Rows(dgHistory.CurrentRowIndex)(4) = "×" Then       '2007.06.09
                        Mssage.Text = ""
                        '2007.08.17
                        Mssage.Text = txt_Simei.Text + m_LOCAL_MSG(19)
                        '2007.08.17

                        Chenge_Color(1)


                        If (txt_GuestCode.Text) <> "" Then      '2007.04.20
                            strStudentCode = txt_GuestCode.Text '奉仕者コードを格納      '2007.04.20
                        Else                                    '2007.04.20
                            strStudentCode = m_strBeforeGuest   '2007.04.20
                        End If                                  '2007.04.20

                        strDataffff = m_tblRental.Rows(dgHistory.CurrentRowIndex)(1)           '資料コード 2007.07.11
                        strAnyway_Delay = dteAgreedReturnDate '返却予定日 2007.07.10
                        dteRentalDate = m_tblRental.Rows(dgHistory.CurrentRowIndex)(2)        '貸出日 2007.07.11

                        '本日返却扱い
                        dteAgreedReturnDate = Format(DateValue(STR_DATES_RENTAL), "yyyy/MM/dd")
                        dteAgreedReturnDate = Format(DateAdd(DateInterval.Day, m_gBaseInfo.RentalPeriodElongation, dteAgreedReturnDate), "yyyy/MM/dd")

                        dteAgreedReturnDate = HenkyakubiEncyou(dteAgreedReturnDate)

                        m_tblRental.Rows(dgHistory.CurrentRowIndex)(3) = CStr(dteAgreedReturnDate)

                        m_clsResql.Set_Extension(strStudentCode, strDataffff, dteRentalDate, dteAgreedReturnDate, m_Connection)
                    Else
                        ' Rows with any other marker in column 4 get no extension; only the
                        ' message is cleared and its colour reset.
                        Mssage.Text = ""
                        Chenge_Color(1)
                    End If

                End If

            End If

            ' Cancellation needs Flg_Cancel 1, a click in the column at Count - 2 and a nonzero
            ' value in column 9. Otherwise nothing is removed.
            If Flg_Cancel = 1 Then
                If dgHistory.CurrentCell.ColumnNumber = Me.m_tblRental.Columns.Count - 2 Then
                    If m_tblRental.Rows(dgHistory.CurrentRowIndex)(9) <> 0 Then     '2007.06.09

                        '2006.9.21 End
                        '======================

                        '処理ボタンに退避
                        i = dgHistory.CurrentRowIndex
                        ' CDbl is explicit here; an empty m_strBeforeGuest or non-numeric text
                        ' throws before any deletion happens.
                        If (txt_GuestCode.Text) <> "" Then      '2007.04.20
                            strStudentCode = CDbl(txt_GuestCode.Text)    '奉仕者コード  '2007.04.20
                        Else                                    '2007.04.20
                            strStudentCode = CDbl(m_strBeforeGuest) '2007.04.20
                        End If

                        ' Item code, due date and rental date from the clicked row, plus its index
                        ' i, identify the loan that Hensyu_Kasidasi removes in mode 1.
                        strDataffff = m_tblRental.Rows(dgHistory.CurrentRowIndex)(1)           '資料コード 2007.07.10
                        dteAgreedReturnDate = m_tblRental.Rows(dgHistory.CurrentRowIndex)(3)  '返却予定日 2007.07.10
                        dteRentalDate = m_tblRental.Rows(dgHistory.CurrentRowIndex)(2)        '貸出日 2007.07.10

                        '貸出情報取消(削除)処理
                        Hensyu_Kasidasi(CShort(1), strStudentCode, strDataffff, dteAgreedReturnDate, dteRentalDate, i)

                    End If
                End If     '2007.06.09

            End If

            ' The grid is rebuilt after every click on a non-empty table. The source is picked
            ' from txt_Simei: the "*クラス貸出*" marker loads the class list and its count, and
            ' anything else loads one guest's history.
            If Me.Group_Code.Visible = True Then

                '追加分
                '２、３番目の場合

                If txt_GuestCode.Text.Trim.Length > 0 And txt_Simei.Text <> "*クラス貸出*" Then
                    '■奉仕者コードに値が入っていれば
                    Call CreateRentalHistory(CDbl(txt_GuestCode.Text))
                ElseIf txt_Simei.Text = "*クラス貸出*" Then
                    Call CreateRental_Class(lbl_Gakka.Text, lbl_Gakunen.Text, lbl_Class.Text)
                    Call Class_Count(lbl_Gakka.Text, lbl_Gakunen.Text, lbl_Class.Text)
                Else
                    ' strStudentCode is 0 here unless an extension or cancel branch above set it,
                    ' because the guest box is empty in this path.
                    Call CreateRentalHistory(strStudentCode)
                End If

                Me.txt_AllCode.Focus()
                If m_tblRental.Rows.Count > 0 Then
                    ' Moves the current cell back to column 0 of the same row after the reload, so
                    ' the action column is no longer the current cell.
                    Me.dgHistory.CurrentCell = New DataGridCell(dgHistory.CurrentCell.RowNumber, 0)
                End If

            ElseIf txt_Simei.Text = "*クラス貸出*" Then
                Call CreateRental_Class(lbl_Gakka.Text, lbl_Gakunen.Text, lbl_Class.Text)
                Call Class_Count(lbl_Gakka.Text, lbl_Gakunen.Text, lbl_Class.Text)
                Me.txt_BooksCode.Focus()
                If m_tblRental.Rows.Count > 0 Then
                    Me.dgHistory.CurrentCell = New DataGridCell(dgHistory.CurrentCell.RowNumber, 0)
                End If
            Else
                ' Keeps any code set by an earlier branch when the box is empty; otherwise the
                ' text replaces it by implicit conversion.
                If (txt_GuestCode.Text) <> "" Then
                    strStudentCode = txt_GuestCode.Text
                End If
                Call CreateRentalHistory(strStudentCode)
                Me.txt_GuestCode.Focus()
                If m_tblRental.Rows.Count > 0 Then
                    Me.dgHistory.CurrentCell = New DataGridCell(dgHistory.CurrentCell.RowNumber, 0)
                End If
            End If
        Else
            ' With no rows there is nothing to act on, so the click only moves focus to the input
            ' that fits the current mode.
            If Me.Group_Code.Visible = True Then
                Me.txt_AllCode.Focus()
            Else
                If txt_Simei.Text = "*クラス貸出*" Or txt_GuestCode.Text.Length > 0 Then      '2007.03.26
                    Me.txt_BooksCode.Focus()
                Else
                    Me.txt_GuestCode.Focus()
                End If
            End If
        End If
        ' Runs on every path through the method; the counts are shown with thousands separators,
        ' so 1234 appears as "1,234".
        Me.txt_Rental.Text = Format(m_clsResql.getRentalDataCount_Today(m_Connection, Nothing), "#,##0")
        Me.txt_Return.Text = Format(getReturnDataCount(Nothing), "#,##0")


    End Sub

    ''' <summary>
    ''' Routes every function button to its key routine by matching the control's Name. Only the
    ''' seven names listed have a Case; any other sender does nothing here.
    ''' </summary>
    Private Sub FunctionButtom_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
                          btu_Kasidasi.Click, btu_Henkyaku.Click, btu_Torikesi.Click, btu_Henkou.Click, btu_Class.Click, btu_Clear.Click, btu_Close.Click, _
                          btn_Rireki.Click, btu_Yoyaku.Click

        ' The sender is converted to Button implicitly, which relies on every handled control
        ' being a Button.
        Dim btn_Newbutton As Button = sender
        Select Case btn_Newbutton.Name
            Case "btu_Kasidasi"                         '貸出
                keyDownF1()
            Case "btu_Henkyaku"                         '返却
                keyDownF2()
            Case "btu_Torikesi"                         '取消
                keyDownF4()
            Case "btu_Henkou"                           '変更
                keyDownF5()
            Case "btu_Class"                            'クラス貸出
                keyDownF6()
            Case "btu_Clear"                            'クリア
                keyDownF7()
            Case "btu_Close"                            '閉じる
                keyDownF10()

        End Select


    End Sub

    '--------------------------------------------------------------------'
    '   関数名  ：F1                                                         　'
    '   機能　　：F1キー押下　【貸出】処理                          
    '　戻り値　：                                                    　'

    '--------------------------------------------------------------------'
    Private Sub keyDownF1()

        ' Focusing the picker first makes the Escape sent by SendKeys go to it, closing an open
        ' drop-down calendar before the picker is hidden.
        If Me.dtp_HenkouYotei.Visible = True Then
            Me.dtp_HenkouYotei.Focus()
            System.Windows.Forms.SendKeys.Send("{ESC}")
            Me.dtp_HenkouYotei.Visible = False
        End If

        If Me.dtp_Now.Visible = True Then
            Me.dtp_Now.Focus()
            System.Windows.Forms.SendKeys.Send("{ESC}")
            Me.dtp_Now.Visible = False
        End If

        ' Cls 0 and lbl_Proc.Text from m_LOCAL_MSG(10) put the form in loan mode; keyDownF3 and
        ' keyDownF4 later read lbl_Proc.Text to decide where focus goes.
        Cls = 0                                  '処理クラス
        Me.lbl_Proc.Text = m_LOCAL_MSG(10)                      '貸出

        Call Color_Chenge()               'タブインデックス取得               '2007.07.19
        ' FormInfoClear(True) runs before the labels below are blanked, so the extra labels it may
        ' leave set are emptied here as well.
        Call FormInfoClear(True)                '情報クリア 
        Me.lbl_BookName.Text = ""
        Me.lbl_Seikyu.Text = ""
        Me.lbl_Simei.Text = ""
        Me.lbl1.Text = "さんが"
        Me.lbl_siryoumei.Text = ""
        Me.lbl_action.Text = ""
        Me.Mssage.Text = ""

        If Me.Group_Code.Visible = True Then
            Me.txt_AllCode.Focus()
            Me.Mssage.BackColor = System.Drawing.Color.LightYellow
        Else
            ' A loan starts from the guest, so guest code entry and the search button are
            ' re-enabled; keyDownF2 disables them.
            Me.txt_GuestCode.ReadOnly = False
            Me.txt_GuestCode.Enabled = True
            Me.txt_GuestCode.TabStop = True
            Me.btn_Search.Enabled = True
            Me.txt_GuestCode.Focus()
            Me.Mssage.BackColor = System.Drawing.Color.LightYellow
        End If

        Me.Mssage.Text = T_LibraryMessage
        Chenge_Color(1)

        ' Final focus goes to txt_GuestCode in both branches, after the group branch has focused
        ' txt_AllCode.
        Me.txt_GuestCode.Focus()

    End Sub

    '--------------------------------------------------------------------'
    '   関数名  ：F2                                                         　'
    '   機能　　：Func2キー押下　【返却】処理                          
    '　戻り値　：                                                    　'

    '--------------------------------------------------------------------'
    Private Sub keyDownF2()

        If Me.dtp_HenkouYotei.Visible = True Then
            Me.dtp_HenkouYotei.Focus()
            System.Windows.Forms.SendKeys.Send("{ESC}")
            Me.dtp_HenkouYotei.Visible = False
        End If

        If Me.dtp_Now.Visible = True Then
            Me.dtp_Now.Focus()
            System.Windows.Forms.SendKeys.Send("{ESC}")
            Me.dtp_Now.Visible = False
        End If

        ' Cls 0 and m_LOCAL_MSG(11) put the form in return mode, which other routines read back
        ' from lbl_Proc.Text.
        Cls = 0                                  '処理クラス
        Me.lbl_Proc.Text = m_LOCAL_MSG(11)                       '返却

        Call Color_Chenge()                'タブインデックス取得               '2007.07.19
        Call FormInfoClear(True) '情報クリア                       '2007.07.19
        Me.lbl_BookName.Text = ""
        Me.lbl_Seikyu.Text = ""

        Me.lbl_Simei.Text = ""
        Me.lbl1.Text = "さんが"
        Me.lbl_siryoumei.Text = ""
        Me.lbl_action.Text = ""
        Me.Mssage.Text = ""

        If Me.Group_Code.Visible = True Then
            Me.txt_AllCode.Focus()
            Me.Mssage.BackColor = System.Drawing.Color.LightYellow
        Else
            ' A return starts from the item code alone, so guest entry and search are locked and
            ' only txt_BooksCode takes input.
            Me.txt_GuestCode.ReadOnly = True
            Me.txt_GuestCode.Enabled = False
            Me.txt_GuestCode.TabStop = False
            Me.btn_Search.Enabled = False
            Me.txt_BooksCode.Enabled = True
            Me.txt_BooksCode.TabStop = True
            Me.txt_BooksCode.Focus()
        End If

        Me.Mssage.Text = T_LibraryMessage
        Chenge_Color(1)

        Me.txt_BooksCode.Focus()

    End Sub

    '--------------------------------------------------------------------'
    '   関数名  ：F3                                                         　'
    '   機能　　：F3キー押下　【予約】                          
    '　戻り値　：                                                    　'

    '--------------------------------------------------------------------'
    Private Sub keyDownF3()

        Dim Etc_Yoyaku As frm_Etc_Yoyaku
        Dim strProc As String

        If Me.dtp_HenkouYotei.Visible = True Then
            Me.dtp_HenkouYotei.Focus()
            System.Windows.Forms.SendKeys.Send("{ESC}")
            Me.dtp_HenkouYotei.Visible = False
        End If

        If Me.dtp_Now.Visible = True Then
            Me.dtp_Now.Focus()
            System.Windows.Forms.SendKeys.Send("{ESC}")
            Me.dtp_Now.Visible = False
        End If

        ' Opens the dialog modally, so the checks below run only after it closes. OwnerFormName
        ' tells the dialog which form opened it.
        Etc_Yoyaku = New frm_Etc_Yoyaku
        Etc_Yoyaku.OwnerFormName = Me.Name
        Etc_Yoyaku.lbl_BookCode.Text = "資料番号"
        Etc_Yoyaku.ShowDialog()

        If Me.Group_Code.Visible = True Then
            Me.txt_AllCode.Focus()
        Else
            Me.txt_GuestCode.Focus()
        End If


        Me.Mssage.Text = T_LibraryMessage
        Chenge_Color(1)

        '2007.04.20 Add 1行
        If Me.Mssage.Text = m_LOCAL_MSG(28) OrElse Me.Mssage.Text = m_LOCAL_MSG(29) + m_LOCAL_MSG(27) OrElse Me.Mssage.Text = m_LOCAL_MSG(28) + m_LOCAL_MSG(27) Then

            Me.Mssage.Text = ""
        End If

        '予約図書OKか
        If SerchRentalPeriod() = False Then

            Call Color_Chenge()         '★2007.07.19
            '問題なし
            strProc = Me.lbl_Proc.Text

            ' lbl_Proc.Text is matched against the literal strings "貸出" and "返却"; any other label
            ' text skips the reset entirely.
            Select Case strProc     'Me.lbl_Proc.Text
                Case "貸出"
                    If Me.Group_Code.Visible = False Then
                        Me.txt_GuestCode.ReadOnly = False
                        Me.txt_GuestCode.Enabled = True
                        Me.txt_GuestCode.TabStop = True
                        Me.btn_Search.Enabled = True
                        Me.txt_GuestCode.Focus()
                    Else
                        Me.txt_AllCode.Focus()
                    End If

                    ' With Cls 1 the entered information is kept; only other modes clear the form
                    ' before a new loan.
                    If Cls <> 1 Then    '★クラス分け以外（シンプル画面でない）時
                        Call FormInfoClear(True) '情報クリア                    '★2007.07.19
                    End If
                    Me.Mssage.Text = T_LibraryMessage
                    Chenge_Color(1)
                Case "返却"
                    Call FormInfoClear(True) '情報クリア                       '2007.07.19
                    If Me.Group_Code.Visible = True Then
                        Me.txt_AllCode.Focus()
                    Else

                        '★2007.07.22 re
                        If Cls = 1 Then

                            ' With Cls 1 in return mode, guest entry is unlocked again so a guest
                            ' code can be typed, instead of going straight to the item code.
                            Me.txt_GuestCode.ReadOnly = False
                            Me.txt_GuestCode.Enabled = True
                            Me.txt_GuestCode.TabStop = True
                            Me.btn_Search.Enabled = True
                            Me.txt_GuestCode.Focus()
                        Else
                            Me.txt_BooksCode.Focus()
                        End If
                        '★2007.07.22 re

                    End If
                    Me.Mssage.Text = T_LibraryMessage
                    Chenge_Color(1)
            End Select

        Else
            '予約図書NG

            Call Color_Chenge()         '★2007.07.19
            Select Case Me.lbl_Proc.Text

                Case "貸出"
                    If Me.Group_Code.Visible = False Then
                        Me.txt_GuestCode.ReadOnly = False
                        Me.txt_GuestCode.Enabled = True
                        Me.txt_GuestCode.TabStop = True
                        Me.btn_Search.Enabled = True
                        Me.txt_GuestCode.Focus()
                    Else
                        Me.txt_AllCode.Focus()
                    End If

                    If Cls <> 1 Then    '★クラス分け以外（シンプル画面でない）時
                        Call FormInfoClear(True) '情報クリア                '2007.07.19
                    End If
                    Me.Mssage.Text = T_LibraryMessage
                    Chenge_Color(1)
                Case "返却"
                    Call FormInfoClear(True) '情報クリア                   '2007.07.19
                    If Me.Group_Code.Visible = True Then
                        Me.txt_AllCode.Focus()
                    Else
                        ' Return mode is restored to item-code-only entry, matching what keyDownF2
                        ' sets up.
                        Me.txt_GuestCode.ReadOnly = True
                        Me.txt_GuestCode.Enabled = False
                        Me.txt_GuestCode.TabStop = False
                        Me.btn_Search.Enabled = False
                        Me.txt_BooksCode.Focus()
                    End If
                    Me.Mssage.Text = T_LibraryMessage
                    Chenge_Color(1)
            End Select

            ' Sets the message again after either branch; the value is the same T_LibraryMessage.
            Me.Mssage.Text = T_LibraryMessage

        End If

    End Sub

    '--------------------------------------------------------------------'
    '   関数名  ：F4                                                         　'
    '   機能　　：Func4キー押下　【取消】
    '                                    　'

    '--------------------------------------------------------------------'
    Private Sub keyDownF4()
        Dim strMessage As String   '取消メッセージ用

        ' The whole routine is skipped while the cancel button is disabled, so the F4 key cannot
        ' cancel when the button could not.
        If Me.btu_Torikesi.Enabled = True Then
            If Me.dtp_HenkouYotei.Visible = True Then
                Me.dtp_HenkouYotei.Focus()
                System.Windows.Forms.SendKeys.Send("{ESC}")
                Me.dtp_HenkouYotei.Visible = False
            End If

            If Me.dtp_Now.Visible = True Then
                Me.dtp_Now.Focus()
                System.Windows.Forms.SendKeys.Send("{ESC}")
                Me.dtp_Now.Visible = False
            End If

            ' The cancellation runs only when TC is 0; otherwise the message is cleared and shown
            ' in colour 2.
            If TC = 0 Then
                Me.Mssage.Text = ""
                '★2008.01.15 正誤情報ここから★

                Select Case m_strBeforeSyori    '★2006.12.19 変更
                    Case "貸出"
                        '★2008.01.15 正誤情報ここから★
                        Me.Mssage.Text = m_strBeforeSimei + "さんの貸出を取り消しました。"

                    Case "本をかりる"
                        '★2008.01.15 正誤情報ここから★
                        Me.Mssage.Text = m_strBeforeSimei + "さんのかしだしをとりけしました。"

                    Case "返却"
                        '★2008.01.15 正誤情報ここから★
                        Me.Mssage.Text = m_strBeforeSimei + "さんの返却を取り消しました。"

                    Case "本をかえす"
                        '★2008.01.15 正誤情報ここから★
                        Me.Mssage.Text = m_strBeforeSimei + "さんのかえすをとりけしました。"

                End Select
                '★2008.01.15 正誤情報ここまで★
                '★2008.01.15 正誤情報ここまで★

                Me.lbl_Simei.Text = ""
                Me.lbl1.Text = "さんが"
                Me.lbl_siryoumei.Text = ""
                Me.lbl_action.Text = ""


                ' Delbefore runs before the grid is rebuilt, so the reloaded list reflects the
                ' cancelled operation.
                Call Delbefore()                                        '処理名更新

                ' A previous guest code of 0 means the last operation was a class loan, so the
                ' class list and count are reloaded instead of one guest's history. An empty or
                ' non-numeric m_strBeforeGuest makes CDbl throw.
                If CDbl(m_strBeforeGuest) = 0 Then    '★2007.04.20 条件修正
                    Call CreateRental_Class(lbl_Gakka.Text, lbl_Gakunen.Text, lbl_Class.Text)
                    Call Class_Count(lbl_Gakka.Text, lbl_Gakunen.Text, lbl_Class.Text)
                    Me.txt_BooksCode.Text = ""
                    Me.lbl_BookName.Text = ""
                    Me.lbl_Seikyu.Text = ""
                Else
                    Call CreateRentalHistory(CDbl(m_strBeforeGuest))        '処理一覧更新 '2007.04.20 直す
                    Me.txt_BooksCode.Text = ""
                    Me.lbl_BookName.Text = ""
                    Me.lbl_Seikyu.Text = ""
                End If

                ' Focus returns to the box that starts the current mode: txt_AllCode when it is
                ' shown, otherwise the guest box for loans or the item box for returns.
                Select Case Me.lbl_Proc.Text
                    Case m_LOCAL_MSG(10)                                 '貸出
                        If Me.txt_AllCode.Visible = True Then
                            Me.txt_AllCode.Focus()
                        Else
                            Me.txt_GuestCode.Focus()
                        End If
                    Case m_LOCAL_MSG(11)                                 '返却
                        If Me.txt_AllCode.Visible = True Then
                            Me.txt_AllCode.Focus()
                        Else
                            Me.txt_BooksCode.Focus()
                        End If
                End Select

                ' Counters are refreshed only after an actual cancellation, not when TC blocks it.
                Me.txt_Rental.Text = Format(m_clsResql.getRentalDataCount_Today(m_Connection, Nothing), "#,##0")
                Me.txt_Return.Text = Format(getReturnDataCount(Nothing), "#,##0")

            Else
                Me.Mssage.Text = ""
                Chenge_Color(2)
            End If

        Else

        End If

    End Sub

    '----------------------------------------------------------------------'
    ' ★F5：図書返却予定日を変更する
    '----------------------------------------------------------------------'
    Private Sub keyDownF5()

        ' Flg_YmdRep 1 is required; otherwise F5 does nothing.
        If Flg_YmdRep = 1 Then      '★押下可能な時

            ' Seeds the picker with the date shown in lbl_Yotei at midnight. CDate throws if the
            ' label does not hold a valid date.
            Me.dtp_HenkouYotei.Value = New Date(CInt(CDate(lbl_Yotei.Text).Year), _
                                                CInt(CDate(lbl_Yotei.Text).Month), _
                                                CInt(CDate(lbl_Yotei.Text).Day), 0, 0, 0, 0)

            Me.dtp_HenkouYotei.Visible = True
            Me.dtp_HenkouYotei.Focus()

            Me.dtp_HenkouYotei.Visible = True
            Me.dtp_HenkouYotei.Focus()

            ' Alt+Down opens the picker's drop-down calendar at once, so the new due date can be
            ' chosen without a mouse click.
            System.Windows.Forms.SendKeys.Send("%{DOWN}")


        End If

    End Sub
End Class

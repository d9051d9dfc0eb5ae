' Adjusts one of three search-condition rows whenever the user picks a different field in that
' row's item combo box, so the row shows an input control that suits the field. Each handler first
' clears the row's start text box. It then matches the chosen field name against fixed lists:
' numeric fields get a narrow text box, date fields get a date box, coded fields get a start combo
' filled by CreateComboItem, and reading, code and other text fields get a wide text box with a
' suitable IME mode. Row 1 works with txt_start1, txt_Date1, cob_start1, Panel1 and lbl_3. Row 2
' uses txt_start2, txt_Date3, cob_start2, Panel2 and lbl_4. Row 3 uses txt_start3, txt_Date5,
' cob_start3 and lbl_6. The three rows share lbl_start, so each handler reads the other two rows'
' item text before deciding whether that label stays visible.
Partial Public Class frm_14_Search
    Inherits System.Windows.Forms.Form

    '項目1が変更と一緒に起動する処理
    Private Sub cob_item1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cob_item1.SelectedIndexChanged
        ' Clearing first keeps a value typed for the previous field from being read as a condition
        ' on the newly chosen field; the date box and start combo are not cleared here.
        Me.txt_start1.Clear()       '開始条件をクリア

        ' Matching is on the exact displayed text, so a field name that is absent from every list
        ' falls through to Case Else and is treated as free text.
        Select Case cob_item1.Text

            '項目が空白の場合に使われない項目を非表示にする
            Case Is = ""
                ' A blank item hides every input in row 1. For example, if row 1 is cleared while
                ' row 2 still holds ISBN, the lbl_start expression evaluates to True and the label
                ' stays visible; it becomes False only when rows 2 and 3 are also blank.
                Me.txt_Date1.Visible = False
                Me.cob_start1.Visible = False
                Me.Panel1.Visible = False
                Me.cob_start1.Visible = False
                Me.lbl_3.Visible = False
                Me.txt_start1.Visible = False
                ' lbl_start is shared by all three rows, so blanking this row hides it only when
                ' the other rows are blank too.
                Me.lbl_start.Visible = (Me.cob_item2.Text <> "" OrElse Me.cob_item3.Text <> "")

                Me.txt_start1.ImeMode = Windows.Forms.ImeMode.Off
                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.Off

            Case "登録番号", "出版年", "頁数", "大きさ", "本体価格", "受入金額", "除籍番号", "未点検回数"

                ' Numeric fields use the narrower 144-wide text box with lbl_3 shown, and they
                ' switch the IME off so that digits are typed directly.
                Me.txt_Date1.Visible = False
                Me.txt_start1.Visible = True
                Me.lbl_3.Visible = True
                Me.Panel1.Visible = True
                Me.cob_start1.Visible = False
                Me.txt_start1.Width = 144

                Me.lbl_start.Visible = True

                Me.txt_start1.ImeMode = Windows.Forms.ImeMode.Off
                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.Off
                Exit Sub

            Case "受入日", "除籍日", "不明日"
                ' Date fields swap the text box for the date box. txt_start1 still gets width 144
                ' even though it is hidden a few lines later, so its width is ready when a numeric
                ' field is chosen.
                Me.txt_Date1.Visible = True
                Me.lbl_3.Visible = True
                Me.Panel1.Visible = True
                Me.cob_start1.Visible = False
                Me.txt_start1.Width = 144


                Me.lbl_start.Visible = True

                Me.txt_start1.Visible = False

                Me.txt_Date1.ImeMode = Windows.Forms.ImeMode.Off
                Exit Sub

            Case "媒体種別", "財源", "不明本", "除籍本", "持ち出し禁止", "バーコード印刷済フラグ", _
                 "背ラベル印刷済フラグ", "不明理由", "除籍理由"

                ' Coded fields show only the start combo at width 200 and hide both text inputs.
                Me.txt_Date1.Visible = False
                Me.txt_start1.Visible = False
                Me.Panel1.Visible = True
                Me.cob_start1.Visible = True
                Me.cob_start1.Width = 200

                Me.lbl_start.Visible = True

                ' The combo is shown before it is filled; the field name is passed so that
                ' CreateComboItem can load the choices for that field into cob_start1.
                CreateComboItem(Me.cob_item1.Text, Me.cob_start1)
                Exit Sub

            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ", "分類記号", _
                 "図書記号", "巻冊記号", "別置記号"

                ' Reading and code fields use the wide 234 text box without lbl_3, and half-width
                ' katakana IME, so that typed readings arrive as half-width kana.
                Me.txt_Date1.Visible = False
                Me.txt_start1.Width = 234

                Me.txt_start1.Visible = True
                Me.Panel1.Visible = True
                Me.lbl_3.Visible = False
                Me.cob_start1.Visible = False
                Me.cob_start1.Width = 200

                Me.lbl_start.Visible = True

                Me.txt_start1.ImeMode = Windows.Forms.ImeMode.KatakanaHalf
                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.KatakanaHalf

                Exit Sub

            Case "ISBN"

                ' ISBN has the same wide layout as the reading fields, but the IME is off because
                ' the value is typed as digits and symbols.
                Me.txt_Date1.Visible = False
                Me.txt_start1.Width = 234

                Me.txt_start1.Visible = True
                Me.Panel1.Visible = True

                Me.lbl_3.Visible = False
                Me.cob_start1.Visible = False
                Me.cob_start1.Width = 200

                Me.lbl_start.Visible = True

                Me.txt_start1.ImeMode = Windows.Forms.ImeMode.Off
                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.Off

            Case Else

                ' Every other field, such as title or author text, gets the wide text box with
                ' hiragana IME for Japanese input.
                Me.txt_Date1.Visible = False
                Me.txt_start1.Width = 234

                Me.txt_start1.Visible = True
                Me.Panel1.Visible = True
                Me.lbl_3.Visible = False
                Me.cob_start1.Visible = False
                Me.cob_start1.Width = 200

                Me.lbl_start.Visible = True

                Me.txt_start1.ImeMode = Windows.Forms.ImeMode.Hiragana
        End Select
    End Sub

    '項目2が変更と一緒に起動する処理
    Private Sub cob_item2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cob_item2.SelectedIndexChanged
        ' Row 2 follows the same field lists as row 1, but uses its own controls, so clearing
        ' applies only to txt_start2.
        Me.txt_start2.Clear()       '開始条件をクリア

        Select Case Me.cob_item2.Text

            '項目が空白の場合に使われない項目を非表示にする
            Case Is = ""
                ' Row 2 blank: its inputs and Panel2 are hidden, and lbl_start stays visible if
                ' row 1 or row 3 has a field chosen.
                Me.txt_Date3.Visible = False
                Me.cob_start2.Visible = False
                Me.Panel2.Visible = False
                Me.cob_start2.Visible = False
                Me.lbl_4.Visible = False
                Me.txt_start2.Visible = False
                ' Hides the shared lbl_start only when rows 1 and 3 are blank too.
                Me.lbl_start.Visible = (Me.cob_item1.Text <> "" OrElse Me.cob_item3.Text <> "")

            Case "登録番号", "出版年", "頁数", "大きさ", "本体価格", "受入金額", "除籍番号", "未点検回数"
                ' Numeric fields in row 2 use the 144-wide text box with lbl_4 shown and the IME
                ' off.
                Me.txt_Date3.Visible = False
                Me.txt_start2.Visible = True
                Me.lbl_4.Visible = True
                Me.Panel2.Visible = True
                Me.cob_start2.Visible = False
                Me.txt_start2.Width = 144

                Me.lbl_start.Visible = True

                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.Off
                Exit Sub

            Case "受入日", "除籍日", "不明日"
                ' Date fields in row 2 show txt_Date3 in place of the text box, and the IME is off
                ' on the date box.
                Me.txt_Date3.Visible = True
                Me.txt_start2.Visible = False
                Me.lbl_4.Visible = True
                Me.Panel2.Visible = True
                Me.cob_start2.Visible = False
                Me.txt_start2.Width = 144

                Me.lbl_start.Visible = True

                Me.txt_Date3.ImeMode = Windows.Forms.ImeMode.Off
                Exit Sub

            Case "媒体種別", "財源", "不明本", "除籍本", "持ち出し禁止", "バーコード印刷済フラグ", _
                "背ラベル印刷済フラグ", "不明理由", "除籍理由"
                ' Coded fields in row 2 show only cob_start2 at width 200.
                Me.txt_Date3.Visible = False
                Me.txt_start2.Visible = False
                Me.Panel2.Visible = True

                Me.cob_start2.Visible = True
                Me.cob_start2.Width = 200

                Me.lbl_start.Visible = True

                ' Fills cob_start2 with the choices for the field that was just picked in
                ' cob_item2.
                CreateComboItem(Me.cob_item2.Text, Me.cob_start2)
                Exit Sub

            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ", "分類記号", _
                 "図書記号", "巻冊記号", "別置記号"

                ' Reading and code fields in row 2 use the wide text box with half-width katakana
                ' IME and lbl_4 hidden.
                Me.txt_Date3.Visible = False
                Me.txt_start2.Width = 234

                Me.txt_start2.Visible = True
                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.KatakanaHalf
                Me.Panel2.Visible = True
                Me.lbl_4.Visible = False
                Me.cob_start2.Visible = False
                Me.cob_start2.Width = 200

                Me.lbl_start.Visible = True

                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.KatakanaHalf
                Exit Sub

            Case "ISBN"

                ' ISBN in row 2 uses the wide layout with the IME off.
                Me.txt_Date3.Visible = False
                Me.txt_start2.Width = 234

                Me.txt_start2.Visible = True
                Me.Panel2.Visible = True
                Me.lbl_4.Visible = False
                Me.cob_start2.Visible = False
                Me.cob_start2.Width = 200

                Me.lbl_start.Visible = True

                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.Off
                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.Off
            Case Else

                ' Any other field in row 2 gets the wide text box with hiragana IME.
                Me.txt_Date3.Visible = False
                Me.txt_start2.Width = 234

                Me.txt_start2.Visible = True

                Me.Panel2.Visible = True
                Me.lbl_4.Visible = False
                Me.cob_start2.Visible = False
                Me.cob_start2.Width = 200

                Me.lbl_start.Visible = True

                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.Hiragana
        End Select
    End Sub

    '項目3が変更と一緒に起動する処理
    Private Sub cob_item3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cob_item3.SelectedIndexChanged
        ' Row 3 has no panel, so each of its controls is shown or hidden one by one in every case
        ' below.
        Me.txt_start3.Clear()       '開始条件をクリア
        Select Case Me.cob_item3.Text

            '項目が空白の場合に使われない項目を非表示にする
            Case Is = ""
                ' Row 3 blank: its text box, date box, combo and lbl_6 are hidden; lbl_start
                ' depends on rows 1 and 2.
                Me.txt_Date5.Visible = False
                Me.txt_start3.Visible = False
                Me.cob_start3.Visible = False
                Me.lbl_6.Visible = False
                ' Hides the shared lbl_start only when rows 1 and 2 are blank too.
                Me.lbl_start.Visible = (Me.cob_item1.Text <> "" OrElse Me.cob_item2.Text <> "")

            Case "登録番号", "出版年", "頁数", "大きさ", "本体価格", "受入金額", "除籍番号", "未点検回数"

                ' Numeric fields in row 3 use the 144-wide text box with lbl_6 shown and the IME
                ' off.
                Me.txt_Date5.Visible = False

                Me.txt_start3.Visible = True
                Me.lbl_6.Visible = True
                Me.cob_start3.Visible = False
                Me.txt_start3.Width = 144

                Me.lbl_start.Visible = True

                Me.txt_start3.ImeMode = Windows.Forms.ImeMode.Off
                Exit Sub

            Case "受入日", "除籍日", "不明日"

                ' Date fields in row 3 show txt_Date5 and hide the text box.
                Me.txt_Date5.Visible = True
                Me.txt_start3.Visible = False
                Me.lbl_6.Visible = True
                Me.cob_start3.Visible = False
                Me.txt_start3.Width = 144

                Me.lbl_start.Visible = True

                Me.txt_Date5.ImeMode = Windows.Forms.ImeMode.Off
                Exit Sub

            Case "媒体種別", "財源", "不明本", "除籍本", "持ち出し禁止", "バーコード印刷済フラグ", _
                "背ラベル印刷済フラグ", "不明理由", "除籍理由"
                ' Coded fields in row 3 show only cob_start3 at width 200.
                Me.txt_Date5.Visible = False
                Me.txt_start3.Visible = False
                Me.cob_start3.Visible = True
                Me.cob_start3.Width = 200

                Me.lbl_start.Visible = True

                ' Loads the choices for the row 3 field into cob_start3 after the combo is made
                ' visible.
                CreateComboItem(Me.cob_item3.Text, Me.cob_start3)
                Exit Sub

            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ", "分類記号", _
                 "図書記号", "巻冊記号", "別置記号"

                ' Reading and code fields in row 3 get the wide text box with half-width katakana
                ' IME and lbl_6 hidden.
                Me.txt_Date5.Visible = False
                Me.txt_start3.Width = 234

                Me.txt_start3.Visible = True
                Me.txt_start3.ImeMode = Windows.Forms.ImeMode.KatakanaHalf

                Me.lbl_6.Visible = False
                Me.cob_start3.Visible = False
                Me.lbl_start.Visible = True
                Me.cob_start3.Width = 200

                Me.txt_start3.ImeMode = Windows.Forms.ImeMode.KatakanaHalf
                Exit Sub

            Case "ISBN"

                ' ISBN in row 3 uses the wide layout with the IME off.
                Me.txt_Date5.Visible = False
                Me.txt_start3.Width = 234
                Me.txt_start3.Visible = True

                Me.lbl_6.Visible = False
                Me.cob_start3.Visible = False
                Me.lbl_start.Visible = True
                Me.cob_start3.Width = 200

                Me.txt_start3.ImeMode = Windows.Forms.ImeMode.Off
                Exit Sub

            Case Else


                ' Any field in row 3 not matched above gets the wide text box with hiragana IME.
                Me.txt_Date5.Visible = False
                Me.txt_start3.Width = 234
                Me.txt_start3.Visible = True

                Me.lbl_6.Visible = False
                Me.cob_start3.Visible = False
                Me.lbl_start.Visible = True
                Me.cob_start3.Width = 200

                Me.txt_start3.ImeMode = Windows.Forms.ImeMode.Hiragana

        End Select
    End Sub

End Class

' Enforces per-field input rules on two search text boxes, picking each rule from the text shown
' in the paired combo box. txt_start2 is checked once it has passed validation on losing focus.
' There, full-width input is narrowed, and numeric or date fields that fail their format test get
' an error box and focus back. The text is then cut to a Shift_JIS byte limit. txt_start3 is
' checked on every keystroke instead: it refuses keys that do not fit the field and trims the text
' already typed. The handlers share no state beyond the controls, and combo text that matches no
' Case leaves the box untouched.
Partial Public Class frm_14_Search
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs after txt_start2 has passed validation on leaving focus, so it corrects text the user
    ''' has already finished typing. Each branch works in the same order: narrow full-width
    ''' characters, test the format, then truncate by Shift_JIS byte count. Because of that order,
    ''' the byte limit applies to the narrowed text. An error message does not end the method, so
    ''' the truncation still runs on text that failed the format test.
    ''' </summary>
    Private Sub txt_start2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_start2.Validated

        ' The rule is chosen by exact comparison with the item name shown in cob_item2. If a combo
        ' entry's wording changes without the matching Case label, that field gets no checks at
        ' all.
        Select Case cob_item2.Text
            Case "登録番号"

                ''2005-09-21 履歴202開始-----------------------------
                ''入力値チェック

                If IsHalf(txt_start2.Text) = False Then
                    ''全角→半角に変換
                    txt_start2.Text = StrConv(txt_start2.Text, VbStrConv.Narrow, 0)
                End If
                ''項目チェック
                If Len(txt_start2.Text) > 0 Then
                    ' Narrowing runs before this test, so full-width digits such as "１２３" are
                    ' tested, and counted below, as "123". An empty box skips the format test
                    ' entirely and is left as it is.
                    If IsNumeric(txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        ' Focus goes back to the box so the user can correct it. The text itself
                        ' is not cleared, and the byte truncation below still runs on it.
                        txt_start2.Focus()
                    End If
                End If

                '' 入力文字数チェック
                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                If SjisEnc.GetByteCount(txt_start2.Text) > 9 Then
                    ' GetBytes and then GetChars over the first 10 bytes rebuild the string from a
                    ' byte prefix, so the limit is counted in Shift_JIS bytes, not characters. For
                    ' example, the 11-digit "12345678901" becomes "1234567890". The test is > 9
                    ' while 10 bytes are kept, so text of exactly 10 bytes is rewritten unchanged.
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 10))
                    ' Assigning Text puts the caret back at the start, so this line moves it after
                    ' the last kept character.
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
                ''2005-09-21 履歴202終了-----------------------------

            Case "受入日", "除籍日", "不明日"

                ''2005-09-21 履歴202開始-----------------------------

                ''入力値チェック

                If IsHalf(txt_start2.Text) = False Then
                    ''全角→半角に変換
                    txt_start2.Text = StrConv(txt_start2.Text, VbStrConv.Narrow, 0)
                End If

                ''項目チェック
                If Len(txt_start2.Text) > 0 Then
                    ' IsDate parses with the current culture's rules, so the forms it accepts
                    ' depend on the machine's regional settings. An empty box again skips the
                    ' test.
                    If IsDate(txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        txt_start2.Focus()
                    End If
                End If

                '' 入力文字数チェック

                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                If SjisEnc.GetByteCount(txt_start2.Text) > 9 Then
                    ' Same 10-byte cut as the 登録番号 branch: a date written in a 10-character form
                    ' with separators stays whole, while anything longer loses its tail.
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 10))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
                ''2005-09-21 履歴202終了-----------------------------

            Case "書名", "副書名", "叢書名", "著者名"

                ''入力文字数チェック
                ''2005-09-21 履歴202開始-----------------------------

                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                If SjisEnc.GetByteCount(txt_start2.Text) > 254 Then
                    ' Text over 254 bytes keeps at most its first 255, without splitting a
                    ' full-width character.
                    Dim cut As String = txt_start2.Text
                    ' Example: 254 half-width characters followed by one full-width character make
                    ' 256 bytes. One pass drops the last character and leaves 254 bytes, one under
                    ' the bound, because a 2-byte character cannot be halved. The loop always
                    ' ends, because every pass shortens the string.
                    Do While SjisEnc.GetByteCount(cut) > 255
                        cut = cut.Substring(0, cut.Length - 1)
                    Loop
                    ' The trimming works on a local copy, and the TextBox gets a single assignment
                    ' rather than one change per removed character.
                    txt_start2.Text = cut
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

                ''2005-09-21 履歴202終了-----------------------------

            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ"

                ''入力文字数チェック

                txt_start2.ImeMode = ImeMode.KatakanaHalf

                ''2005-09-21 履歴202開始-----------------------------

                If IsHalf(txt_start2.Text) = False Then
                    ''全角→半角に変換
                    txt_start2.Text = StrConv(txt_start2.Text, VbStrConv.Katakana, 0)
                    ' Hiragana is turned into katakana first so that Narrow can then make it
                    ' half-width. For example, "ほん" becomes "ホン" and then "ﾎﾝ", which is 2
                    ' Shift_JIS bytes instead of 4.
                    txt_start2.Text = StrConv(txt_start2.Text, VbStrConv.Narrow, 0)
                End If

                ' The ImeMode set above only affects later typing in this box. Text already typed
                ' is normalised by the conversions, and the byte count is taken on their
                ' half-width result.
                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                If SjisEnc.GetByteCount(txt_start2.Text) > 254 Then
                    ' Keeps the first 255 Shift_JIS bytes. After the conversion above, half-width
                    ' kana count one byte each, so a 300-character reading is cut to its first 255
                    ' characters.
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 255))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
                ''2005-09-21 履歴202終了-----------------------------

            Case "出版年"

                ''入力値チェック
                ''項目チェック
                If Len(txt_start2.Text) > 0 Then
                    ' In this branch narrowing happens only for non-empty text, inside the length
                    ' check; elsewhere it runs first. An empty box goes straight to the byte test,
                    ' which it passes.
                    If IsHalf(txt_start2.Text) = False Then
                        ''全角→半角に変換
                        txt_start2.Text = StrConv(txt_start2.Text, VbStrConv.Narrow, 0)
                    End If

                    If IsNumeric(txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        txt_start2.Focus()
                    End If
                End If

                ''入力文字数チェック

                Dim SjisEnc As System.Text.Encoding
                ''入力された文字バイト数取得

                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                If SjisEnc.GetByteCount(txt_start2.Text) > 3 Then
                    ' Keeps 4 bytes once there are more than 3, so "12345" becomes "1234", and a
                    ' 4-digit value is rewritten as it is.
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 4))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            ' 頁数 is not narrowed, so the format test and the byte count see full-width digits as
            ' typed, each counting 2 bytes.
            Case "頁数"

                ''入力値チェック
                ''項目チェック
                If Len(txt_start2.Text) > 0 Then
                    If IsNumeric(txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        txt_start2.Focus()
                    End If
                End If

                '' 入力文字数チェック

                ''2005-09-21 履歴202開始-----------------------------

                Dim SjisEnc As System.Text.Encoding
                ''入力された文字バイト数取得
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                ' Keeps 50 bytes: that is 50 half-width characters or 25 full-width ones.
                If SjisEnc.GetByteCount(txt_start2.Text) > 49 Then
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 50))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
                ''2005-09-21 履歴202終了-----------------------------

            Case "大きさ"

                '' 入力文字数チェック

                ''2005-09-21 履歴202開始-----------------------------

                Dim SjisEnc As System.Text.Encoding
                ''入力された文字バイト数取得
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                ' 大きさ has no format test, so only the 50-byte limit applies, measured on the text
                ' exactly as typed because nothing is narrowed first.
                If SjisEnc.GetByteCount(txt_start2.Text) > 49 Then
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 50))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
                ''2005-09-21 履歴202終了-----------------------------

            Case "本体価格", "受入金額"

                ''2005-09-21 履歴202開始-----------------------------
                ''入力値チェック

                If IsHalf(txt_start2.Text) = False Then
                    ''全角→半角に変換
                    txt_start2.Text = StrConv(txt_start2.Text, VbStrConv.Narrow, 0)
                End If

                ''項目チェック
                If Len(txt_start2.Text) > 0 Then
                    ' Same order as 登録番号: narrowed first, then tested, so a full-width amount is
                    ' checked and counted as half-width digits.
                    If IsNumeric(txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        txt_start2.Focus()
                    End If
                End If

                '' 入力文字数チェック
                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                ''半角数字7桁以上なら強制的に7桁とする
                If SjisEnc.GetByteCount(txt_start2.Text) > 6 Then
                    ' Over 6 bytes keeps 7: "12345678" becomes "1234567", so at most 7 half-width
                    ' digits survive.
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 7))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
                ''2005-09-21 履歴202終了-----------------------------

            Case "ISBN"

                ''2005-09-21 履歴202開始-----------------------------
                '' 入力文字数チェック
                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                If SjisEnc.GetByteCount(txt_start2.Text) > 14 Then
                    ' ISBN text is neither narrowed nor format-tested. Once over 14 bytes it keeps
                    ' 15, so a 17-character value with hyphens becomes its first 15 characters.
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 15))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
                ''2005-09-21 履歴202終了-----------------------------

            Case "MARC_NO"

                ''2005-09-21 履歴202開始-----------------------------
                ''入力値チェック
                If IsHalf(txt_start2.Text) = False Then
                    ''全角→半角に変換
                    txt_start2.Text = StrConv(txt_start2.Text, VbStrConv.Narrow, 0)
                End If

                ''入力文字数チェック
                ''文字列がはみ出していたらその文字数にする(今は255文字制限)
                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                ''255文字以上なら強制的に255文字とする
                If SjisEnc.GetByteCount(txt_start2.Text) > 254 Then
                    ' MARC_NO is narrowed but has no format test, and is cut to 255 bytes once it
                    ' passes 254.
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 255))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
                ''2005-09-21 履歴202終了-----------------------------

            Case "内容", "件名"

                ''2005-09-21 履歴202開始-----------------------------

                '' 入力文字数チェック
                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                If SjisEnc.GetByteCount(txt_start2.Text) > 499 Then
                    ' This branch keeps as many bytes as the threshold, 499. So 500 bytes become
                    ' 499, and text of exactly 499 bytes is left alone.
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 499))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
                ''2005-09-21 履歴202終了-----------------------------

            Case "備考", "付記"

                '' 入力文字数チェック
                Dim SjisEnc As System.Text.Encoding

                ''シフトＪＩＳコード取得

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                ''入力された文字バイト数取得

                If SjisEnc.GetByteCount(txt_start2.Text) > 49 Then
                    ' Same 50-byte rule as 頁数 and 大きさ, with no narrowing or format test.
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 50))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            ' 除籍番号 follows the 登録番号 pattern: narrowed, tested with IsNumeric when non-empty, then
            ' cut to 8 bytes.
            Case "除籍番号"

                ''入力値チェック

                If IsHalf(txt_start2.Text) = False Then
                    ''全角→半角に変換
                    txt_start2.Text = StrConv(txt_start2.Text, VbStrConv.Narrow, 0)
                End If

                ''項目チェック
                If Len(txt_start2.Text) > 0 Then
                    If IsNumeric(txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        txt_start2.Focus()
                    End If
                End If

                '' 入力文字数チェック
                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                If SjisEnc.GetByteCount(txt_start2.Text) > 7 Then
                    ' Over 7 bytes keeps 8, so "123456789" becomes "12345678".
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 8))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            ' Free-text fields have no narrowing or format test; only the 255-byte cut applies,
            ' and full-width characters count 2 bytes toward it.
            Case "除籍理由", "不明理由", "任意項目", "キーワード"

                '' 入力文字数チェック
                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                If SjisEnc.GetByteCount(txt_start2.Text) > 254 Then
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 255))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            ' Handled like 本体価格: narrowed, tested with IsNumeric when non-empty, then capped at 7
            ' bytes.
            Case "未点検回数"

                ''入力値チェック
                ''項目チェック

                If IsHalf(txt_start2.Text) = False Then
                    ''全角→半角に変換
                    txt_start2.Text = StrConv(txt_start2.Text, VbStrConv.Narrow, 0)
                End If

                If Len(txt_start2.Text) > 0 Then
                    If IsNumeric(txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        txt_start2.Focus()
                    End If
                End If

                ''2005-08-23 開始 ------------------------------------------------------
                '' 入力文字数チェック
                Dim SjisEnc As System.Text.Encoding
                ''シフトＪＩＳコード取得
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ''入力された文字バイト数取得
                ''半角数字7桁以上なら強制的に7桁とする
                If SjisEnc.GetByteCount(txt_start2.Text) > 6 Then
                    ' "12345678" becomes "1234567".
                    txt_start2.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start2.Text), 0, 7))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
                ''2005-08-23 終了 ------------------------------------------------------

        End Select

    End Sub
    '2004.10.06　項目追加
    Private Sub txt_start3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_start3.KeyPress

        ' KeyPress runs before the typed character reaches txt_start3. Setting e.Handled to True
        ' discards that key, and Text here does not yet include it. Each byte check therefore
        ' measures the text before this key. A key that is not refused is then inserted at the
        ' caret, which every trim moves to the end, so it lands after the kept text.
        Select Case cob_item3.Text
            Case "登録番号"

                ''入力値チェック

                If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> vbBack) Then
                    ' Keys outside '0' to '9' are marked handled and never reach the box, apart
                    ' from Backspace. Keys such as Delete and the arrows do not raise KeyPress, so
                    ' they keep working.
                    e.Handled = True
                End If

                ''2005-09-21 開始 ------------------------------------------------------
                ''文字数調査

                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 9 Then
                    ' Only this branch also drops the key when the text is over the limit. Once
                    ' the text passes 9 bytes, it is cut to 10 and the new character, other than
                    ' Backspace, is refused.
                    If e.KeyChar <> vbBack Then e.Handled = True
                    ' With "12345678901" (11 bytes) in the box, the cut leaves "1234567890".
                    ' Backspace still passes and deletes at the caret, which is now at the end.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 10))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                ''2005-09-21 終了 ------------------------------------------------------

            Case "受入日", "除籍日", "不明日"

                ''入力値チェック
                If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> vbBack) And (e.KeyChar <> "/") Then
                    ' Date fields also allow '/', so separators can be typed; whether the text is
                    ' a valid date is not checked here.
                    e.Handled = True
                End If

                ''2005-09-21 開始 ------------------------------------------------------

                ''文字数調査
                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 9 Then
                    ' Keeps 9 bytes once over 9. Because the count excludes the pending key, a
                    ' 10-byte entry is cut back to 9 only when the next key arrives, and that key
                    ' is then appended unless refused.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 9))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                ''2005-09-21 終了 ------------------------------------------------------

            Case "書名", "副書名", "叢書名", "著者名"

                '日本語入力モードＯＮ

                txt_start3.ImeMode = ImeMode.Hiragana
                ''2005-09-21 開始 ------------------------------------------------------

                ''文字数調査
                ''254文字以上なら254文字までとする
                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                ' ImeMode is set on every key so that hiragana input is requested while this field
                ' is selected.
                If SjisEnc.GetByteCount(txt_start3.Text) > 254 Then
                    Dim cut As String = txt_start3.Text
                    ' Example: 253 half-width characters plus one full-width character make 255
                    ' bytes. One pass drops the full-width character and leaves 253, since keeping
                    ' it would exceed 254.
                    Do While SjisEnc.GetByteCount(cut) > 254
                        cut = cut.Substring(0, cut.Length - 1)
                    Loop
                    txt_start3.Text = cut
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ"

                '日本語入力モードＯＮ

                txt_start3.ImeMode = ImeMode.KatakanaHalf
                ''2005-09-21 開始 ------------------------------------------------------

                ''254文字以上なら254文字までとする
                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 254 Then
                    ' Keeps 254 bytes. Half-width kana count one byte each, so 254 of them remain.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 254))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                ''2005-09-21 終了 ------------------------------------------------------

            Case "出版年"

                ''入力値チェック
                If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> vbBack) Then
                    e.Handled = True
                End If

                ''2005-09-21 開始 ------------------------------------------------------
                ''文字数調査
                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 3 Then
                    ' 出版年 accepts digits only and keeps 3 bytes once over 3. With "1234" already
                    ' typed, the next key cuts it to "123" before that key is added.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 3))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                ''2005-09-21 終了 ------------------------------------------------------

            Case "頁数"
                ''入力値チェック
                If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> vbBack) Then
                    e.Handled = True
                End If

                ''文字数調査
                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 49 Then
                    ' Keeps 49 bytes once over 49, so 50 digits already typed are cut to 49 when
                    ' the next key arrives.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 49))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
            ' 大きさ has no key filter, so any character may be typed, and full-width characters
            ' count 2 bytes toward the 49-byte cap.
            Case "大きさ"

                ''2005-09-21 開始 ------------------------------------------------------
                ''文字数調査

                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 49 Then
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 49))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                ''2005-09-21 終了 ------------------------------------------------------

            Case "本体価格", "受入金額"

                ''入力値チェック
                If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> vbBack) Then
                    e.Handled = True
                End If

                ''2005-09-21 開始 ------------------------------------------------------
                ''文字数調査
                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")
                If SjisEnc.GetByteCount(txt_start3.Text) > 6 Then
                    ' Amounts keep 6 bytes once over 6: "1234567" becomes "123456" before the
                    ' pending digit is placed after it.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 6))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                ''2005-09-21 終了 ------------------------------------------------------

            Case "ISBN"

                ''2005-09-21 開始 ------------------------------------------------------
                ''文字数調査
                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 14 Then
                    ' ISBN keys are not filtered, so hyphens and letters may be typed; the text is
                    ' cut to 14 bytes once it exceeds 14.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 14))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                ''2005-09-21 終了 ------------------------------------------------------

            Case "MARC_NO"

                ''2005-09-21 開始 ------------------------------------------------------
                ''文字数調査
                ''254文字以上なら254文字までとする
                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 254 Then
                    ' MARC_NO has no key filter and no IME change here; it keeps 254 bytes.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 254))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

                ''2005-09-21 終了 ------------------------------------------------------

            Case "内容", "件名"

                '日本語入力モードＯＮ
                txt_start3.ImeMode = ImeMode.Hiragana
                ''2005-09-21 開始 ------------------------------------------------------

                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 499 Then
                    ' Keeps 499 bytes of 内容 or 件名. In this handler, every branch except 登録番号 keeps
                    ' exactly as many bytes as its threshold.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 499))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

                ''2005-09-21 終了 ------------------------------------------------------

            Case "備考", "付記"

                '日本語入力モードＯＮ
                txt_start3.ImeMode = ImeMode.Hiragana
                ''2005-09-21 開始 ------------------------------------------------------

                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 6 Then
                    ' With the IME in hiragana mode, typed text is mostly full-width, so these 6
                    ' bytes hold 3 such characters or 6 half-width ones.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 6))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

                ''2005-09-21 終了 ------------------------------------------------------
            Case "除籍番号"

                ''入力値チェック

                If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> vbBack) Then
                    e.Handled = True
                End If
                ''2005-09-21 開始 ------------------------------------------------------
                ''文字数調査

                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 7 Then
                    ' 除籍番号 accepts digits only and keeps 7 bytes once over 7, so "12345678"
                    ' becomes "1234567".
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 7))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                ''2005-09-21 終了 ------------------------------------------------------

            Case "除籍理由", "不明理由", "任意項目", "キーワード"

                ''2005-09-21 開始 ------------------------------------------------------

                '日本語入力モードＯＮ
                txt_start3.ImeMode = ImeMode.Hiragana
                ''254文字以上なら254文字までとする
                Dim SjisEnc As System.Text.Encoding

                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 254 Then
                    ' Free-text fields get hiragana input and a 254-byte cap, cut by bytes from
                    ' the start of the text.
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 254))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                ''2005-09-21 終了 ------------------------------------------------------

            Case "未点検回数"

                ''2005-09-21 開始 ------------------------------------------------------
                ''入力値チェック
                If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> vbBack) Then
                    e.Handled = True
                End If

                ''7桁以上なら6桁までとする
                Dim SjisEnc As System.Text.Encoding
                SjisEnc = System.Text.Encoding.GetEncoding("Shift_Jis")

                If SjisEnc.GetByteCount(txt_start3.Text) > 6 Then
                    ' 未点検回数 accepts digits only. Once over 6 bytes the text is cut to its first 6
                    ' digits, so "1234567" becomes "123456".
                    txt_start3.Text = New String(SjisEnc.GetChars(SjisEnc.GetBytes(txt_start3.Text), 0, 6))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                ''2005-09-21 終了 ------------------------------------------------------
        End Select

    End Sub

End Class

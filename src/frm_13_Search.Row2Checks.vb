' Screens what is typed into the second and third search-condition boxes, according to the field
' name shown in the matching combo box. The second box is checked once, after it validates.
' Numeric, date and code fields are narrowed to half-width, bad numbers or dates raise an
' input-error message and take focus back, and text over a per-field Shift_JIS byte limit is cut.
' The third box is checked on each key press: numeric and date fields discard other keys, text
' fields switch the IME, and over-long text is cut before the pending key lands. A field name
' matching no Case leaves the box untouched.
Partial Public Class frm_13_Search
    Inherits System.Windows.Forms.Form

#Region "コンボ項目２選択による画面制御"
    'コンボ項目２選択による画面制御
    Private Sub txt_start2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_start2.Validated
        ' The combo's displayed text picks the rule set. The Case labels must match its items
        ' character for character, because there is no Case Else and an unmatched name gets no
        ' checks at all.
        Select Case cob_item2.Text
            Case "登録番号"
                ' IsHalf only decides whether to convert. StrConv with vbNarrow turns full-width
                ' characters into half-width ones, so '１２３' becomes '123' before the numeric test.
                If IsHalf(Me.txt_start2.Text) = False Then
                    Me.txt_start2.Text = StrConv(Me.txt_start2.Text, vbNarrow) '半角に変換
                End If
                If Len(Me.txt_start2.Text) > 0 Then
                    ' A failure shows the message and returns focus, but it does not leave the
                    ' method, so the byte-length cut below still runs on the rejected text.
                    If IsNumeric(Me.txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        Me.txt_start2.Focus()
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    ' Length is counted in Shift_JIS bytes, not characters: a half-width character
                    ' counts one byte and a full-width one counts two.
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '10桁オーバー
                    If iLen > 9 Then
                        '10桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 10))
                        ' Example: twelve digits '123456789012' are 12 bytes, over 9, so decoding
                        ' the first 10 bytes gives '1234567890'. The caret then goes to the end of
                        ' the shortened text.
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' Date fields share the narrowing and the 10-byte cap of the registration number. Ten
            ' is the length of a four-digit year plus two-digit month and day with two slashes.
            Case "受入日", "除籍日", "不明日"
                If IsHalf(Me.txt_start2.Text) = False Then
                    Me.txt_start2.Text = StrConv(Me.txt_start2.Text, vbNarrow) '半角に変換
                End If
                If Len(Me.txt_start2.Text) > 0 Then
                    ' IsDate accepts any text VB can convert to a date, so what passes depends on
                    ' the machine's date settings.
                    If IsDate(Me.txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        Me.txt_start2.Focus()
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '10桁オーバー
                    If iLen > 9 Then
                        '10桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 10))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' Title and author fields are neither narrowed nor format-checked; only their byte
            ' length is limited.
            Case "書名", "副書名", "叢書名", "著者名"
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '255桁オーバー
                    If iLen > 254 Then
                        '254桁目より後を切り捨て
                        Dim sCut As String = Me.txt_start2.Text
                        ' Dropping one whole character per pass, instead of slicing the byte
                        ' array, never splits a two-byte character. The loop stops as soon as the
                        ' byte count tested here is met.
                        Do While .GetByteCount(sCut) > 255
                            sCut = sCut.Substring(0, sCut.Length - 1)
                        Loop
                        Me.txt_start2.Text = sCut
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' Reading fields switch the IME to half-width katakana for further typing, and they
            ' also convert what is already in the box.
            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ"
                'IMEモードを半角カタカナに 2002.7.11
                Me.txt_start2.ImeMode = Windows.Forms.ImeMode.KatakanaHalf '半角カタカナ
                If IsHalf(Me.txt_start2.Text) = False Then
                    '全角文字と判断できる場合
                    Me.txt_start2.Text = StrConv(Me.txt_start2.Text, vbKatakana)
                    Me.txt_start2.Text = StrConv(Me.txt_start2.Text, vbNarrow) '半角に変換
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    ' Once narrowed, each character is one byte. A voiced kana such as 'ガ' narrows
                    ' to two characters, 'ｶﾞ', so it counts two.
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '255桁オーバー
                    If iLen > 254 Then
                        '254桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 255))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            Case "出版年"
                ' For the publication year, both the narrowing and the numeric test run only on
                ' non-empty text.
                If Len(Me.txt_start2.Text) > 0 Then
                    If IsHalf(Me.txt_start2.Text) = False Then
                        Me.txt_start2.Text = StrConv(Me.txt_start2.Text, vbNarrow) '半角に変換
                    End If
                    If IsNumeric(Me.txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        Me.txt_start2.Focus()
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '4桁オーバー
                    If iLen > 3 Then
                        '4桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 4))
                        ' Example: '12345' is 5 bytes, over 3, so the first 4 bytes, '1234', are
                        ' kept.
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' Unlike the other numeric fields, page count runs no narrowing step before IsNumeric.
            Case "頁数"
                If Len(Me.txt_start2.Text) > 0 Then
                    If IsNumeric(Me.txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        Me.txt_start2.Focus()
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '50桁オーバー
                    If iLen > 49 Then
                        '50桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 50))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' Size is free text limited to 50 bytes, which is 25 full-width characters.
            Case "大きさ"
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '50桁オーバー
                    If iLen > 49 Then
                        '50桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 50))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' Prices are narrowed, checked numeric and capped at 7 bytes, so '12345678' is cut to
            ' '1234567'.
            Case "本体価格", "受入金額"
                If IsHalf(Me.txt_start2.Text) = False Then
                    Me.txt_start2.Text = StrConv(Me.txt_start2.Text, vbNarrow) '半角に変換
                End If
                If Len(Me.txt_start2.Text) > 0 Then
                    If IsNumeric(Me.txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        Me.txt_start2.Focus()
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '7桁オーバー
                    If iLen > 6 Then
                        '7桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 7))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' ISBN is only length-limited: hyphens are kept and full-width characters are not
            ' converted, each counting two of the 15 bytes.
            Case "ISBN"
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '15桁オーバー
                    If iLen > 14 Then
                        '15桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 15))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' MARC_NO is narrowed but has no numeric test, so letters stay allowed.
            Case "MARC_NO"
                If IsHalf(Me.txt_start2.Text) = False Then
                    Me.txt_start2.Text = StrConv(Me.txt_start2.Text, vbNarrow) '半角に変換
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '255桁オーバー
                    If iLen > 254 Then
                        '254桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 255))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            Case "内容", "件名"
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    ' Content and subject allow the longest text. Over 499 bytes, only the first
                    ' 499 bytes are kept.
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '499桁オーバー
                    If iLen > 499 Then
                        '500桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 499))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' Remarks and notes are cut to their first 50 bytes, with no conversion.
            Case "備考", "付記"
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '49桁オーバー
                    If iLen > 49 Then
                        '50桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 50))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' The deregistration number follows the registration-number steps, with an 8-byte cap.
            Case "除籍番号"
                If IsHalf(Me.txt_start2.Text) = False Then
                    Me.txt_start2.Text = StrConv(Me.txt_start2.Text, vbNarrow) '半角に変換
                End If
                If Len(Me.txt_start2.Text) > 0 Then
                    If IsNumeric(Me.txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        Me.txt_start2.Focus()
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '8桁オーバー
                    If iLen > 7 Then
                        '8桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 8))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' Reasons, the free item and the keyword are only limited to 255 bytes.
            Case "除籍理由", "不明理由", "任意項目", "キーワード"
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '255桁オーバー
                    If iLen > 254 Then
                        '254桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 255))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
            ' The unchecked count uses the price rules: narrowed, numeric-checked and capped at 7
            ' bytes.
            Case "未点検回数"
                If IsHalf(Me.txt_start2.Text) = False Then
                    Me.txt_start2.Text = StrConv(Me.txt_start2.Text, vbNarrow) '半角に変換
                End If
                If Len(Me.txt_start2.Text) > 0 Then
                    If IsNumeric(Me.txt_start2.Text) = False Then
                        MsgBox("入力形式が違います", , "入力エラー")
                        Me.txt_start2.Focus()
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start2.Text)
                    '7桁オーバー
                    If iLen > 6 Then
                        '7桁目より後を切り捨て
                        Me.txt_start2.Text = New String(.GetChars(.GetBytes(Me.txt_start2.Text), 0, 7))
                        Me.txt_start2.SelectionStart = Len(Me.txt_start2.Text)
                    End If
                End With
        End Select
    End Sub
#End Region

#Region "コンボ項目３選択による画面制御"
    'コンボ項目３選択による画面制御
    Private Sub txt_start3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_start3.KeyPress
        ' KeyPress runs before the typed character reaches the box. Text here is therefore the
        ' content without the new key, and setting e.Handled to True keeps the key out.
        Select Case cob_item3.Text
            Case "登録番号"
                ' Each key is compared as a one-character string, and anything outside '0' to '9'
                ' is discarded. Backspace (vbBack) is exempt so the user can still delete.
                If CStr(e.KeyChar) < "0" Or "9" < CStr(e.KeyChar) Then
                    If Not CStr(e.KeyChar) = vbBack Then
                        e.Handled = True     '入力された値を無効にする
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    ' The byte count covers only what is already in the box, not the key being
                    ' pressed.
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '10桁オーバー
                    If iLen > 9 Then
                        ' Once the text already holds 10 or more bytes, the pressed key other than
                        ' Backspace is dropped as well as the text being cut.
                        If Not CStr(e.KeyChar) = vbBack Then
                            e.Handled = True
                        End If
                        '10桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 10))
                        ' With 10 or more bytes already present, the text is cut to its first 10
                        ' bytes and the caret moved to its end.
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            Case "受入日", "除籍日", "不明日"
                ' Dates accept digits, Backspace and '/', so a slash-separated date can be typed
                ' directly.
                If CStr(e.KeyChar) < "0" Or "9" < CStr(e.KeyChar) Then
                    If Not CStr(e.KeyChar) = vbBack Then
                        If Not CStr(e.KeyChar) = "/" Then '0471 半角日付入力対応
                            e.Handled = True     '入力された値を無効にする
                        End If
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '10桁オーバー
                    If iLen > 9 Then
                        '10桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 9))
                        ' Here the key is not blocked. The text is cut to 9 bytes and the caret
                        ' moved to its end, so the pending key is appended: '1234567890' becomes
                        ' '123456789', and the next digit brings it back to 10.
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' Title and author fields switch the IME to full-width hiragana before the length
            ' check.
            Case "書名", "副書名", "叢書名", "著者名"
                '全角文字に変換 2002.9.12
                Me.txt_start3.ImeMode = Windows.Forms.ImeMode.Hiragana  '全角
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '255桁オーバー
                    If iLen > 254 Then
                        '254桁目より後を切り捨て
                        Dim sCut As String = Me.txt_start3.Text
                        ' Example: 130 full-width characters are 260 bytes. The loop drops one
                        ' character at a time until 127 characters, 254 bytes, remain, and no
                        ' two-byte character is split.
                        Do While .GetByteCount(sCut) > 254
                            sCut = sCut.Substring(0, sCut.Length - 1)
                        Loop
                        Me.txt_start3.Text = sCut
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' Only the IME mode changes here. Text already typed is not converted to katakana,
            ' unlike in the validated handler.
            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ"
                'IMEモードを半角カタカナに 2002.7.11
                Me.txt_start3.ImeMode = Windows.Forms.ImeMode.KatakanaHalf '半角カタカナ
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '255桁オーバー
                    If iLen > 254 Then
                        '254桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 254))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            Case "出版年"
                ' The publication year accepts only digits and Backspace.
                If CStr(e.KeyChar) < "0" Or "9" < CStr(e.KeyChar) Then
                    If Not CStr(e.KeyChar) = vbBack Then
                        e.Handled = True     '入力された値を無効にする
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '4桁オーバー
                    If iLen > 3 Then
                        '4桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 3))
                        ' Cutting to 3 bytes leaves room for the pending key: '1234' becomes
                        ' '123', and a pressed '5' then makes '1235'.
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' Page count takes digits only. Its text is cut to 49 bytes so the pending key can
            ' make 50.
            Case "頁数"
                If CStr(e.KeyChar) < "0" Or "9" < CStr(e.KeyChar) Then
                    If Not CStr(e.KeyChar) = vbBack Then
                        e.Handled = True     '入力された値を無効にする
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '50桁オーバー
                    If iLen > 49 Then
                        '50桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 49))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' Size filters no keys and is only held to 49 bytes before the key lands.
            Case "大きさ"
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '50桁オーバー
                    If iLen > 49 Then
                        '50桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 49))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' Prices accept digits and Backspace only. Six bytes are kept so the pending digit
            ' makes at most seven.
            Case "本体価格", "受入金額"
                If CStr(e.KeyChar) < "0" Or "9" < CStr(e.KeyChar) Then
                    If Not CStr(e.KeyChar) = vbBack Then
                        e.Handled = True     '入力された値を無効にする
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '7桁オーバー
                    If iLen > 6 Then
                        '7桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 6))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' ISBN filters no keys, so hyphens and letters can be typed. The text is held to 14
            ' bytes before the key.
            Case "ISBN"
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '15桁オーバー
                    If iLen > 14 Then
                        '15桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 14))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' MARC_NO filters no keys and only trims to 254 bytes.
            Case "MARC_NO"
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '255桁オーバー
                    If iLen > 254 Then
                        '254桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 254))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' Content and subject switch to full-width hiragana input and trim to 499 bytes, which
            ' is the same point as their check.
            Case "内容", "件名"
                '全角文字に変換 2002.9.12
                Me.txt_start3.ImeMode = Windows.Forms.ImeMode.Hiragana  '全角
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '499桁オーバー
                    If iLen > 499 Then
                        '500桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 499))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' Remarks and notes switch to hiragana input and keep at most 6 bytes before the
            ' pending key, which is three full-width characters.
            Case "備考", "付記"
                '全角文字に変換 2002.9.12
                Me.txt_start3.ImeMode = Windows.Forms.ImeMode.Hiragana  '全角
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '7桁オーバー
                    If iLen > 6 Then
                        '7桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 6))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' The deregistration number takes digits and Backspace only, trimmed to 7 bytes before
            ' the key.
            Case "除籍番号"
                If CStr(e.KeyChar) < "0" Or "9" < CStr(e.KeyChar) Then
                    If Not CStr(e.KeyChar) = vbBack Then
                        e.Handled = True     '入力された値を無効にする
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '8桁オーバー
                    If iLen > 7 Then
                        '8桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 7))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' Reasons, the free item and the keyword switch to hiragana input and are trimmed to
            ' 254 bytes.
            Case "除籍理由", "不明理由", "任意項目", "キーワード"
                '全角文字に変換 2002.9.12
                Me.txt_start3.ImeMode = Windows.Forms.ImeMode.Hiragana  '全角
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '255桁オーバー
                    If iLen > 254 Then
                        '254桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 254))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
            ' The unchecked count accepts digits and Backspace only, and keeps 6 bytes before the
            ' pending digit.
            Case "未点検回数"
                If CStr(e.KeyChar) < "0" Or "9" < CStr(e.KeyChar) Then
                    If Not CStr(e.KeyChar) = vbBack Then
                        e.Handled = True     '入力された値を無効にする
                    End If
                End If
                '入力桁数チェック
                With System.Text.Encoding.GetEncoding("Shift_Jis")
                    Dim iLen As Integer
                    iLen = .GetByteCount(Me.txt_start3.Text)
                    '7桁オーバー
                    If iLen > 6 Then
                        '7桁目より後を切り捨て
                        Me.txt_start3.Text = New String(.GetChars(.GetBytes(Me.txt_start3.Text), 0, 6))
                        Me.txt_start3.SelectionStart = Len(Me.txt_start3.Text)
                    End If
                End With
        End Select
    End Sub
#End Region

End Class

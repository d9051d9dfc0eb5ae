' Cleans up and limits the search-condition start boxes according to the item chosen in the
' matching combo box. The first row is checked once, after txt_start1 has been validated. Wide
' characters are narrowed, numeric and date items are tested and a bad value gets a message box
' with focus sent back, and the text is cut to a byte budget set for each item. The second row
' works per keystroke instead. For number and date items it discards keys outside a small set, for
' text items it switches the IME, and it cuts the current text before the key lands. Both handlers
' measure in Shift_JIS bytes, where a full-width character counts two bytes and a half-width one
' counts one, and items not listed fall through to Case Else unchanged.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class frm_14_Search
	Inherits System.Windows.Forms.Form

	'----------------------------------------------
	'KEY入力チェック
	'----------------------------------------------
	'処理内容
	'   KEY1の条件入力スタート部分のフォーマット設定
	'   KEYの内容は以下
	'   以下の項目への入力を制限する。
	'----------------------------------------------
    Private Sub txt_start1_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txt_start1.Validated
        ' The branch is chosen by the item currently shown in cob_item1, so the same text is
        ' treated differently if a different item is selected.
        Select Case cob_item1.Text
            Case "登録番号"
                '----------------------------------------------
                '登録番号（数字0～9 バイト数9）
                '----------------------------------------------
                '半角変換
                If Not IsHalf(txt_start1.Text) Then
                    ' Narrowing comes before the numeric test and the byte count, so full-width
                    ' digits typed through the IME become half-width and count one byte each
                    ' below.
                    txt_start1.Text = StrConv(txt_start1.Text, VbStrConv.Narrow)
                End If
                If Len(txt_start1.Text) > 0 Then
                    If Not IsNumeric(txt_start1.Text) Then
                        ' The message does not clear or cancel the value. Execution continues, and
                        ' the byte cut below still runs on the rejected text.
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        ' Focus puts the caret back in the box so the user can correct the value
                        ' right away.
                        txt_start1.Focus()
                    End If
                End If
                Dim ran1 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran1.GetByteCount(txt_start1.Text) > 9 Then
                    ' Once the count exceeds 9, decoding the first 10 bytes keeps exactly 10
                    ' bytes. For example, the 11 digits 12345678901 become 1234567890, and the
                    ' decoded Char array becomes the new text.
                    txt_start1.Text = ran1.GetChars(ran1.GetBytes(txt_start1.Text), 0, 10)
                    ' Assigning Text moves the caret to the start, so it is placed back after the
                    ' last character.
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "受入日", "除籍日", "不明日"
                '----------------------------------------------
                '受入日（数字0～9 バイト数9：YYYY/MM/DD）
                '受入日（数字0～9 バイト数8：YYYYMMDD）
                '----------------------------------------------
                '半角変換
                If Not IsHalf(txt_start1.Text) Then
                    txt_start1.Text = StrConv(txt_start1.Text, VbStrConv.Narrow)
                End If
                If Len(txt_start1.Text) > 0 Then
                    ' These three items share one branch tested with IsDate rather than IsNumeric,
                    ' so the value must parse as a date, not merely be digits.
                    If Not IsDate(txt_start1.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start1.Focus()
                    End If
                End If
                Dim ran2 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran2.GetByteCount(txt_start1.Text) > 9 Then
                    ' Same 10-byte cut as the registration number, applied after the date test
                    ' whether or not that test passed.
                    txt_start1.Text = ran2.GetChars(ran2.GetBytes(txt_start1.Text), 0, 10)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "書名", "副書名", "叢書名", "著者名"
                '----------------------------------------------
                '書名（漢字・かな・記号 バイト数254）
                '----------------------------------------------
                Dim ran3 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' Unlike most branches, this one trims whole characters from the end instead of
                ' cutting bytes, so a two-byte character is dropped whole rather than split.
                If ran3.GetByteCount(txt_start1.Text) > 254 Then
                    Dim cut As String = txt_start1.Text
                    ' The loop stops at 255 bytes or fewer, one above the 254 that opened the
                    ' block. A value of exactly 255 bytes enters the block, skips the loop and is
                    ' written back unchanged. A 257-byte value ending in a two-byte character
                    ' loses that character in one pass, leaving 255.
                    Do While ran3.GetByteCount(cut) > 255
                        cut = cut.Substring(0, cut.Length - 1)
                    Loop
                    txt_start1.Text = cut
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ"
                '----------------------------------------------
                '書名ヨミ（カナ 英数 バイト数254）
                '----------------------------------------------
                txt_start1.ImeMode = System.Windows.Forms.ImeMode.KatakanaHalf
                If Not IsHalf(txt_start1.Text) Then
                    ' Katakana is applied before Narrow because hiragana has no half-width form.
                    ' Converting it to katakana first lets Narrow turn it into half-width kana.
                    txt_start1.Text = StrConv(txt_start1.Text, VbStrConv.Katakana)
                    txt_start1.Text = StrConv(txt_start1.Text, VbStrConv.Narrow)
                End If
                Dim ran4 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran4.GetByteCount(txt_start1.Text) > 254 Then
                    ' Text over 254 bytes is cut to its first 255 bytes by decoding that many
                    ' bytes.
                    txt_start1.Text = ran4.GetChars(ran4.GetBytes(txt_start1.Text), 0, 255)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "出版年"
                '----------------------------------------------
                '出版年（数字0～9 バイト数4）
                '----------------------------------------------
                If Len(txt_start1.Text) > 0 Then
                    ' Here narrowing happens only for non-empty text, inside the length check,
                    ' whereas the registration branch narrows before checking length.
                    If Not IsHalf(txt_start1.Text) Then
                        txt_start1.Text = StrConv(txt_start1.Text, VbStrConv.Narrow)
                    End If
                    If Not IsNumeric(txt_start1.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start1.Focus()
                    End If
                End If
                Dim ran5 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran5.GetByteCount(txt_start1.Text) > 3 Then
                    ' More than 3 bytes keeps the first 4, so a five-digit entry is cut to its
                    ' first four digits.
                    txt_start1.Text = ran5.GetChars(ran5.GetBytes(txt_start1.Text), 0, 4)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "頁数"
                '----------------------------------------------
                '頁数（数字0～9 バイト数50）
                '----------------------------------------------
                If Len(txt_start1.Text) > 0 Then
                    ' The page count gets no narrowing before the numeric test, so IsNumeric sees
                    ' the text exactly as typed.
                    If Not IsNumeric(txt_start1.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start1.Focus()
                    End If
                End If
                Dim ran6 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran6.GetByteCount(txt_start1.Text) > 49 Then
                    txt_start1.Text = ran6.GetChars(ran6.GetBytes(txt_start1.Text), 0, 50)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "大きさ"
                '----------------------------------------------
                '大きさ（漢字・かな・記号 数字0～9 バイト数50）
                '----------------------------------------------
                Dim ran7 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' The size item has no format test; only the byte cut applies, keeping 50 bytes
                ' when there are more than 49.
                If ran7.GetByteCount(txt_start1.Text) > 49 Then
                    txt_start1.Text = ran7.GetChars(ran7.GetBytes(txt_start1.Text), 0, 50)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "本体価格", "受入金額"
                '----------------------------------------------
                '本体価格（数字0～9 バイト数7）
                '----------------------------------------------
                If Not IsHalf(txt_start1.Text) Then
                    txt_start1.Text = StrConv(txt_start1.Text, VbStrConv.Narrow)
                End If
                If Len(txt_start1.Text) > 0 Then
                    If Not IsNumeric(txt_start1.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start1.Focus()
                    End If
                End If
                Dim ran8 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran8.GetByteCount(txt_start1.Text) > 6 Then
                    ' For example, 12345678 is 8 bytes, exceeds 6, and is cut to 1234567.
                    txt_start1.Text = ran8.GetChars(ran8.GetBytes(txt_start1.Text), 0, 7)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "ISBN"
                '----------------------------------------------
                'ISBN（数字0～9 英数 バイト数14）
                '----------------------------------------------
                Dim ran9 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' ISBN gets neither narrowing nor a format test. More than 14 bytes keeps the
                ' first 15.
                If ran9.GetByteCount(txt_start1.Text) > 14 Then
                    txt_start1.Text = ran9.GetChars(ran9.GetBytes(txt_start1.Text), 0, 15)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "MARC_NO"
                '----------------------------------------------
                'MARCNO（数字0～9 英数 バイト数254)
                '----------------------------------------------
                '半角変換
                If Not IsHalf(txt_start1.Text) Then
                    ' The MARC number is narrowed so full-width letters and digits count one byte
                    ' each against the 254 limit.
                    txt_start1.Text = StrConv(txt_start1.Text, VbStrConv.Narrow)
                End If
                Dim ran10 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran10.GetByteCount(txt_start1.Text) > 254 Then
                    txt_start1.Text = ran10.GetChars(ran10.GetBytes(txt_start1.Text), 0, 255)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "内容", "件名"
                '----------------------------------------------
                '内容（漢字・かな・記号 数字0～9 英数 バイト数499）
                '----------------------------------------------
                Dim ran11 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' This branch keeps 499 bytes for anything over 499, so the result equals the
                ' threshold instead of running one byte past it.
                If ran11.GetByteCount(txt_start1.Text) > 499 Then
                    txt_start1.Text = ran11.GetChars(ran11.GetBytes(txt_start1.Text), 0, 499)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "備考", "付記"
                '----------------------------------------------
                '備考（漢字・かな・記号 数字0～9 英数半角+ バイト数49）
                '備考（漢字・かな・記号 数字0～9 英数 バイト数49）
                '----------------------------------------------
                Dim ran12 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran12.GetByteCount(txt_start1.Text) > 49 Then
                    ' Remarks and notes over 49 bytes keep their first 50.
                    txt_start1.Text = ran12.GetChars(ran12.GetBytes(txt_start1.Text), 0, 50)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "除籍番号"
                '----------------------------------------------
                '除籍番号（数字0～9 バイト数7）
                '----------------------------------------------
                '半角変換
                If Not IsHalf(txt_start1.Text) Then
                    txt_start1.Text = StrConv(txt_start1.Text, VbStrConv.Narrow)
                End If
                If Len(txt_start1.Text) > 0 Then
                    If Not IsNumeric(txt_start1.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start1.Focus()
                    End If
                End If
                Dim ran13 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' The threshold here is 7 and eight bytes are kept, so a nine-digit value loses
                ' only its last digit.
                If ran13.GetByteCount(txt_start1.Text) > 7 Then
                    txt_start1.Text = ran13.GetChars(ran13.GetBytes(txt_start1.Text), 0, 8)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "除籍理由", "不明理由", "任意項目", "キーワード"
                '----------------------------------------------
                '任意項目（漢字・かな・記号 数字0～9 英数半角+ バイト数254）
                '任意項目（漢字・かな・記号 数字0～9 英数 バイト数254）
                '----------------------------------------------
                Dim ran14 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran14.GetByteCount(txt_start1.Text) > 254 Then
                    ' Free-text reason, optional and keyword items get no conversion; over 254
                    ' bytes they keep the first 255.
                    txt_start1.Text = ran14.GetChars(ran14.GetBytes(txt_start1.Text), 0, 255)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            Case "未点検回数"
                '----------------------------------------------
                '未点検回数（数字0～9 バイト数6）
                '----------------------------------------------
                '半角変換
                If Not IsHalf(txt_start1.Text) Then
                    txt_start1.Text = StrConv(txt_start1.Text, VbStrConv.Narrow)
                End If
                If Len(txt_start1.Text) > 0 Then
                    If Not IsNumeric(txt_start1.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start1.Focus()
                    End If
                End If
                Dim ran15 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran15.GetByteCount(txt_start1.Text) > 6 Then
                    ' Over 6 bytes keeps the first 7, so 12345678 becomes 1234567.
                    txt_start1.Text = ran15.GetChars(ran15.GetBytes(txt_start1.Text), 0, 7)
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If
            ' Items not listed, including an empty selection, land here and the text is left as it
            ' is.
            Case Else
        End Select
    End Sub
	
    ''' <summary>
    ''' Runs for each keystroke in txt_start2 before the character is inserted, so Text still holds
    ''' the value without the new key. Setting e.Handled discards that key, and any cut made here
    ''' happens before an accepted key is added.
    ''' </summary>
    Private Sub txt_start2_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_start2.KeyPress
        Select Case cob_item2.Text
            Case "登録番号"
                '----------------------------------------------
                '登録番号（数字0～9 バイト数9）
                '----------------------------------------------
                '半角数字0x30～0x39&backspace0x08
                If (e.KeyChar < "0" Or e.KeyChar > "9") And Not e.KeyChar = vbBack Then
                    e.Handled = True
                End If

                Dim ran1 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' Backspace is exempt so an over-long value can still be shortened. At 9 bytes the
                ' next digit is accepted and the text reaches 10. At 10 bytes any further digit is
                ' discarded and the text is reset to its first 10 bytes.
                If ran1.GetByteCount(txt_start2.Text) > 9 And Not e.KeyChar = vbBack Then
                    e.Handled = True
                    txt_start2.Text = ran1.GetChars(ran1.GetBytes(txt_start2.Text), 0, 10)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "受入日", "除籍日", "不明日"
                '----------------------------------------------
                '受入日（数字0～9 バイト数9：YYYY/MM/DD）
                '受入日（数字0～9 バイト数8：YYYYMMDD）
                '----------------------------------------------
                If (e.KeyChar < "0" Or e.KeyChar > "9") And Not e.KeyChar = vbBack And Not e.KeyChar = "/" Then
                    e.Handled = True
                End If

                Dim ran2 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' The key is not discarded here: a 10-byte value is cut to 9 bytes, and then the
                ' pressed key is inserted at the caret, which has just been placed at the end.
                If ran2.GetByteCount(txt_start2.Text) > 9 Then
                    txt_start2.Text = ran2.GetChars(ran2.GetBytes(txt_start2.Text), 0, 9)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "書名", "副書名", "叢書名", "著者名"
                '----------------------------------------------
                '書名（漢字・かな・記号 バイト数254）
                '----------------------------------------------
                txt_start2.ImeMode = System.Windows.Forms.ImeMode.Hiragana
                Dim ran3 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran3.GetByteCount(txt_start2.Text) > 254 Then
                    Dim cut As String = txt_start2.Text
                    ' Trimming one character at a time stops at 254 bytes or fewer, dropping a
                    ' two-byte character whole instead of splitting it.
                    Do While ran3.GetByteCount(cut) > 254
                        cut = cut.Substring(0, cut.Length - 1)
                    Loop
                    txt_start2.Text = cut
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ"
                '----------------------------------------------
                '書名ヨミ（カナ 英数 バイト数254）
                '----------------------------------------------
                txt_start2.ImeMode = System.Windows.Forms.ImeMode.KatakanaHalf
                Dim ran4 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran4.GetByteCount(txt_start2.Text) > 254 Then
                    txt_start2.Text = ran4.GetChars(ran4.GetBytes(txt_start2.Text), 0, 254)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "出版年"
                '----------------------------------------------
                '出版年（数字0～9 バイト数4）
                '----------------------------------------------
                If (e.KeyChar < "0" Or e.KeyChar > "9") And Not e.KeyChar = vbBack Then
                    e.Handled = True
                End If

                Dim ran5 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' Trace: with 1234 in the box, pressing 5 first cuts the text to 123, and then the
                ' accepted digit is inserted, giving 1235.
                If ran5.GetByteCount(txt_start2.Text) > 3 Then
                    txt_start2.Text = ran5.GetChars(ran5.GetBytes(txt_start2.Text), 0, 3)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "頁数"
                '----------------------------------------------
                '頁数（数字0～9 バイト数50）
                '----------------------------------------------
                If (e.KeyChar < "0" Or e.KeyChar > "9") And Not e.KeyChar = vbBack Then
                    e.Handled = True
                End If

                Dim ran6 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' Page count over 49 bytes is cut to 49 before the pressed digit is added.
                If ran6.GetByteCount(txt_start2.Text) > 49 Then
                    txt_start2.Text = ran6.GetChars(ran6.GetBytes(txt_start2.Text), 0, 49)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "大きさ"
                '----------------------------------------------
                '大きさ（漢字・かな・記号 数字0～9 バイト数50）
                '----------------------------------------------
                Dim ran7 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' The size item gets no key filter and no IME change, only the cut to 49 bytes.
                If ran7.GetByteCount(txt_start2.Text) > 49 Then
                    txt_start2.Text = ran7.GetChars(ran7.GetBytes(txt_start2.Text), 0, 49)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "本体価格", "受入金額"
                '----------------------------------------------
                '本体価格（数字0～9 バイト数7）
                '----------------------------------------------
                If (e.KeyChar < "0" Or e.KeyChar > "9") And Not e.KeyChar = vbBack Then
                    e.Handled = True
                End If

                Dim ran8 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran8.GetByteCount(txt_start2.Text) > 6 Then
                    ' Both price items cut text over 6 bytes to 6 before the key lands, so the box
                    ' tops out at 7 after the key is added.
                    txt_start2.Text = ran8.GetChars(ran8.GetBytes(txt_start2.Text), 0, 6)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "ISBN"
                '----------------------------------------------
                'ISBN（数字0～9 英数 バイト数14）
                '----------------------------------------------
                Dim ran9 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran9.GetByteCount(txt_start2.Text) > 14 Then
                    ' ISBN has no key filter here, so letters and hyphens can be typed; over 14
                    ' bytes is cut to 14.
                    txt_start2.Text = ran9.GetChars(ran9.GetBytes(txt_start2.Text), 0, 14)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "MARC_NO"
                '----------------------------------------------
                'MARCNO（数字0～9 英数 バイト数254)
                '----------------------------------------------
                Dim ran10 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran10.GetByteCount(txt_start2.Text) > 254 Then
                    ' The MARC number has no key filter and no IME change in this row, only the
                    ' 254-byte cut.
                    txt_start2.Text = ran10.GetChars(ran10.GetBytes(txt_start2.Text), 0, 254)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "内容", "件名"
                '----------------------------------------------
                '内容（漢字・かな・記号 数字0～9 英数 バイト数499）
                '----------------------------------------------
                txt_start2.ImeMode = System.Windows.Forms.ImeMode.Hiragana
                Dim ran11 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran11.GetByteCount(txt_start2.Text) > 499 Then
                    ' Content and subject items switch to hiragana input and are cut to 499 bytes.
                    txt_start2.Text = ran11.GetChars(ran11.GetBytes(txt_start2.Text), 0, 499)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "備考", "付記"
                '----------------------------------------------
                '備考（漢字・かな・記号 数字0～9 英数半角+ バイト数49）
                '備考（漢字・かな・記号 数字0～9 英数 バイト数49）
                '----------------------------------------------
                txt_start2.ImeMode = System.Windows.Forms.ImeMode.Hiragana
                Dim ran12 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' In this row, remarks and notes are capped at 6 bytes: text over 6 is cut to its
                ' first 6 before the key is added.
                If ran12.GetByteCount(txt_start2.Text) > 6 Then
                    txt_start2.Text = ran12.GetChars(ran12.GetBytes(txt_start2.Text), 0, 6)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "除籍番号"
                '----------------------------------------------
                '除籍番号（数字0～9 バイト数7）
                '----------------------------------------------
                If (e.KeyChar < "0" Or e.KeyChar > "9") And Not e.KeyChar = vbBack Then
                    e.Handled = True
                End If

                Dim ran13 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran13.GetByteCount(txt_start2.Text) > 7 Then
                    ' Over 7 bytes is cut to 7, with the digit filter above keeping the content
                    ' numeric.
                    txt_start2.Text = ran13.GetChars(ran13.GetBytes(txt_start2.Text), 0, 7)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "除籍理由", "不明理由", "任意項目", "キーワード"
                '----------------------------------------------
                '任意項目（漢字・かな・記号 数字0～9 英数半角+ バイト数254）
                '任意項目（漢字・かな・記号 数字0～9 英数 バイト数254）
                '----------------------------------------------
                txt_start2.ImeMode = System.Windows.Forms.ImeMode.Hiragana
                Dim ran14 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran14.GetByteCount(txt_start2.Text) > 254 Then
                    ' Reason, optional and keyword items get hiragana input and a cut to 254
                    ' bytes.
                    txt_start2.Text = ran14.GetChars(ran14.GetBytes(txt_start2.Text), 0, 254)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            Case "未点検回数"
                '----------------------------------------------
                '未点検回数（数字0～9 バイト数6）
                '----------------------------------------------
                If (e.KeyChar < "0" Or e.KeyChar > "9") And Not e.KeyChar = vbBack Then
                    e.Handled = True
                End If

                Dim ran15 As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If ran15.GetByteCount(txt_start2.Text) > 6 Then
                    ' With 1234567 in the box, a digit key first cuts the text to 123456, and then
                    ' the digit is appended.
                    txt_start2.Text = ran15.GetChars(ran15.GetBytes(txt_start2.Text), 0, 6)
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
            ' Unlisted items pass every key through with no cut.
            Case Else
        End Select
    End Sub
End Class

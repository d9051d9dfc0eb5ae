' Enforces per-field input rules on the first row of the search conditions, where the field name
' chosen in cob_item1 or cob_item2 decides how txt_start1 or txt_start2 is treated. txt_start1 is
' handled once it has validated: its text is narrowed to half-width, checked as a number or date
' with a message and refocus on failure, and then cut to a byte limit. txt_start2 is handled key
' by key: non-digit keys are dropped for numeric fields, and the current text is cut to a byte
' limit before the typed character lands. Every limit counts Shift_JIS bytes, where a half-width
' character takes one byte and a full-width one two, so the same limit holds twice as many
' half-width characters.
Imports System.Text

Partial Public Class frm_13_Search
    Inherits System.Windows.Forms.Form

#Region " Windows フォーム デザイナで生成されたコード "

    ''' <summary>
    ''' Runs after txt_start1 has passed validation, so each rewrite of its text happens after the
    ''' user leaves the box. A failed format check only warns and moves focus back, leaving the text
    ''' in place, and the byte cut that follows each check still runs.
    ''' </summary>
    Private Sub txt_start1_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_start1.Validated
        ' A field name not listed in any Case falls through with no check and no limit.
        Select Case cob_item1.Text

            Case "登録番号"
                ' Full-width input is narrowed before the numeric test, so full-width digits such
                ' as １２３ become 123 and can pass IsNumeric.
                If IsHalf(Me.txt_start1.Text) = False Then Me.txt_start1.Text = StrConv(Me.txt_start1.Text, VbStrConv.Narrow)
                If Len(Me.txt_start1.Text) > 0 Then
                    If IsNumeric(txt_start1.Text) = False Then
                        MsgBox("入力形式が違います", vbOKOnly, "入力エラー")
                        ' Focus goes back to the box for correction, but the text is kept as typed
                        ' and is still cut below.
                        Me.txt_start1.Focus()
                    End If
                End If

                ' The variable named Unicode holds the Shift_JIS encoding, so each byte count in
                ' this method is a Shift_JIS count.
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                ' Text longer than 9 bytes keeps its first 10 bytes, so a 12-digit number keeps
                ' its first 10 digits, and text of exactly 10 bytes is rewritten unchanged.
                If byteArray.Length > 9 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 10))
                    ' Replacing Text moves the caret, so it is put back after the last character.
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            Case "受入日", "除籍日", "不明日"
                ' Full-width digits and slashes are narrowed first, so a date typed in full width
                ' can satisfy IsDate.
                If IsHalf(Me.txt_start1.Text) = False Then Me.txt_start1.Text = StrConv(Me.txt_start1.Text, VbStrConv.Narrow)
                If Len(Me.txt_start1.Text) > 0 Then
                    If IsDate(txt_start1.Text) = False Then
                        MsgBox("入力形式が違います", vbOKOnly, "入力エラー")
                        Me.txt_start1.Focus()
                    End If
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                ' Dates keep at most 10 bytes, room for a four-digit year, two two-digit parts and
                ' two half-width slashes.
                If byteArray.Length > 9 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 10))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            Case "書名", "副書名", "叢書名", "著者名"
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                ' Unlike most branches, this one cuts one whole character at a time, so a
                ' double-byte character is never split, and the loop stops as soon as the text
                ' fits in 255 bytes.
                If byteArray.Length > 254 Then
                    Dim sCut As String = txt_start1.Text
                    ' Example: 130 full-width characters are 260 bytes; the loop drops three
                    ' characters (258, 256, 254) and keeps 127 characters in 254 bytes. Text of
                    ' exactly 255 bytes enters the block but is not shortened.
                    Do While Unicode.GetByteCount(sCut) > 255
                        sCut = sCut.Substring(0, sCut.Length - 1)
                    Loop
                    txt_start1.Text = sCut
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ"
                ' Sets the IME mode for later typing in this box to half-width katakana; it does
                ' not change text already entered.
                txt_start1.ImeMode = Windows.Forms.ImeMode.KatakanaHalf
                ' Text that is not all half-width is turned into katakana and then narrowed, so
                ' hiragana and full-width kana become one-byte half-width kana and about twice as
                ' many fit under the limit.
                If IsHalf(Me.txt_start1.Text) = False Then
                    Me.txt_start1.Text = StrConv(Me.txt_start1.Text, VbStrConv.Katakana)
                    Me.txt_start1.Text = StrConv(Me.txt_start1.Text, VbStrConv.Narrow)
                End If
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                ' Readings are cut by bytes rather than by whole characters, keeping the first 255
                ' bytes.
                If byteArray.Length > 254 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 255))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            Case "出版年"
                ' Here narrowing sits inside the non-empty test, unlike the other numeric fields;
                ' an empty year passes untouched.
                If Len(Me.txt_start1.Text) > 0 Then
                    If IsHalf(Me.txt_start1.Text) = False Then Me.txt_start1.Text = StrConv(Me.txt_start1.Text, VbStrConv.Narrow)
                    If IsNumeric(txt_start1.Text) = False Then
                        MsgBox("入力形式が違います", vbOKOnly, "入力エラー")
                        Me.txt_start1.Focus()
                    End If
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                ' Keeps four bytes, so 19995 becomes 1999.
                If byteArray.Length > 3 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 4))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            Case "頁数"
                ' This branch does no narrowing before IsNumeric, so the text is tested exactly as
                ' typed.
                If Len(Me.txt_start1.Text) > 0 Then
                    If IsNumeric(txt_start1.Text) = False Then
                        MsgBox("入力形式が違います", vbOKOnly, "入力エラー")
                        Me.txt_start1.Focus()
                    End If
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                If byteArray.Length > 49 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 50))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            ' Only the 50-byte cut applies here, with no format check.
            Case "大きさ"
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                If byteArray.Length > 49 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 50))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            Case "本体価格", "受入金額"
                ' Narrowed and checked as a number in the same order as the 登録番号 branch.
                If IsHalf(Me.txt_start1.Text) = False Then Me.txt_start1.Text = StrConv(Me.txt_start1.Text, VbStrConv.Narrow)
                If Len(Me.txt_start1.Text) > 0 Then
                    If IsNumeric(txt_start1.Text) = False Then
                        MsgBox("入力形式が違います", vbOKOnly, "入力エラー")
                        Me.txt_start1.Focus()
                    End If
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                ' Amounts keep 7 bytes, so 12345678 becomes 1234567.
                If byteArray.Length > 6 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 7))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            ' No narrowing or format check here; the text is only cut to 15 bytes.
            Case "ISBN"
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                If byteArray.Length > 14 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 15))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            Case "MARC_NO"
                ' MARC_NO is narrowed but not checked as a number, then cut to 255 bytes.
                If IsHalf(Me.txt_start1.Text) = False Then Me.txt_start1.Text = StrConv(Me.txt_start1.Text, VbStrConv.Narrow)

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                If byteArray.Length > 254 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 255))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            Case "内容", "件名"
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                If byteArray.Length > 499 Then
                    ' Text over 499 bytes keeps its first 500 bytes, so the limit is 500
                    ' bytes.
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 500))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            ' Kept to 50 bytes with no narrowing or format check.
            Case "備考", "付記"
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                If byteArray.Length > 49 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 50))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            Case "除籍番号"
                ' Same narrow-then-check order as 登録番号, with an 8-byte cap applied afterwards.
                If IsHalf(Me.txt_start1.Text) = False Then Me.txt_start1.Text = StrConv(Me.txt_start1.Text, VbStrConv.Narrow)
                If Len(Me.txt_start1.Text) > 0 Then
                    If IsNumeric(txt_start1.Text) = False Then
                        MsgBox("入力形式が違います", vbOKOnly, "入力エラー")
                        Me.txt_start1.Focus()
                    End If
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                If byteArray.Length > 7 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 8))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            ' These four fields share one rule, a plain 255-byte cut with no format check.
            Case "除籍理由", "不明理由", "任意項目", "キーワード"
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                If byteArray.Length > 254 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 255))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

            Case "未点検回数"
                ' Narrowed, checked as a number, then capped at 7 bytes like the amount fields.
                If IsHalf(Me.txt_start1.Text) = False Then Me.txt_start1.Text = StrConv(Me.txt_start1.Text, VbStrConv.Narrow)
                If Len(Me.txt_start1.Text) > 0 Then
                    If IsNumeric(txt_start1.Text) = False Then
                        MsgBox("入力形式が違います", vbOKOnly, "入力エラー")
                        Me.txt_start1.Focus()
                    End If
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start1.Text)
                If byteArray.Length > 6 Then
                    txt_start1.Text = (Unicode.GetChars(byteArray, 0, 7))
                    txt_start1.SelectionStart = Len(txt_start1.Text)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' KeyPress fires before the typed character is inserted, so each branch judges the text as it
    ''' stood before this key. Setting e.Handled drops the key; the byte cut rewrites the existing
    ''' text, and a key that is not dropped is then added after it. For most fields the limit here
    ''' is one byte below the one in txt_start1_Validated, so once a one-byte key lands the box
    ''' reaches that size.
    ''' </summary>
    Private Sub txt_start2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_start2.KeyPress
        ' Reads cob_item2, whose choice is separate from cob_item1's.
        Select Case cob_item2.Text

            Case "登録番号"
                ' Only 0 to 9 and backspace get through; any other key is dropped, but the byte
                ' cut below still runs.
                If (e.KeyChar < "0" Or e.KeyChar > "9") And e.KeyChar <> vbBack Then
                    e.Handled = True
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                ' Here the key is also discarded. Once the box holds 10 bytes, no further key but
                ' backspace is taken and the text is cut back to 10 bytes.
                If byteArray.Length > 9 And e.KeyChar <> vbBack Then
                    e.Handled = True
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 10))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "受入日", "除籍日", "不明日"
                ' Slashes are also let through, so dates can be typed with separators.
                If (e.KeyChar < "0" Or e.KeyChar > "9") And e.KeyChar <> vbBack And e.KeyChar <> "/" Then
                    e.Handled = True
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                ' Example: with 9 bytes typed, nothing is cut and the next digit makes 10; at 10
                ' bytes the text is cut back to 9 and an accepted key brings it to 10 again, so
                ' the tenth character is replaced rather than the box growing.
                If byteArray.Length > 9 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 9))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "書名", "副書名", "叢書名", "著者名"
                ' The IME is switched to hiragana on each key press in this branch, which affects
                ' the keys that follow.
                txt_start2.ImeMode = Windows.Forms.ImeMode.Hiragana
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                ' Whole characters are removed until at most 254 bytes remain, so the text is
                ' never split inside a double-byte character.
                If byteArray.Length > 254 Then
                    Dim sCut As String = txt_start2.Text
                    Do While Unicode.GetByteCount(sCut) > 254
                        sCut = sCut.Substring(0, sCut.Length - 1)
                    Loop
                    txt_start2.Text = sCut
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ"
                ' Switches the IME to half-width katakana for readings, but, unlike
                ' txt_start1_Validated, this branch does not convert text already typed.
                txt_start2.ImeMode = Windows.Forms.ImeMode.KatakanaHalf
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                ' Cut by bytes to 254, one below the 255 kept on validation.
                If byteArray.Length > 254 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 254))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "出版年"
                If (e.KeyChar < "0" Or e.KeyChar > "9") And e.KeyChar <> vbBack Then
                    e.Handled = True
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                ' Example: with 1999 in the box, typing 8 cuts the text to 199 and then appends 8,
                ' giving 1998, so the year stays four digits and its last digit is replaced.
                If byteArray.Length > 3 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 3))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "頁数"
                ' Digits and backspace only, with the text cut to 49 bytes before the key is
                ' added.
                If (e.KeyChar < "0" Or e.KeyChar > "9") And e.KeyChar <> vbBack Then
                    e.Handled = True
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                If byteArray.Length > 49 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 49))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "大きさ"
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                ' No key filter here; only the 49-byte cut applies.
                If byteArray.Length > 49 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 49))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "本体価格", "受入金額"
                ' Digits only; at 7 bytes the text is cut to 6 and the new digit restores 7.
                If (e.KeyChar < "0" Or e.KeyChar > "9") And e.KeyChar <> vbBack Then
                    e.Handled = True
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                If byteArray.Length > 6 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 6))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "ISBN"
                ' No key filter, so characters other than digits can be typed; only the 14-byte
                ' cut applies.
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                If byteArray.Length > 14 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 14))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "MARC_NO"
                ' Neither a key filter nor narrowing applies here, only a 254-byte cut.
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                If byteArray.Length > 254 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 254))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "内容", "件名"
                ' Hiragana IME mode, with the text cut to 499 bytes before the key is added.
                txt_start2.ImeMode = Windows.Forms.ImeMode.Hiragana
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                If byteArray.Length > 499 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 499))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "備考", "付記"
                txt_start2.ImeMode = Windows.Forms.ImeMode.Hiragana
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                ' This branch caps 備考 and 付記 at 6 bytes before the key, far below the 50 bytes
                ' that txt_start1_Validated keeps for the same fields.
                If byteArray.Length > 6 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 6))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "除籍番号"
                ' Digits only; the text is cut to 7 bytes, and an accepted digit brings it to 8,
                ' matching the validated cap.
                If (e.KeyChar < "0" Or e.KeyChar > "9") And e.KeyChar <> vbBack Then
                    e.Handled = True
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                If byteArray.Length > 7 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 7))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "除籍理由", "不明理由", "任意項目", "キーワード"
                ' Hiragana IME mode and a 254-byte cut for these four free-text fields.
                txt_start2.ImeMode = Windows.Forms.ImeMode.Hiragana
                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                If byteArray.Length > 254 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 254))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If

            Case "未点検回数"
                ' Digits only, cut to 6 bytes so that an accepted digit makes 7, matching the
                ' validated cap.
                If (e.KeyChar < "0" Or e.KeyChar > "9") And e.KeyChar <> vbBack Then
                    e.Handled = True
                End If

                Dim Unicode As Encoding = Encoding.GetEncoding("Shift_Jis")
                Dim byteArray() As Byte = Unicode.GetBytes(txt_start2.Text)
                If byteArray.Length > 6 Then
                    txt_start2.Text = (Unicode.GetChars(byteArray, 0, 6))
                    txt_start2.SelectionStart = Len(txt_start2.Text)
                End If
        End Select
    End Sub

#End Region

End Class

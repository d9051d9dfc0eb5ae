' Reconfigures the three search-condition rows whenever the user picks a field name in a row's
' item combo box (cob_item1 to cob_item3). Each handler first clears that row's text box, then, by
' the chosen field name, shows one input: a text box for numeric, reading, code, ISBN or free-text
' fields; a date control for date fields; or a value combo box passed to CreateComboItem for coded
' fields. It also resets widths and IME modes so typing matches the field type. Rows 1 and 2 also
' toggle Panel1 and Panel2, while all three rows share lbl_start, so the most recent change in any
' row decides its visibility.
Partial Public Class frm_13_Search
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clearing txt_start1 before the Select runs means text typed for the previous field is
    ''' dropped even when the new field also uses the text box, e.g. switching from 書名ヨミ to 著者名ヨミ
    ''' leaves an empty box.
    ''' </summary>
    Private Sub cob_item1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cob_item1.SelectedIndexChanged
        Me.txt_start1.Clear()   'Textクリア
        Select Case Me.cob_item1.Text

            ' An empty selection hides every row 1 input, Panel1 and lbl_start; because lbl_start
            ' is shared, this hides it even while rows 2 or 3 still hold a field.
            Case ""  'Combo1の選択解除の処理（すべて消去）

                Me.txt_Date1.Visible = False  'Date1を非表示にする
                Me.cob_start1.Visible = False
                Me.Panel1.Visible = False
                Me.cob_start1.Visible = False  'cons1を非表示にする
                Me.lbl_3.Visible = False
                Me.txt_start1.Visible = False
                Me.lbl_start.Visible = False

                ' This handler also sets txt_start2's IME mode here and in the numeric, half-width
                ' kana and ISBN cases, so a row 1 change alters row 2 until row 2's own handler
                ' runs again.
                Me.txt_start1.ImeMode = ImeMode.Off
                Me.txt_start2.ImeMode = ImeMode.Off

            ' Numeric fields use the narrow 144 text box with lbl_3 shown and IME off, so digits
            ' are entered without conversion.
            Case "登録番号", "出版年", "頁数", "大きさ", "本体価格", "受入金額", "除籍番号", "未点検回数"  'Text1が数字の場合
                Me.txt_Date1.Visible = False   'Date1を非表示にする
                Me.txt_start1.Visible = True
                Me.lbl_3.Visible = True
                Me.Panel1.Visible = True
                Me.cob_start1.Visible = False  'cons1を非表示にする
                ' Width is set on every branch because other cases leave txt_start1 at 234, and
                ' the last branch run decides the size.
                Me.txt_start1.Width = 144
                Me.lbl_start.Visible = True

                Me.txt_start1.ImeMode = ImeMode.Off
                Me.txt_start2.ImeMode = ImeMode.Off

            ' Date fields swap the text box for txt_Date1; txt_start1's width is still reset to
            ' 144, so a later numeric pick keeps that size.
            Case "受入日", "除籍日", "不明日"                        'Text1が日付の場合
                Me.txt_Date1.Visible = True    'Date1を表示にする
                Me.lbl_3.Visible = True
                Me.Panel1.Visible = True
                Me.cob_start1.Visible = False  'cons1を非表示にする
                Me.txt_start1.Width = 144
                Me.lbl_start.Visible = True

                Me.txt_start1.Visible = False  'Text1を非表示にする
                Me.txt_Date1.ImeMode = ImeMode.Off
            ' Coded fields show cob_start1 at width 200 and hide both typed inputs, so the value
            ' is chosen rather than typed.
            Case "媒体種別", "出版社", "財源", "受入先", "保管場所", "不明本", "除籍本", "持ち出し禁止", "バーコード印刷済フラグ", "背ラベル印刷済フラグ", "不明理由", "除籍理由"                       'Text1がコンボボックスの場合
                Me.txt_Date1.Visible = False  'Date1を非表示にする
                Me.txt_start1.Visible = False  'Text1を非表示にする
                Me.Panel1.Visible = True
                Me.cob_start1.Visible = True   'cons1を表示にする
                Me.cob_start1.Width = 200
                Me.lbl_start.Visible = True

                '１段目のコンボボックスの選択により、２探目のコンボボックスを作成
                Call CreateComboItem(Me.cob_item1.Text, Me.cob_start1)
            ' Reading and classification-code fields get the wide 234 text box with lbl_3 hidden
            ' and half-width katakana IME on rows 1 and 2.
            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ", "分類記号", "図書記号", "巻冊記号", "別置記号"       'Text1が半角カナの場合
                Me.txt_Date1.Visible = False   'Date1を非表示にする
                Me.txt_start1.Width = 234
                Me.txt_start1.Visible = True
                Me.Panel1.Visible = True
                Me.lbl_3.Visible = False
                Me.cob_start1.Visible = False  'cons1を非表示にする
                Me.cob_start1.Width = 200
                Me.lbl_start.Visible = True

                Me.txt_start1.ImeMode = ImeMode.KatakanaHalf
                Me.txt_start2.ImeMode = ImeMode.KatakanaHalf
            ' ISBN shares the wide layout of the free-text case below, differing only in IME off
            ' instead of Hiragana.
            Case "ISBN" 'Text1が番号（ISBN)の場合
                Me.txt_Date1.Visible = False   'Date1を非表示にする
                Me.txt_start1.Width = 234
                Me.txt_start1.Visible = True
                Me.Panel1.Visible = True
                Me.lbl_3.Visible = False
                Me.cob_start1.Visible = False  'cons1を非表示にする
                Me.cob_start1.Width = 200
                Me.lbl_start.Visible = True

                Me.txt_start1.ImeMode = ImeMode.Off
                Me.txt_start2.ImeMode = ImeMode.Off
            ' Any other field name, e.g. 書名, falls here: wide text box and Hiragana IME for rows 1
            ' and 2.
            Case Else
                Me.txt_Date1.Visible = False   'Date1を非表示にする
                Me.txt_start1.Width = 234
                Me.txt_start1.Visible = True
                Me.Panel1.Visible = True
                Me.lbl_3.Visible = False
                Me.cob_start1.Visible = False  'cons1を非表示にする
                Me.cob_start1.Width = 200
                Me.lbl_start.Visible = True

                Me.txt_start1.ImeMode = ImeMode.Hiragana
                Me.txt_start2.ImeMode = ImeMode.Hiragana
        End Select
    End Sub
    ''' <summary>
    ''' Row 2 follows row 1's case layout with txt_Date3, cob_start2, lbl_4 and Panel2, but changes
    ''' only txt_start2's IME, never another row's.
    ''' </summary>
    Private Sub cob_item2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cob_item2.SelectedIndexChanged
        Me.txt_start2.Clear()   'Textクリア
        Select Case Me.cob_item2.Text

            ' Clearing row 2 also hides the shared lbl_start and, unlike row 1, leaves IME modes
            ' unchanged.
            Case "" 'Combo2の選択解除処理（すべて消去）
                Me.txt_Date3.Visible = False  'Date1を非表示にする
                Me.cob_start2.Visible = False
                Me.Panel2.Visible = False
                Me.cob_start2.Visible = False  'cons1を非表示にする
                Me.lbl_4.Visible = False
                Me.txt_start2.Visible = False
                Me.lbl_start.Visible = False

            Case "登録番号", "出版年", "頁数", "大きさ", "本体価格", "受入金額", "除籍番号", "未点検回数"   'Text2が数字の場合
                Me.txt_Date3.Visible = False   'Date2を非表示にする
                Me.txt_start2.Visible = True
                Me.lbl_4.Visible = True
                Me.Panel2.Visible = True
                Me.cob_start2.Visible = False  'cons2を非表示にする
                Me.txt_start2.Width = 144
                Me.lbl_start.Visible = True

                Me.txt_start2.ImeMode = ImeMode.Off

            ' Date fields show txt_Date3 and hide txt_start2, which still takes width 144.
            Case "受入日", "除籍日", "不明日"                        'Text2が日付の場合
                Me.txt_Date3.Visible = True    'Date1を表示にする
                Me.txt_start2.Visible = False
                Me.lbl_4.Visible = True
                Me.Panel2.Visible = True
                Me.cob_start2.Visible = False  'cons2を非表示にする
                Me.txt_start2.Width = 144
                Me.lbl_start.Visible = True

                Me.txt_Date3.ImeMode = ImeMode.Off
            ' Coded fields show cob_start2 at width 200, the list requested from CreateComboItem
            ' with row 2's field name.
            Case "媒体種別", "出版社", "財源", "受入先", "保管場所", "不明本", "除籍本", "持ち出し禁止", "バーコード印刷済フラグ", "背ラベル印刷済フラグ", "不明理由", "除籍理由"                       'Text1がコンボボックスの場合
                Me.txt_Date3.Visible = False  'Date1を非表示にする
                Me.txt_start2.Visible = False  'Text1を非表示にする
                Me.Panel2.Visible = True
                Me.cob_start2.Visible = True   'cons1を表示にする
                Me.cob_start2.Width = 200
                Me.lbl_start.Visible = True

                '１段目のコンボボックスの選択により、２探目のコンボボックスを作成
                Call CreateComboItem(Me.cob_item2.Text, Me.cob_start2)
            ' The KatakanaHalf mode is assigned both before and after the layout changes; the end
            ' result is the same single mode.
            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ", "分類記号", "図書記号", "巻冊記号", "別置記号"        'Text2が半角カナの場合
                Me.txt_Date3.Visible = False   'Date2を非表示にする
                Me.txt_start2.Width = 234
                Me.txt_start2.Visible = True
                Me.txt_start2.ImeMode = ImeMode.KatakanaHalf
                Me.Panel2.Visible = True
                Me.lbl_4.Visible = False
                Me.cob_start2.Visible = False  'cons2を非表示にする
                Me.cob_start2.Width = 200
                Me.lbl_start.Visible = True

                Me.txt_start2.ImeMode = ImeMode.KatakanaHalf
            ' ISBN in row 2 uses the wide text box with IME off.
            Case "ISBN" 'Text2が番号（ISBN)の場合
                Me.txt_Date3.Visible = False   'Date2を非表示にする
                Me.txt_start2.Width = 234
                Me.txt_start2.Visible = True
                Me.Panel2.Visible = True
                Me.lbl_4.Visible = False
                Me.cob_start2.Visible = False  'cons2を非表示にする
                Me.cob_start2.Width = 200
                Me.lbl_start.Visible = True

                Me.txt_start2.ImeMode = ImeMode.Off
                Me.txt_start2.ImeMode = ImeMode.Off
            Case Else
                Me.txt_Date3.Visible = False   'Date2を非表示にする
                Me.txt_start2.Width = 234
                Me.txt_start2.Visible = True
                Me.Panel2.Visible = True
                Me.lbl_4.Visible = False
                Me.cob_start2.Visible = False  'cons2を非表示にする
                Me.cob_start2.Width = 200
                Me.lbl_start.Visible = True

                Me.txt_start2.ImeMode = ImeMode.Hiragana
        End Select
    End Sub
    '検索３段階目
    Private Sub cob_item3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cob_item3.SelectedIndexChanged
        ' Row 3 has no panel to toggle, and its Case Else also covers ISBN, so there ISBN gets
        ' Hiragana IME rather than the Off used in rows 1 and 2.
        Me.txt_start3.Clear()   'Textクリア
        Select Case Me.cob_item3.Text

            ' Clearing row 3 hides its inputs and lbl_6 and also the shared lbl_start, whatever
            ' rows 1 and 2 hold.
            Case "" '３段階目のセレクトボックス解除時（すべて非表示）
                Me.txt_Date5.Visible = False
                Me.txt_start3.Visible = False
                Me.cob_start3.Visible = False
                Me.lbl_6.Visible = False
                Me.lbl_start.Visible = False
            ' Numeric fields show txt_start3 at 144 with lbl_6 and IME off.
            Case "登録番号", "出版年", "頁数", "大きさ", "本体価格", "受入金額", "除籍番号", "未点検回数"   'Text3が数字の場合
                Me.txt_Date5.Visible = False   'Date2を非表示にする
                Me.txt_start3.Visible = True
                Me.lbl_6.Visible = True
                Me.cob_start3.Visible = False  'cons2を非表示にする
                Me.txt_start3.Width = 144
                Me.lbl_start.Visible = True

                Me.txt_start3.ImeMode = ImeMode.Off

            ' Date fields show txt_Date5 in place of the text box and turn its IME off.
            Case "受入日", "除籍日", "不明日"                        'Text3が日付の場合
                Me.txt_Date5.Visible = True    'Date1を表示にする
                Me.txt_start3.Visible = False
                Me.lbl_6.Visible = True
                Me.cob_start3.Visible = False  'cons2を非表示にする
                Me.txt_start3.Width = 144
                Me.lbl_start.Visible = True

                Me.txt_Date5.ImeMode = ImeMode.Off
            ' Coded fields show cob_start3 at width 200, passing row 3's field name to
            ' CreateComboItem.
            Case "媒体種別", "出版社", "財源", "受入先", "保管場所", "不明本", "除籍本", "持ち出し禁止", "バーコード印刷済フラグ", "背ラベル印刷済フラグ", "不明理由", "除籍理由"
                Me.txt_Date5.Visible = False  'Date1を非表示にする
                Me.txt_start3.Visible = False  'Text1を非表示にする
                Me.cob_start3.Visible = True   'cons1を表示にする
                Me.cob_start3.Width = 200
                Me.lbl_start.Visible = True

                '１段目のコンボボックスの選択により、２探目のコンボボックスを作成
                Me.CreateComboItem(Me.cob_item3.Text, Me.cob_start3)

            ' Half-width katakana IME with the wide 234 text box; lbl_6 is hidden here.
            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ", "分類記号", "図書記号", "巻冊記号", "別置記号"        'Text3が半角カナの場合
                Me.txt_Date5.Visible = False   'Date3を非表示にする
                Me.txt_start3.Width = 234
                Me.txt_start3.Visible = True
                Me.txt_start3.ImeMode = ImeMode.KatakanaHalf
                Me.lbl_6.Visible = False
                Me.cob_start3.Visible = False  'cons2を非表示にする
                Me.lbl_start.Visible = True
                Me.cob_start3.Width = 200

                Me.txt_start3.ImeMode = ImeMode.KatakanaHalf
            ' Every unlisted name, including ISBN, gets the wide text box and Hiragana IME.
            Case Else   'ISBN等
                Me.txt_Date5.Visible = False   'Date2を非表示にする
                Me.txt_start3.Width = 234
                Me.txt_start3.Visible = True
                Me.lbl_6.Visible = False
                Me.cob_start3.Visible = False  'cons2を非表示にする
                Me.lbl_start.Visible = True
                Me.cob_start3.Width = 200

                Me.txt_start3.ImeMode = ImeMode.Hiragana
        End Select
    End Sub
End Class

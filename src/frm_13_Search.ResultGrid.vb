Option Strict Off
Option Explicit On 

Imports System.Text
Imports System.Data.SqlClient
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports Insiders.Windows.Forms

Partial Public Class frm_13_Search
    Inherits System.Windows.Forms.Form

    'クエリのコネクション

#Region " Windows フォーム デザイナで生成されたコード "

#End Region

    '''************************************************************************
    '''* 機能    ： 検索結果を表示するdataGrid配置します
    '''* 引数    ： 第1引数　　：　String（SQL_Where） 
    '''* 戻り値  ： 成功の場合０を返す、失敗の場合１を返す
    '''************************************************************************
    Private Function CreateGrid_editingList(ByVal sWhere As String) As Long
        ' The connection is never opened here. SqlDataAdapter.Fill opens it when it is closed and
        ' closes it again afterwards.
        Dim objConn As New SqlConnection
        Dim SQLstr As String

        'テーブル作成
        tblSearch.Rows.Clear()
        ' The column layout is built only while the table has no columns. Later calls keep the
        ' layout and only lose the rows cleared above. From the second call on, tblSearch refers
        ' to dtSet's 検索 table (assigned further down), so that clear also stops Fill from
        ' appending to the previous result.
        If tblSearch.Columns.Count() = 0 Then
            tblSearch.Clear()                    'データの消去
            tblSearch.Columns.Clear()            'レイアウトの消去
            tblSearch.Columns.Add(New DataColumn("書名", GetType(String)))
            tblSearch.Columns.Add(New DataColumn("著者名", GetType(String)))
            tblSearch.Columns.Add(New DataColumn("出版社", GetType(String)))
            tblSearch.Columns.Add(New DataColumn("蔵書数", GetType(Long)))
            tblSearch.Columns.Add(New DataColumn("詳細", GetType(String)))
            tblSearch.Columns.Add(New DataColumn("ID", GetType(Long)))
            tblSearch.Columns.Add(New DataColumn("帯出禁止数", GetType(Long)))

        End If

        'SQL文作成
        SQLstr = "SELECT Ｔ＿図書詳細.書名, " & vbNewLine
        SQLstr = SQLstr & "Ｔ＿図書詳細.著者名, " & vbNewLine
        SQLstr = SQLstr & "Ｔ＿図書詳細.出版社, " & vbNewLine

        ' 詳細 is an image path chosen by nested IIF, where the first condition that holds wins. If
        ' 貸出可能冊数 > 0, the path is Zoom.bmp. Otherwise, if 貸出可能冊数 = 0 and 帯出禁止カウント > 0, it is
        ' Zoom_2.bmp. Otherwise, if 蔵書数 > 1 and 貸出冊数 > 0, it is Zoom_4.bmp. The 除籍/不明 flag tests
        ' come after these. For example, 貸出可能冊数 0, 帯出禁止カウント 0, 蔵書数 2 and 貸出冊数 2 gives Zoom_4.bmp.
        ' ImagePath is written straight into the SQL string literal in front of each file name.
        SQLstr = SQLstr & "(IIF(Ｑ＿貸出可能冊数.貸出可能冊数>0,'" & ImagePath & "Zoom.bmp',IIF(Ｑ＿貸出可能冊数.貸出可能冊数=0 AND Ｑ＿貸出可能冊数.帯出禁止カウント>0,'" & ImagePath & "Zoom_2.bmp',IIF(Ｑ＿貸出可能冊数.蔵書数>1 AND Ｑ＿貸出可能冊数.貸出冊数>0,'" & ImagePath & "Zoom_4.bmp',IIF(Ｔ＿図書.除籍フラグ= 1 AND Ｔ＿図書.不明図書フラグ= 0,'" & ImagePath & "Zoom_2.bmp',IIF(Ｔ＿図書.除籍フラグ= 0 AND Ｔ＿図書.不明図書フラグ= 1,'" & ImagePath & "Zoom_2.bmp',IIF(Ｑ＿貸出可能冊数.貸出可能冊数>0,'" & ImagePath & "Zoom.bmp',IIF(Ｑ＿貸出可能冊数.帯出禁止カウント>0 ,'" & ImagePath & "Zoom.bmp','" & ImagePath & "Zoom_4.bmp')))))))) AS 詳細, " & vbNewLine


        ' With Flg_Yoyaku = 1, an extra 予約 column holding a fixed image path sits between 詳細 and
        ' ID. Otherwise the query has no such column.
        If Flg_Yoyaku = 1 Then
            '予約あり
            SQLstr = SQLstr & "('" & ImagePath & "Zoom.jpg') AS 予約, " & vbNewLine
        End If
        SQLstr = SQLstr & "Ｔ＿図書詳細.ID, " & vbNewLine
        SQLstr = SQLstr & "Ｑ＿貸出可能冊数.帯出禁止カウント "

        ' These are INNER JOINs, so a book appears only if it has both a Ｔ＿図書詳細 row and a Ｑ＿貸出可能冊数
        ' row.
        SQLstr = SQLstr & "FROM (Ｔ＿図書 " & vbNewLine
        SQLstr = SQLstr & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID) " & vbNewLine
        SQLstr = SQLstr & "INNER JOIN Ｑ＿貸出可能冊数 ON Ｔ＿図書.ID = Ｑ＿貸出可能冊数.ID " & vbNewLine

        ' sWhere is raw SQL from the caller, normally the result of SqlWhere. The 除籍フラグ = 0 filter
        ' is always ANDed onto it, and a blank sWhere leaves that filter alone.
        If sWhere.Trim <> "" Then
            SQLstr = SQLstr & "WHERE " & sWhere & " AND T＿図書.除籍フラグ= 0 "

        Else

            SQLstr = SQLstr & "WHERE T＿図書.除籍フラグ= 0 "

        End If
        ' The GROUP BY names every column the SELECT uses, including those read only inside the
        ' IIF. One output row is returned per distinct combination of them.
        SQLstr = SQLstr & "GROUP BY "

        SQLstr = SQLstr & "Ｔ＿図書詳細.書名, " & vbNewLine
        SQLstr = SQLstr & "Ｔ＿図書詳細.著者名, " & vbNewLine
        SQLstr = SQLstr & "Ｔ＿図書詳細.出版社, " & vbNewLine
        SQLstr = SQLstr & "Ｔ＿図書詳細.ID, " & vbNewLine
        SQLstr = SQLstr & "Ｑ＿貸出可能冊数.帯出禁止カウント, "
        ' The kana columns are grouped on even though they are not selected.
        SQLstr = SQLstr & "Ｑ＿貸出可能冊数.貸出可能冊数, Ｑ＿貸出可能冊数.蔵書数, Ｑ＿貸出可能冊数.貸出冊数, Ｔ＿図書.除籍フラグ, Ｔ＿図書.不明図書フラグ, " & vbNewLine

        '検索高速化のため変更 12/12
        SQLstr = SQLstr & "Ｔ＿図書詳細.書名かな, " & vbNewLine
        SQLstr = SQLstr & "Ｔ＿図書詳細.著者名かな " & vbNewLine

        Try
            objConn.ConnectionString = Connection

            '検索テーブル作成
            Dim da As New SqlDataAdapter(SQLstr, objConn)
            ' Fill adds rows to the 検索 table of dtSet, and creates that table if it does not
            ' exist. Columns are matched by name, so 帯出禁止カウント from the query is separate from the
            ' 帯出禁止数 column defined above.
            da.Fill(dtSet, "検索")

            ' From here on, tblSearch points at the filled table. The next call clears and reuses
            ' it.
            tblSearch = dtSet.Tables("検索")

            'データグリッドにテーブルを表示
            Grid_Search.SetDataBinding(dtSet, "検索")

            If tblSearch.Rows.Count > 0 Then
                ' The caption shows the first row against the total. For example, 1234 rows gives
                ' "[ 1 / 1,234 ]".
                Grid_Search.CaptionText = "本のかず　-　[ 1 / " & Format((tblSearch.Rows.Count), "#,###") & " ]"
                ' Selects the current row so the first result is highlighted after binding.
                Grid_Search.Select(Grid_Search.CurrentCell.RowNumber)
            Else
                ' With no rows, the caption says なし and the user is told nothing matched. The
                ' function still returns 0 in this case.
                Grid_Search.CaptionText = "本のかず　-　[なし]"
                MsgBox("じょうけんにあう本は、ありません", vbOKOnly, "エラー")
            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "エラー")
            If objConn IsNot Nothing Then
                objConn.Close()
            End If   'クローズ（確実に）
            ' Only this path sets 1. Otherwise the result keeps Long's default of 0.
            CreateGrid_editingList = 1
        Finally
            If objConn IsNot Nothing Then
                objConn.Close()
            End If
        End Try


    End Function

    '''************************************************************************
    '''* 機能    ： 項目に合わせて検索文字の入力を制限します
    '''* 引数    ： 第1引数　　：　Object（sender） 
    '''*         ： 第2引数　　：　KeyPressEventArgs（e） 
    '''* 戻り値  ： なし
    '''************************************************************************
    Private Sub txt_start1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_start1.KeyPress

        '項目のコンボボックスにあわせて入力制限をする
        Dim SRen As String

        ' The limits follow the field named in cob_item1. KeyPress fires before the key reaches
        ' the box, so each byte count below is of the text without the pending key.
        SRen = cob_item1.Text

        If SRen = "登録番号" Then
            ' KeyChar is compared with one-character strings, so only half-width "0" to "9" and
            ' backspace get through. Every other key is dropped.
            If (e.KeyChar < "0" Or "9" < e.KeyChar) And e.KeyChar <> vbBack Then e.Handled = True '数字のみ
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            ' Lengths are in Shift_JIS bytes: a half-width character counts as 1 and a full-width
            ' one as 2. From 10 bytes up, the key is discarded and the text is cut back to its
            ' first 10 bytes. For example, with "1234567890" in the box and "1" pressed, the box
            ' stays "1234567890".
            If Enc.GetByteCount(Me.txt_start1.Text) > 9 Then
                e.Handled = True
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 10))
                ' Assigning Text moves the caret to the start. Setting it at the end keeps typing
                ' after the kept text.
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "受入日" Or SRen = "除籍日" Or SRen = "不明日" Then
            ' The slash is accepted alongside digits so a date can be typed with separators.
            If (e.KeyChar < "0" Or "9" < e.KeyChar) And e.KeyChar <> vbBack And e.KeyChar <> "/" Then e.Handled = True '数字のみ
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 9 Then
                ' Here the key is not marked handled, so the text is cut to 9 bytes and the key is
                ' then added. With "2024/01/01" in the box and "5" pressed, the result is
                ' "2024/01/05".
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 9))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "書名" Or SRen = "副書名" Or SRen = "叢書名" Then
            ' The IME mode set during one key press affects the keys typed after it.
            Me.txt_start1.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 254 Then
                Dim sCut As String = Me.txt_start1.Text
                ' Characters are dropped one at a time from the end until the text fits in 254
                ' bytes, so the cut falls between characters.
                Do While Enc.GetByteCount(sCut) > 254
                    sCut = sCut.Substring(0, sCut.Length - 1)
                Loop
                Me.txt_start1.Text = sCut
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "著者名" Then
            Me.txt_start1.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 254 Then
                Dim sCut As String = Me.txt_start1.Text
                Do While Enc.GetByteCount(sCut) > 254
                    sCut = sCut.Substring(0, sCut.Length - 1)
                Loop
                Me.txt_start1.Text = sCut
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "書名ヨミ" Or SRen = "副書名ヨミ" Or SRen = "叢書名ヨミ" Then
            Me.txt_start1.ImeMode = System.Windows.Forms.ImeMode.KatakanaHalf
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 254 Then
                ' The reading fields are cut at a fixed byte count rather than by the character
                ' loop used for titles.
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 254))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "著者名ヨミ" Then
            Me.txt_start1.ImeMode = System.Windows.Forms.ImeMode.KatakanaHalf
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 254 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 254))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "出版年" Then
            If (e.KeyChar < "0" Or "9" < e.KeyChar) And e.KeyChar <> vbBack Then e.Handled = True    '数字のみ
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            ' The box is cut to 3 bytes before the pending digit is added, so it holds at most 4
            ' digits. With "1234" in the box and "5" pressed, it becomes "1235".
            If Enc.GetByteCount(Me.txt_start1.Text) > 3 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 3))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "頁数" Then
            If (e.KeyChar < "0" Or "9" < e.KeyChar) And e.KeyChar <> vbBack Then e.Handled = True    '数字のみ
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 49 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 49))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "大きさ" Then
            ' 大きさ accepts any key and only limits length.
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 49 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 49))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "本体価格" Or SRen = "受入金額" Then
            ' Price fields take digits only, and the cut to 6 bytes lets a seventh typed digit
            ' land after it.
            If (e.KeyChar < "0" Or "9" < e.KeyChar) And e.KeyChar <> vbBack Then e.Handled = True    '数字のみ
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 6 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 6))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "ISBN" Then
            ' ISBN accepts any key and is limited by bytes only.
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 14 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 14))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "MARC_NO" Then
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 254 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 254))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "内容" Or SRen = "件名" Then
            Me.txt_start1.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 499 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 499))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "備考" Or SRen = "付記" Then
            ' 備考 and 付記 switch to hiragana input but keep only a 6-byte prefix when the box is
            ' over that.
            Me.txt_start1.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 6 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 6))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "除籍番号" Then
            ' 除籍番号 takes digits only. The box is cut to 7 bytes before the pending key is added.
            If (e.KeyChar < "0" Or "9" < e.KeyChar) And e.KeyChar <> vbBack Then e.Handled = True    '数字のみ
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 7 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 7))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "除籍理由" Or SRen = "不明理由" Or SRen = "任意項目" Or SRen = "キーワード" Then
            ' These free-text fields switch to hiragana and are cut at 254 bytes.
            Me.txt_start1.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 254 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 254))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        ElseIf SRen = "未点検回数" Then
            ' 未点検回数 takes digits only and is cut to 6 bytes before the pending key.
            If (e.KeyChar < "0" Or "9" < e.KeyChar) And e.KeyChar <> vbBack Then e.Handled = True    '数字のみ
            Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
            If Enc.GetByteCount(Me.txt_start1.Text) > 6 Then
                Me.txt_start1.Text = New String(Enc.GetChars(Enc.GetBytes(Me.txt_start1.Text), 0, 6))
                Me.txt_start1.SelectionStart = Len(Me.txt_start1.Text)
            End If
        End If

    End Sub

End Class

Imports System.Xml
Imports System.Math
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic

Partial Public Class frm_14_Search
    Inherits System.Windows.Forms.Form

    ' ISBN-13 コード＆チェックディジットの作成
    '                                                 2007.07.03

    Private Function ISBN_13(ByVal Moto As String) As String

        ' Code1 to Code4 are the four hyphen-separated groups of the result. They are cut from
        ' fixed positions of the 12-digit body: characters 0–2, 3, 4–9 and 10–11.
        Dim Code1 As String                 'ISBNの１グループ目
        Dim Code2 As String                 'ISBNの２グループ目
        Dim Code3 As String                 'ISBNの３グループ目
        Dim Code4 As String                 'ISBNの４グループ目
        ' TTL_1 and TTL_2 are the weighted sums of the odd-position and even-position digits.
        ' TTL_3 holds their total as text, so that its last character can be taken as a digit.
        Dim TTL_1 As Integer
        Dim TTL_2 As Integer
        Dim TTL_3 As String
        Dim Checkdijit As String
        ' Stock1 to Stock12 each hold one of the first twelve digits, read from left to right.
        Dim Stock1 As Integer
        Dim Stock2 As Integer
        Dim Stock3 As Integer
        Dim Stock4 As Integer
        Dim Stock5 As Integer
        Dim Stock6 As Integer
        Dim Stock7 As Integer
        Dim Stock8 As Integer
        Dim Stock9 As Integer
        Dim Stock10 As Integer
        Dim Stock11 As Integer
        Dim Stock12 As Integer
        '
        '   数字でない場合は入力エラー（そのままの文字で検索する）
        '
        If Not RegularExpressions.Regex.IsMatch(Moto, "^[0-9]+$") Then
            ' Any non-digit, including a hyphen, fails the pattern, and so does an empty string.
            ' The caller then gets Moto back unchanged, so the search runs on the text exactly as
            ' typed.
            MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
            Return Moto
        End If
        '
        '   12桁でない場合 頭に"978"を付ける。
        '
        If VB.Len(Moto) <> 12 Then
            ' Any length other than 12 gets the 978 prefix. A 10-digit input becomes 13 digits,
            ' but only the first 12 are read below, so its tenth digit is dropped and a new check
            ' digit is computed. An input shorter than 9 digits is still under 12 after the
            ' prefix, and the Substring calls below then throw.
            Moto = "978" & Moto
        End If
        '
        '   取得したISBNコードの１桁目から１２桁目を分解する。
        '
        Stock1 = CType(Moto.Substring(0, 1), Integer)
        Stock2 = CType(Moto.Substring(1, 1), Integer)
        Stock3 = CType(Moto.Substring(2, 1), Integer)
        Stock4 = CType(Moto.Substring(3, 1), Integer)
        Stock5 = CType(Moto.Substring(4, 1), Integer)
        Stock6 = CType(Moto.Substring(5, 1), Integer)
        Stock7 = CType(Moto.Substring(6, 1), Integer)
        Stock8 = CType(Moto.Substring(7, 1), Integer)
        Stock9 = CType(Moto.Substring(8, 1), Integer)
        Stock10 = CType(Moto.Substring(9, 1), Integer)
        Stock11 = CType(Moto.Substring(10, 1), Integer)
        Stock12 = CType(Moto.Substring(11, 1), Integer)
        '
        '   計算する。
        '
        TTL_1 = Stock1 + Stock3 + Stock5 + Stock7 + Stock9 + Stock11
        ' Odd positions carry weight 1 and even positions weight 3. For 978123456789 the odd
        ' digits sum to 37 and the even digits to 32. TTL_2 becomes 96 and the total is 133.
        TTL_1 = TTL_1 * 1
        '
        TTL_2 = Stock2 + Stock4 + Stock6 + Stock8 + Stock10 + Stock12
        TTL_2 = TTL_2 * 3
        '
        TTL_3 = CType(TTL_1 + TTL_2, String)
        '
        If TTL_3.Length = 1 Then
            ' Only the last decimal digit of the total is kept, which is the total modulo 10. With
            ' twelve digits the total is at most 216, so TTL_3 has one to three characters. A
            ' total of 133 gives 3.
            Checkdijit = TTL_3
        ElseIf TTL_3.Length = 2 Then
            Checkdijit = TTL_3.Substring(1, 1)
        ElseIf TTL_3.Length = 3 Then
            Checkdijit = TTL_3.Substring(2, 1)
        ElseIf TTL_3.Length = 4 Then
            Checkdijit = TTL_3.Substring(3, 1)
        ElseIf TTL_3.Length = 5 Then
            Checkdijit = TTL_3.Substring(4, 1)
        End If
        '
        If CType(Checkdijit, Double) <> CType("0", Double) Then
            ' The check digit is 10 minus that last digit. A last digit of 0 stays 0 rather than
            ' becoming 10. For 133 the check digit is 10 − 3 = 7.
            Checkdijit = CType(10 - CType(Checkdijit, Double), String)
        Else
            Checkdijit = CType(0, String)         '2009.05.15
        End If
        '
        Code1 = Moto.Substring(0, 3)
        ' For 978123456789 the groups are 978, 1, 234567 and 89, so the function returns
        ' 978-1-234567-89-7.
        Code2 = Moto.Substring(3, 1)
        Code3 = Moto.Substring(4, 6)
        Code4 = Moto.Substring(10, 2)
        '
        Return Code1 & "-" & Code2 & "-" & Code3 & "-" & Code4 & "-" & Checkdijit
        '
    End Function

    'Toushokensaku
    Private Function CreateGrid_editingList(ByVal sWhere As String) As Long
        '
        CreateGrid_editingList = 0
        '
        '
        Dim cn As New SqlConnection
        ' Da fills the 検索 table of dtSet from the query built below. The function's own return
        ' value is set to 0 at the start and nowhere else. Its real result is the rebound grid and
        ' its caption.
        Dim Da As SqlDataAdapter

        '
        '   登録対象図書がデータベース側に登録されているか検索する。
        '
        ' The grid lets go of its table before the table is cleared and refilled: a bound grid moves
        ' its current cell to rows that are gone, and Mono's grid then stays locked. The selected rows
        ' are let go first, while they still exist: Mono's grid keeps their numbers through the
        ' rebinding, and the next click or arrow key would look them up among fewer rows.
        For row As Integer = 0 To tblSearch.Rows.Count - 1
            Me.Grid_Search.UnSelect(row)
        Next
        Me.Grid_Search.SetDataBinding(Nothing, "")
        ' Fill appends rows to the 検索 table of dtSet, so the old rows are removed first.
        ' Rows.Clear keeps the columns.
        tblSearch.Rows.Clear()

        ' Because the columns survive Rows.Clear, this branch runs only while tblSearch has no
        ' columns at all. Unlike CreateTable, it defines no 貸出可能冊数 column and no 予約 column.
        If tblSearch.Columns.Count = 0 Then
            tblSearch.Clear()
            tblSearch.Columns.Clear()
            tblSearch.Columns.Add(New DataColumn("書名", GetType(String)))
            tblSearch.Columns.Add(New DataColumn("著者名", GetType(String)))
            tblSearch.Columns.Add(New DataColumn("出版社", GetType(String)))
            tblSearch.Columns.Add(New DataColumn("蔵書数", GetType(Long)))
            tblSearch.Columns.Add(New DataColumn("詳細", GetType(String)))
            tblSearch.Columns.Add(New DataColumn("ID", GetType(Long)))
            tblSearch.Columns.Add(New DataColumn("帯出禁止数", GetType(Long)))
        End If

        Dim strSQL As String

        strSQL = "SELECT Ｔ＿図書詳細.書名, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.著者名, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.出版社, " & vbCrLf

        ' The 詳細 icon is chosen by eight nested CASE expressions, tested from top to bottom, and
        ' the first true test wins. The available count is 貸出可能冊数 minus 生徒番号. A null 生徒番号, as when
        ' no Ｔ＿個人別読書実績 row matches, counts as 0. For example, 貸出可能冊数 = 2 with a null 生徒番号 gives 2
        ' > 0 and therefore Zoom.bmp.
        strSQL = strSQL & "(CASE WHEN [貸出可能冊数]-IsNull([生徒番号],0)>0 THEN "
        strSQL = strSQL & "('" & ImagePath & "Zoom.bmp') ELSE "

        ' When the count is 0 and 帯出禁止カウント > 0, 除籍カウント decides the icon. Above 0 it gives
        ' Zoom_2.bmp here; otherwise the next test gives Zoom_3.bmp. The cell handler refuses a
        ' reservation for both icons.
        strSQL = strSQL & "(CASE WHEN [貸出可能冊数]-IsNull([生徒番号],0)=0 And Ｑ＿貸出可能冊数.帯出禁止カウント>0 And Ｑ＿貸出可能冊数.除籍カウント>0 THEN " & vbCrLf
        strSQL = strSQL & "('" & ImagePath & "Zoom_2.bmp') ELSE " & vbCrLf

        strSQL = strSQL & "(CASE WHEN [貸出可能冊数]-IsNull([生徒番号],0)=0 AND Ｑ＿貸出可能冊数.帯出禁止カウント>0 THEN "
        strSQL = strSQL & "('" & ImagePath & "Zoom_3.bmp') ELSE "

        ' The cell handler treats Zoom_4.bmp apart from the refused icons Zoom_1, Zoom_2 and
        ' Zoom_3. Zoom.bmp falls to the handler branch that opens the reservation dialog directly.
        strSQL = strSQL & "(CASE WHEN Ｑ＿貸出可能冊数.蔵書数>1 AND Ｑ＿貸出可能冊数.貸出冊数>0 THEN "
        strSQL = strSQL & "('" & ImagePath & "Zoom_4.bmp') ELSE "

        strSQL = strSQL & "(CASE WHEN Ｔ＿図書.除籍フラグ=1 AND Ｔ＿図書.不明図書フラグ=0 THEN "
        strSQL = strSQL & "('" & ImagePath & "Zoom_2.bmp') ELSE "

        strSQL = strSQL & "(CASE WHEN Ｔ＿図書.除籍フラグ=0 AND Ｔ＿図書.不明図書フラグ=1 THEN "
        strSQL = strSQL & "('" & ImagePath & "Zoom_2.bmp') ELSE "

        strSQL = strSQL & "(CASE WHEN [貸出可能冊数]-IsNull([生徒番号],0)>0 THEN "
        strSQL = strSQL & "('" & ImagePath & "Zoom.bmp') ELSE "

        strSQL = strSQL & "(CASE WHEN Ｑ＿貸出可能冊数.帯出禁止カウント>0 THEN "
        strSQL = strSQL & "('" & ImagePath & "Zoom.bmp') ELSE "
        strSQL = strSQL & "('" & ImagePath & "Zoom_4.bmp')"
        ' Eight CASE expressions are opened above, so eight END keywords close them here. Adding
        ' or removing a branch must change this count.
        strSQL = strSQL & "end)end)end)end)end)end)end)end) AS 詳細," & vbCrLf

        ' 予約 is selected only under the same flag that makes CreateStyle add the 予約 column style.
        ' Selecting it moves ID from index 4 to index 5. That is why the detail dialog reads
        ' Item(5) or Item(4) depending on this flag.
        If Flg_Yoyaku = 1 Then
            strSQL = strSQL & "('" & ImagePath & "Zoom.jpg') AS 予約, " & vbCrLf
        End If

        strSQL = strSQL & "Ｔ＿図書詳細.ID, " & vbCrLf
        strSQL = strSQL & "Ｑ＿貸出可能冊数.帯出禁止カウント "

        ' The LEFT JOINs keep every Ｔ＿図書 row, even when no detail, count or reading record
        ' matches. Unmatched columns come back null. Comparisons on null are not true, so such
        ' rows fall through the icon tests.
        strSQL = strSQL & "FROM ((Ｔ＿図書 " & vbCrLf
        strSQL = strSQL & "LEFT JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID) " & vbCrLf
        strSQL = strSQL & "LEFT JOIN Ｑ＿貸出可能冊数 ON Ｔ＿図書.ID = Ｑ＿貸出可能冊数.ID) " & vbCrLf
        strSQL = strSQL & "LEFT JOIN Ｔ＿個人別読書実績 ON Ｔ＿図書.ID = Ｔ＿個人別読書実績.登録番号 " & vbCrLf

        If sWhere.Trim <> "" Then
            ' sWhere is wrapped in parentheses so that an OR inside it stays within the caller's
            ' condition. For example, A OR B becomes (A OR B) AND the two flag tests, not A OR (B
            ' AND the flag tests). Both branches exclude missing and removed books.
            strSQL = strSQL & "WHERE (" & sWhere & ") AND T＿図書.不明図書フラグ=0 AND T＿図書.除籍フラグ=0 "
        Else
            strSQL = strSQL & "WHERE T＿図書.不明図書フラグ=0 AND T＿図書.除籍フラグ=0 "
        End If

        ' Every column that the select list reads outside an aggregate is grouped, including
        ' columns used only inside the CASE tests. Because 生徒番号 is grouped, a book whose reading
        ' records carry several distinct 生徒番号 values gives one row per value.
        strSQL = strSQL & "GROUP BY "
        strSQL = strSQL & "Ｔ＿図書詳細.書名, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.著者名, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.出版社, " & vbCrLf

        strSQL = strSQL & "Ｑ＿貸出可能冊数.蔵書数, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.ID, " & vbCrLf

        strSQL = strSQL & "Ｑ＿貸出可能冊数.帯出禁止カウント, "

        strSQL = strSQL & "Ｑ＿貸出可能冊数.貸出可能冊数, " & vbCrLf

        strSQL = strSQL & "Ｑ＿貸出可能冊数.貸出冊数, " & vbCrLf
        strSQL = strSQL & "Ｑ＿貸出可能冊数.不明カウント, " & vbCrLf
        strSQL = strSQL & "Ｑ＿貸出可能冊数.除籍カウント, " & vbCrLf
        strSQL = strSQL & "Ｔ＿個人別読書実績.生徒番号, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書.除籍フラグ," & vbCrLf
        strSQL = strSQL & "Ｔ＿図書.不明図書フラグ," & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.書名かな, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.著者名かな " & vbCrLf


        '
        '
        Dim intloop As Integer
        Dim strBuf As String
        '
        '
        If System.IO.File.Exists(KensakuFILENAME) = True Then
            '
            intloop = 1
            '
            Dim rdr As New XmlTextReader(KensakuFILENAME)
            rdr.XmlResolver = Nothing
            '
            Do While rdr.Read
                ' ReadString returns the element's text and leaves the reader on the end tag. The
                ' next Read moves past that tag, so each Personal1 element is counted once.
                Dim strNode As String = rdr.LocalName
                '
                If strNode = "Personal1" Then
                    '
                    strBuf = rdr.ReadString()
                    ' Each value follows the Ｔ＿図書詳細. prefix, so it must name a column of that
                    ' table, optionally followed by ASC or DESC. For example, two elements 書名かな
                    ' and 著者名かな give ORDER BY Ｔ＿図書詳細.書名かな,Ｔ＿図書詳細.著者名かな.
                    If intloop = 1 Then
                        strSQL = strSQL & "ORDER BY Ｔ＿図書詳細." & strBuf
                        intloop = intloop + 1
                    Else
                        strSQL = strSQL & ",Ｔ＿図書詳細." & strBuf
                        intloop = intloop + 1
                    End If
                    '
                End If
            Loop
            rdr.Close()
        End If
        '
        Try
            ' Fill opens the connection itself when it is closed, and closes it again when it is
            ' done.
            cn.ConnectionString = Connection            '接続文字をセット
            Da = New SqlDataAdapter(strSQL, cn)
            Da.Fill(dtSet, "検索")

            ' From here on, tblSearch and dtSet.Tables("検索") are the same table. The next call's
            ' Rows.Clear relies on this to empty the table that Fill appends to.
            tblSearch = dtSet.Tables("検索")

            ' The results come through another view. AllowNew is turned off there too, or Mono's grid edits
            ' a new-row line on entering an empty grid.
            CType(CType(Me.BindingContext(dtSet, "検索"), CurrencyManager).List, DataView).AllowNew = False
            '
            Me.Grid_Search.SetDataBinding(dtSet, "検索")
            '
            If tblSearch.Rows.Count > 0 Then
                ' The caption starts at row 1. For 1234 rows it reads [ 1 / 1,234 ]. The #,###
                ' format of 0 gives an empty string, and the Else branch avoids that by showing
                ' 未登録 instead.
                Grid_Search.CaptionText = "蔵書検索　-　[ 1 / " & Format(tblSearch.Rows.Count, "#,###") & " ]"
                Grid_Search.Select(Grid_Search.CurrentCell.RowNumber)
            Else
                Grid_Search.CaptionText = "蔵書検索　-　[未登録]"

                MsgBox("条件に該当する本は、ありません", MsgBoxStyle.OkOnly, "エラー")

            End If


        Catch ex As Exception
            ' When the query fails, the grid stays unbound from the earlier
            ' SetDataBinding(Nothing). It shows no rows until a later search succeeds.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "エラー")
            If Not cn Is Nothing Then
                cn.Close()
            End If
        Finally
            ' Close raises no error on a connection that is already closed, so it can run in both
            ' Catch and Finally.
            If Not cn Is Nothing Then
                cn.Close()
            End If

        End Try


    End Function

    'Toushokensaku
    Private Sub txt_start1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_start1.KeyPress
        Dim Bytelen1 As System.Text.Encoding
        Dim Bytelen2 As System.Text.Encoding
        Dim Bytelen3 As System.Text.Encoding
        Dim Bytelen4 As System.Text.Encoding
        Dim Bytelen5 As System.Text.Encoding
        Dim Bytelen6 As System.Text.Encoding
        Dim Bytelen7 As System.Text.Encoding
        Dim Bytelen8 As System.Text.Encoding
        Dim Bytelen9 As System.Text.Encoding
        Dim Bytelen10 As System.Text.Encoding
        Dim Bytelen11 As System.Text.Encoding
        Dim Bytelen12 As System.Text.Encoding
        Dim Bytelen13 As System.Text.Encoding

        Dim str_item As String

        ' The field chosen in cob_item1 decides which keys txt_start1 accepts and how many
        ' Shift_JIS bytes it keeps. KeyPress runs before the key reaches the box, so every byte
        ' count below measures the text without the pressed key. Setting e.Handled drops the key.
        str_item = cob_item1.Text

        Select Case str_item
            Case "登録番号"
                If ((e.KeyChar < "0") Or (e.KeyChar > "9")) And (e.KeyChar <> ControlChars.Back) Then
                    e.Handled = True
                End If
                '
                Bytelen1 = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' Each half-width digit takes one byte in Shift_JIS. At 10 bytes or more, every
                ' key except Backspace is refused and the text is cut to its first 10 bytes. The
                ' number therefore stays at most 10 digits; with 1234567890 shown, an eleventh
                ' digit is refused.
                If Bytelen1.GetByteCount(txt_start1.Text) > 9 Then

                    If e.KeyChar <> ControlChars.Back Then e.Handled = True
                    '
                    txt_start1.Text = New String(Bytelen1.GetChars(Bytelen1.GetBytes(txt_start1.Text), 0, 10))

                    ' Replacing Text moves the caret to the start. Moving it back to the end keeps
                    ' the pressed key, and any later typing, at the end.
                    txt_start1.SelectionStart = Len(txt_start1.Text)

                End If

            ' Each field in this list is handled by exactly one of the If blocks below. A field
            ' named in neither Case gets no key filter and no length limit.
            Case "書名", "副書名", "叢書名", "著者名", "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ", "出版年", _
                 "頁数", "大きさ", "本体価格", "受入金額", "ISBN", "MARC_NO", "受入日", "除籍日", _
                 "内容", "備考", "付記", "件名", "除籍番号", "除籍理由", "不明日", "不明理由", "任意項目", "キーワード", "未点検回数"

                If str_item = "受入日" Or str_item = "除籍日" Or str_item = "不明日" Then

                    ' The three date fields also accept /. Above 9 bytes the text is cut to 9. The
                    ' key is not refused here, so it is added after the cut, and the box holds at
                    ' most 10 characters.
                    If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> ControlChars.Back) And (e.KeyChar <> "/") Then
                        e.Handled = True
                    End If

                    Bytelen13 = System.Text.Encoding.GetEncoding("Shift_Jis")
                    If Bytelen13.GetByteCount(txt_start1.Text) > 9 Then

                        txt_start1.Text = New String(Bytelen13.GetChars(Bytelen13.GetBytes(txt_start1.Text), 0, 9))

                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If


                    Exit Sub
                End If

                '-------------------------------------------------------------
                If str_item = "書名" Or str_item = "副書名" Or str_item = "叢書名" Or str_item = "著者名" Then

                    ' Hiragana input is set again on every key press for these fields. The text is
                    ' shortened one character at a time until it fits in 254 bytes, so a two-byte
                    ' character is never split. The pressed key is added after the cut.
                    txt_start1.ImeMode = System.Windows.Forms.ImeMode.Hiragana

                    Bytelen2 = System.Text.Encoding.GetEncoding("Shift_Jis")

                    If Bytelen2.GetByteCount(txt_start1.Text) > 254 Then

                        Dim cut As String = txt_start1.Text
                        Do While Bytelen2.GetByteCount(cut) > 254
                            cut = cut.Substring(0, cut.Length - 1)
                        Loop
                        txt_start1.Text = cut
                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If


                    Exit Sub

                End If

                If str_item = "書名ヨミ" Or str_item = "副書名ヨミ" Or str_item = "叢書名ヨミ" Or str_item = "著者名ヨミ" Then

                    ' Half-width katakana take one byte each in Shift_JIS. For readings typed in
                    ' half-width katakana, the 254-byte cut is therefore 254 characters.
                    txt_start1.ImeMode = System.Windows.Forms.ImeMode.KatakanaHalf

                    Bytelen3 = System.Text.Encoding.GetEncoding("Shift_Jis")

                    If Bytelen3.GetByteCount(txt_start1.Text) > 254 Then

                        txt_start1.Text = New String(Bytelen3.GetChars(Bytelen3.GetBytes(txt_start1.Text), 0, 254))
                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If
                    '-------------------------------------------------------------
                    '
                    Exit Sub

                End If

                If str_item = "出版年" Then

                    If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> ControlChars.Back) Then
                        e.Handled = True
                    End If

                    Bytelen4 = System.Text.Encoding.GetEncoding("Shift_Jis")
                    ' A year longer than 3 bytes is cut back to 3 and then the pressed digit is
                    ' added, so at most 4 digits remain. With 1234 shown, typing 5 leaves 1235.
                    If Bytelen4.GetByteCount(txt_start1.Text) > 3 Then

                        txt_start1.Text = New String(Bytelen4.GetChars(Bytelen4.GetBytes(txt_start1.Text), 0, 3))
                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If


                    Exit Sub
                End If

                If str_item = "頁数" Then

                    If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> ControlChars.Back) Then
                        e.Handled = True
                    End If

                    Bytelen5 = System.Text.Encoding.GetEncoding("Shift_Jis")
                    ' The text is cut to 49 bytes before the pressed digit is added. 大きさ below
                    ' uses the same limit but has no digit filter.
                    If Bytelen5.GetByteCount(txt_start1.Text) > 49 Then

                        txt_start1.Text = New String(Bytelen5.GetChars(Bytelen5.GetBytes(txt_start1.Text), 0, 49))

                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If

                    Exit Sub
                End If

                If str_item = "大きさ" Then

                    Bytelen6 = System.Text.Encoding.GetEncoding("Shift_Jis")
                    If Bytelen6.GetByteCount(txt_start1.Text) > 49 Then

                        txt_start1.Text = New String(Bytelen6.GetChars(Bytelen6.GetBytes(txt_start1.Text), 0, 49))

                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If

                    Exit Sub
                End If

                If str_item = "本体価格" Or str_item = "受入金額" Then

                    If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> ControlChars.Back) Then
                        e.Handled = True
                    End If

                    Bytelen7 = System.Text.Encoding.GetEncoding("Shift_Jis")
                    ' Both amounts take digits only and keep at most 6 bytes before the key is
                    ' added, so they hold at most 7 digits.
                    If Bytelen7.GetByteCount(txt_start1.Text) > 6 Then

                        txt_start1.Text = New String(Bytelen7.GetChars(Bytelen7.GetBytes(txt_start1.Text), 0, 6))

                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If

                    Exit Sub

                End If

                If str_item = "ISBN" Then


                    Bytelen8 = System.Text.Encoding.GetEncoding("Shift_Jis")
                    ' No key filter applies here, so hyphens can be typed. The text is cut to 14
                    ' bytes before the key is added.
                    If Bytelen8.GetByteCount(txt_start1.Text) > 14 Then

                        txt_start1.Text = New String(Bytelen8.GetChars(Bytelen8.GetBytes(txt_start1.Text), 0, 14))

                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If

                    Exit Sub

                End If

                If str_item = "MARC_NO" Then

                    Bytelen9 = System.Text.Encoding.GetEncoding("Shift_Jis")
                    If Bytelen9.GetByteCount(txt_start1.Text) > 254 Then

                        txt_start1.Text = New String(Bytelen9.GetChars(Bytelen9.GetBytes(txt_start1.Text), 0, 254))

                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If

                    Exit Sub
                End If

                '-------------------------------------------------------------
                If str_item = "内容" Or str_item = "件名" Then

                    txt_start1.ImeMode = System.Windows.Forms.ImeMode.Hiragana

                    Bytelen10 = System.Text.Encoding.GetEncoding("Shift_Jis")

                    ' 内容 and 件名 allow 499 bytes, which is room for 249 full-width characters.
                    If Bytelen10.GetByteCount(txt_start1.Text) > 499 Then

                        txt_start1.Text = New String(Bytelen10.GetChars(Bytelen10.GetBytes(txt_start1.Text), 0, 499))
                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If
                    '
                    Exit Sub

                End If

                If str_item = "備考" Or str_item = "付記" Then

                    txt_start1.ImeMode = System.Windows.Forms.ImeMode.Hiragana

                    Bytelen11 = System.Text.Encoding.GetEncoding("Shift_Jis")

                    ' 備考 and 付記 keep only 6 bytes before the key is added, which is three
                    ' full-width characters.
                    If Bytelen11.GetByteCount(txt_start1.Text) > 6 Then

                        txt_start1.Text = New String(Bytelen11.GetChars(Bytelen11.GetBytes(txt_start1.Text), 0, 6))
                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If
                    '
                    Exit Sub

                End If

                If str_item = "除籍番号" Then

                    If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> ControlChars.Back) Then
                        e.Handled = True
                    End If

                    Bytelen12 = System.Text.Encoding.GetEncoding("Shift_Jis")

                    ' 除籍番号 takes digits only and keeps 7 bytes before the key, so it holds at most
                    ' 8 digits.
                    If Bytelen12.GetByteCount(txt_start1.Text) > 7 Then

                        txt_start1.Text = New String(Bytelen12.GetChars(Bytelen12.GetBytes(txt_start1.Text), 0, 7))
                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If

                    Exit Sub

                End If

                If str_item = "除籍理由" Or str_item = "不明理由" Or str_item = "任意項目" Or str_item = "キーワード" Then

                    txt_start1.ImeMode = System.Windows.Forms.ImeMode.Hiragana

                    Bytelen2 = System.Text.Encoding.GetEncoding("Shift_Jis")

                    ' These four free-text fields share the Hiragana input and the 254-byte limit
                    ' of the title fields. Here, though, the cut is made on bytes through GetChars
                    ' rather than one character at a time.
                    If Bytelen2.GetByteCount(txt_start1.Text) > 254 Then

                        txt_start1.Text = New String(Bytelen2.GetChars(Bytelen2.GetBytes(txt_start1.Text), 0, 254))
                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If
                    '
                    Exit Sub

                End If

                If str_item = "未点検回数" Then

                    If (e.KeyChar < "0" Or e.KeyChar > "9") And (e.KeyChar <> ControlChars.Back) Then
                        e.Handled = True
                    End If

                    Bytelen4 = System.Text.Encoding.GetEncoding("Shift_Jis")

                    ' 未点検回数 takes digits only and keeps 6 bytes before the key is added, so it
                    ' holds at most 7 digits.
                    If Bytelen4.GetByteCount(txt_start1.Text) > 6 Then

                        txt_start1.Text = New String(Bytelen4.GetChars(Bytelen4.GetBytes(txt_start1.Text), 0, 6))
                        txt_start1.SelectionStart = Len(txt_start1.Text)


                    End If

                End If
        End Select


    End Sub

End Class

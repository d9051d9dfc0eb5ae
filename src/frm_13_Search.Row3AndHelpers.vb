' Validates and trims the third search-criterion text box according to the field chosen in
' cob_item3, converting input to half-width and measuring length in Shift_JIS bytes with the
' IsHalf and IsFull helpers. The rest moves focus between the three criterion rows on Enter,
' clears the criteria and reruns the search through Set_SQL, and rebuilds the grid caption from
' tblSearch. It also holds small SQL Server lookups that build queries by concatenation, open a
' fresh connection on each call and close it in Finally. Set_SQL fills tblSearch before the
' caption code reads tblSearch and Grid_Search, so the search must run first. The count helpers
' take their book from the current grid row through ID_Syousai.
Option Strict Off
Option Explicit On 
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class frm_13_Search
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs after txt_start3 loses focus and passes validation, and the branch is picked by the
    ''' text of cob_item3, so an item not listed here leaves the text untouched. A branch may first
    ''' narrow full-width input, then check the format, then cut the text to a length in Shift_JIS
    ''' bytes, where a half-width character takes one byte and a full-width one takes two.
    ''' </summary>
    Private Sub txt_start3_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txt_start3.Validated

        Select Case cob_item3.Text

            Case "登録番号"
                ' IsHalf returns False for an empty string, so empty text also goes through
                ' StrConv here. The conversion turns full-width digits such as "１２３" into "123"
                ' before IsNumeric sees them.
                If Not IsHalf(txt_start3.Text) _
                Then
                    txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                End If

                If Len(txt_start3.Text) > 0 Then
                    ' A bad value only shows a message and returns focus to the box. The text is
                    ' kept, and the length cut below still runs.
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", 0, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If

                Dim f1 As Encoding
                f1 = Encoding.GetEncoding("Shift_Jis")
                ' Text over 9 bytes keeps only its first 10 bytes, decoded back into characters.
                ' For example, "123456789012" is 12 bytes and becomes "1234567890". Text of
                ' exactly 10 bytes is left as it is.
                If f1.GetByteCount(txt_start3.Text) > 9 Then
                    txt_start3.Text = New String(f1.GetChars(f1.GetBytes(txt_start3.Text), 0, 10))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "受入日", "除籍日", "不明日"

                If Not IsHalf(txt_start3.Text) _
                Then
                    txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                End If

                If Len(txt_start3.Text) > 0 Then
                    ' IsDate accepts any string the current culture can parse as a date. The three
                    ' date fields share this check and the cut below.
                    If Not IsDate(txt_start3.Text) Then
                        MsgBox("入力形式が違います", 0, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim f33 As Encoding
                f33 = Encoding.GetEncoding("Shift_Jis")
                ' Uses the same byte rule as 登録番号: text over 9 bytes keeps its first 10 bytes.
                If f33.GetByteCount(txt_start3.Text) > 9 Then
                    txt_start3.Text = New String(f33.GetChars(f33.GetBytes(txt_start3.Text), 0, 10))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
                Exit Sub

            Case "書名", "副書名", "叢書名", "著者名"
                Dim f4 As Encoding
                f4 = Encoding.GetEncoding("Shift_Jis")
                ' Removes one character at a time instead of cutting bytes, so a two-byte
                ' character is never split. For example, 130 full-width characters take 260 bytes;
                ' the loop removes three of them and stops at 127 characters, or 254 bytes. Text
                ' of exactly 255 bytes enters this branch but the loop leaves it unchanged.
                If f4.GetByteCount(txt_start3.Text) > 254 Then
                    Dim sCut As String = txt_start3.Text
                    Do While f4.GetByteCount(sCut) > 255
                        sCut = sCut.Substring(0, sCut.Length - 1)
                    Loop
                    txt_start3.Text = sCut
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

                Exit Sub


            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ"

                ' Switches the input method of this box to katakana for further typing. This
                ' method never switches it back.
                txt_start3.ImeMode = System.Windows.Forms.ImeMode.Katakana
                If Not IsHalf(txt_start3.Text) _
                Then
                    ' Converts to katakana first and then to half-width, so reading fields end up
                    ' in half-width katakana.
                    txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Katakana)
                    txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                End If

                Dim f5 As Encoding
                f5 = Encoding.GetEncoding("Shift_Jis")
                ' A byte cut: text over 254 bytes keeps its first 255 bytes.
                If f5.GetByteCount(txt_start3.Text) > 254 Then
                    txt_start3.Text = New String(f5.GetChars(f5.GetBytes(txt_start3.Text), 0, 255))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

                Exit Sub


            Case "出版年"

                ' Narrowing and the number check run only when something was entered. The
                ' four-byte cut below always runs, so "12345" becomes "1234".
                If Len(txt_start3.Text) > 0 Then
                    If Not IsHalf(txt_start3.Text) _
                    Then
                        txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                    End If

                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", 0, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim f78 As Encoding
                f78 = Encoding.GetEncoding("Shift_Jis")
                If f78.GetByteCount(txt_start3.Text) > 3 Then
                    txt_start3.Text = New String(f78.GetChars(f78.GetBytes(txt_start3.Text), 0, 4))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "頁数"
                ' Unlike the other numeric fields, this text is not narrowed before IsNumeric sees
                ' it.
                If Len(txt_start3.Text) > 0 Then
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", 0, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim f9 As Encoding
                f9 = Encoding.GetEncoding("Shift_Jis")
                ' Text over 49 bytes keeps its first 50 bytes. 大きさ, 備考 and 付記 use the same 50-byte
                ' limit.
                If f9.GetByteCount(txt_start3.Text) > 49 Then
                    txt_start3.Text = New String(f9.GetChars(f9.GetBytes(txt_start3.Text), 0, 50))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "大きさ"

                Dim f10 As Encoding
                f10 = Encoding.GetEncoding("Shift_Jis")
                If f10.GetByteCount(txt_start3.Text) > 49 Then
                    txt_start3.Text = New String(f10.GetChars(f10.GetBytes(txt_start3.Text), 0, 50))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "本体価格", "受入金額"

                If Not IsHalf(txt_start3.Text) _
                Then
                    txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                End If

                If Len(txt_start3.Text) > 0 Then
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", 0, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim g As Encoding
                g = Encoding.GetEncoding("Shift_Jis")
                ' Amounts keep at most 7 bytes, so "12345678" becomes "1234567". 未点検回数 uses the
                ' same limit.
                If g.GetByteCount(txt_start3.Text) > 6 Then
                    txt_start3.Text = New String(g.GetChars(g.GetBytes(txt_start3.Text), 0, 7))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If


            Case "ISBN"

                Dim f11 As Encoding
                f11 = Encoding.GetEncoding("Shift_Jis")
                ' ISBN text is neither narrowed nor checked. It is only cut to 15 bytes once it
                ' passes 14.
                If f11.GetByteCount(txt_start3.Text) > 14 Then
                    txt_start3.Text = New String(f11.GetChars(f11.GetBytes(txt_start3.Text), 0, 15))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "MARC_NO"
                If Not IsHalf(txt_start3.Text) _
                Then
                    txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                End If
                Dim f2 As Encoding
                f2 = Encoding.GetEncoding("Shift_Jis")
                ' MARC_NO is narrowed but not checked for digits, then cut to 255 bytes.
                If f2.GetByteCount(txt_start3.Text) > 254 Then
                    txt_start3.Text = New String(f2.GetChars(f2.GetBytes(txt_start3.Text), 0, 255))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "内容", "件名"
                Dim f6 As Encoding
                f6 = Encoding.GetEncoding("Shift_Jis")
                ' Here the threshold and the kept length are both 499, so text of 500 bytes or
                ' more shrinks to 499 bytes.
                If f6.GetByteCount(txt_start3.Text) > 499 Then
                    txt_start3.Text = New String(f6.GetChars(f6.GetBytes(txt_start3.Text), 0, 499))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If
            Case "備考", "付記"
                Dim f7 As Encoding
                f7 = Encoding.GetEncoding("Shift_Jis")
                If f7.GetByteCount(txt_start3.Text) > 49 Then
                    txt_start3.Text = New String(f7.GetChars(f7.GetBytes(txt_start3.Text), 0, 50))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "除籍番号"
                If Not IsHalf(txt_start3.Text) _
                Then
                    txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                End If

                If Len(txt_start3.Text) > 0 Then
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", 0, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim f77 As Encoding
                f77 = Encoding.GetEncoding("Shift_Jis")
                ' Withdrawal numbers keep at most 8 bytes, so "123456789" becomes "12345678".
                If f77.GetByteCount(txt_start3.Text) > 7 Then
                    txt_start3.Text = New String(f77.GetChars(f77.GetBytes(txt_start3.Text), 0, 8))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "除籍理由", "不明理由", "任意項目", "キーワード"
                Dim f8 As Encoding
                f8 = Encoding.GetEncoding("Shift_Jis")
                ' Applies the same 255-byte cut as MARC_NO, with no conversion first.
                If f8.GetByteCount(txt_start3.Text) > 254 Then
                    txt_start3.Text = New String(f8.GetChars(f8.GetBytes(txt_start3.Text), 0, 255))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

                Exit Sub

            Case "未点検回数"
                If Not IsHalf(txt_start3.Text) _
                Then
                    txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                End If

                If Len(txt_start3.Text) > 0 Then
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", 0, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim h As Encoding
                h = Encoding.GetEncoding("Shift_Jis")
                If h.GetByteCount(txt_start3.Text) > 6 Then
                    txt_start3.Text = New String(h.GetChars(h.GetBytes(txt_start3.Text), 0, 7))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

        End Select


    End Sub

    ''' <summary>
    ''' Reports whether every character of Value takes one byte in Shift_JIS. It tests the
    ''' characters one by one with Mid and stops at the first two-byte character. An empty string
    ''' skips the loop and returns the default False, so the Validated branches narrow empty text as
    ''' well.
    ''' </summary>
    Private Function IsHalf(ByVal Value As String) As Boolean

        Dim Buff As Encoding
        Dim i As Long
        Dim BiteSize As Long
        Buff = Encoding.GetEncoding("Shift_Jis")

        If Len(Value) = 0 Then
        Else
            For i = 1 To Len(Value)
                BiteSize =
                Buff.GetByteCount(Mid(Value, CInt(i), 1))
                If BiteSize = 2 _
                Then
                    IsHalf = False
                    Exit Function
                End If
            Next
            IsHalf = True 'このファンクションの戻り値です。
        End If
    End Function

    ''' <summary>
    ''' Mirrors IsHalf: it returns True only when every character takes two bytes in Shift_JIS,
    ''' stops at the first one-byte character, and returns False for an empty string. Mixed text
    ''' such as "Ａb" is False here and in IsHalf.
    ''' </summary>
    Private Function IsFull(ByVal Value As String) As Boolean

        Dim Buff As Encoding
        Dim i As Long
        Dim BiteSize As Long
        Buff = Encoding.GetEncoding("Shift_Jis")

        If Len(Value) = 0 Then
        Else
            For i = 1 To Len(Value)
                BiteSize =
                Buff.GetByteCount(Mid(Value, CInt(i), 1))
                If BiteSize = 1 _
                Then
                    IsFull = False
                    Exit Function
                End If
            Next
            IsFull = True 'このファンクションの戻り値です。
        End If
    End Function
    ''' <summary>
    ''' Reruns the search through Set_SQL. The function sets no return value.
    ''' </summary>
    Private Function Narabikae()
        Call Set_SQL()
    End Function
    ''' <summary>
    ''' Turns Enter into a move to the next tab-stop control, searching nested controls and wrapping
    ''' at the end. Marking the key handled keeps the Enter character from reaching the control.
    ''' </summary>
    Private Sub frm_14_Search_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = Chr(Keys.Enter) Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub


    ''' <summary>
    ''' Empties every criterion field and the three date boxes and hides the per-row inputs. It then
    ''' reruns the search with the cleared criteria and rebuilds the grid caption, showing the wait
    ''' cursor while the work runs.
    ''' </summary>
    Private Sub but_Clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Clear.Click
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor


        'クリア処理
        tblSearch.Clear()
        txt_Syomei.Text = ""
        txt_Tyosyamei.Text = ""
        txt_Naiyou.Text = ""
        txt_start1.Text = ""
        txt_start2.Text = " "
        txt_start3.Text = ""

        cob_start1.Text = ""
        cob_start2.Text = ""
        cob_start3.Text = ""

        cob_item1.Text = ""
        cob_item2.Text = ""
        cob_item3.Text = ""

        txt_Date1.Text = ""
        txt_Date3.Text = ""
        txt_Date5.Text = ""


        ' With these boxes hidden, the cob_item KeyDown handlers find no visible value input, so
        ' they do not move focus on Enter.
        txt_start1.Visible = False
        txt_start2.Visible = False
        txt_start3.Visible = False

        cob_start1.Visible = False
        cob_start2.Visible = False
        cob_start3.Visible = False

        txt_Date1.Visible = False
        txt_Date3.Visible = False
        txt_Date5.Visible = False

        '検索
        Call Set_SQL()


        '＊＊＊＊＊＊＊＊＊　スクロールバー＆タイトル行の表示変更　＊＊＊＊＊＊＊＊＊＊
        If tblSearch.Rows.Count = 0 Then
            '件数なし
            Grid_Search.CaptionText = "本のかず" & "　-　" & "[なし]"

        Else
            '“前行”と選択を解除
            Grid_Search.Select(0)

            Dim Cur As Integer
            ' Reads back the row the grid treats as current after row 0 is selected, and lastRow
            ' keeps that row. The caption shows it one-based with thousands separators, followed
            ' by that row's first column. For example, row 0 of 1234 rows gives "[ 1 / 1,234 ]".
            Cur = Grid_Search.CurrentCell.RowNumber

            Grid_Search.Select(Cur)
            lastRow = Cur

            'スクロールバー＆タイトル行表示
            Grid_Search.CaptionText = "本のかず" & "　-　" & "[ " & Format(Grid_Search.CurrentCell.RowNumber + 1, "#,###") & " / " & Format(tblSearch.Rows.Count, "#,###") & " ] " & Me.tblSearch.Rows(lastRow).Item(0)

        End If

        Me.Cursor = System.Windows.Forms.Cursors.Arrow

    End Sub


    ''' <summary>
    ''' Enter on the item combo jumps to whichever value input of row 1 is visible, and the text box
    ''' wins over the combo. When neither is visible, the key is left unhandled.
    ''' </summary>
    Private Sub cob_item1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_item1.KeyDown

        If e.KeyCode = Keys.Enter Then
            If txt_start1.Visible = True Then
                txt_start1.Focus()
                e.Handled = True

            ElseIf cob_start1.Visible = True Then
                cob_start1.Focus()
                e.Handled = True


            End If
        End If

    End Sub
    '検索項目２
    Private Sub cob_item2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_item2.KeyDown


        ' Applies the same rule to row 2: the visible text box first, then the visible combo.
        If e.KeyCode = Keys.Enter Then
            If txt_start2.Visible = True Then
                txt_start2.Focus()
                e.Handled = True

            ElseIf cob_start2.Visible = True Then
                cob_start2.Focus()
                e.Handled = True

            End If

        End If



    End Sub

    Private Sub cob_item3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_item3.KeyDown

        ' Applies the same rule to row 3.
        If e.KeyCode = Keys.Enter Then
            If txt_start3.Visible = True Then
                txt_start3.Focus()
                e.Handled = True

            ElseIf cob_start3.Visible = True Then
                cob_start3.Focus()
                e.Handled = True


            End If
        End If

    End Sub

    ''' <summary>
    ''' Enter in a row's value combo moves to the next row's item combo, so focus cycles from row 1
    ''' to row 2 to row 3.
    ''' </summary>
    Private Sub cob_start1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_start1.KeyDown
        If e.KeyCode = Keys.Enter Then
            cob_item2.Focus()
            e.Handled = True
        End If
    End Sub

    Private Sub cob_start2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_start2.KeyDown
        If e.KeyCode = Keys.Enter Then
            cob_item3.Focus()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Closes the cycle by returning focus to the first row's item combo.
    ''' </summary>
    Private Sub cob_start3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_start3.KeyDown
        If e.KeyCode = Keys.Enter Then
            cob_item1.Focus()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True when Ｔ＿図書詳細 has a row with this ID whose 帯出禁止フラグ is set. The result is judged
    ''' by HasRows alone, and no value is read. The ID is written into the SQL text with CStr, so
    ''' its string form is what the query compares.
    ''' </summary>
    Private Function Kintai(ByVal IN_BOOK_ID As Double) As Boolean
        Dim str_Sql As String

        Dim SelConnect As New SqlConnection
        Dim SelCommand As New SqlCommand	'変数使うときは必ず初期化が必要

        Dim Reader As SqlDataReader

        str_Sql = "SELECT ID, "
        str_Sql = str_Sql + "帯出禁止フラグ "
        str_Sql = str_Sql + "FROM Ｔ＿図書詳細 "
        str_Sql = str_Sql + "WHERE 帯出禁止フラグ = TRUE AND "
        str_Sql = str_Sql + "ID = " & CStr(IN_BOOK_ID)


        ' Connection setup and execution share one Try. If Open fails, Reader stays Nothing, which
        ' is why the cleanup checks it before closing.
        Try
            '接続オブジェクトを開く
            SelConnect.ConnectionString = Connection
            SelCommand.Connection = SelConnect
            'SQL文字
            SelCommand.CommandText = str_Sql

            'データベースをオープン
            SelConnect.Open()

            'データリーダーのオープンデータリーダーを取得
            Reader = SelCommand.ExecuteReader

            'データーがある場合
            If Reader.HasRows Then
                '帯出禁止
                Return True
            Else
                'データリーダーを次の行に移動、データリーダーの1ページ目を参照します。
                Reader.Read()
                Return False
            End If

        Catch e As System.Exception

            If Not Reader Is Nothing Then Reader.Close()
            If Not SelConnect Is Nothing Then SelConnect.Close()
            ' Closes the reader and connection, then rethrows the same exception with its stack
            ' intact. Finally runs afterwards too, and closing these objects a second time does no
            ' harm.
            Throw
        Finally

            ' Also runs after either Return, so the connection is released on every exit path.
            If Not Reader Is Nothing Then Reader.Close()
            If Not SelConnect Is Nothing Then SelConnect.Close()

        End Try

    End Function

    'Ｔ＿図書 から 登録番号に対応する ID を取得する関数
    Private Function ID_Syousai(ByVal BookCode As Integer) As Integer
        ' Looks up the ID of the book whose 登録番号 equals BookCode, skipping withdrawn and missing
        ' copies. It returns 0 when no row matches and the first row's ID when several match. With
        ' Option Strict Off, the field value is converted to Integer on return.
        Dim str_Sql As String

        Dim SelConnect As New SqlConnection
        Dim SelCommand As New SqlCommand   '変数使うときは必ず初期化が必要

        Dim Reader As SqlDataReader

        '＜＜ＳＱＬの連結文作成＞＞
        str_Sql = "SELECT  Ｔ＿図書.登録番号, Ｔ＿図書.ID "
        str_Sql = str_Sql + "FROM Ｔ＿図書 "
        str_Sql = str_Sql + "WHERE Ｔ＿図書.登録番号=" & CStr(BookCode) & " "
        str_Sql = str_Sql + "AND Ｔ＿図書.除籍フラグ= 0 "
        str_Sql = str_Sql + "AND Ｔ＿図書.不明図書フラグ= 0"

        Try
            '接続オブジェクトを開く
            SelConnect.ConnectionString = Connection
            SelCommand.Connection = SelConnect

            'SQL文字
            SelCommand.CommandText = str_Sql

            'データベースをオープン
            SelConnect.Open()

            'データリーダーのオープンデータリーダーを取得
            Reader = SelCommand.ExecuteReader

            'データーが無い場合
            If Reader.HasRows = False Then
                Return 0
            End If

            'データリーダーを次の行に移動、データリーダーの1ページ目を参照します。
            Reader.Read()

            Return Reader("ID")

        Catch e As System.Exception

            If Not Reader Is Nothing Then Reader.Close()
            If Not SelConnect Is Nothing Then SelConnect.Close()
            Throw
        Finally

            If Not Reader Is Nothing Then Reader.Close()
            If Not SelConnect Is Nothing Then SelConnect.Close()

        End Try


    End Function

    '貸出中の冊数をカウントする関数
    Private Function Kasidasi_Count(ByVal BookCode As Integer) As Integer
        ' Counts loan rows still marked out (貸出中フラグ = 1) for every active copy that shares the ID
        ' of the book in the grid's current row. The join is on 登録番号, so a copy with several open
        ' loan rows is counted once per row.
        Dim str_Sql As String

        Dim SelConnect As New SqlConnection
        Dim SelCommand As New SqlCommand	'変数使うときは必ず初期化が必要

        Dim Reader As SqlDataReader

        '＜＜＜ ＳＱＬの連結文を作成します ＞＞＞
        str_Sql = "SELECT Count(T＿貸出.登録番号) AS 登録番号のカウント "
        str_Sql = str_Sql + "FROM T＿貸出 INNER JOIN Ｔ＿図書 ON T＿貸出.登録番号 = Ｔ＿図書.登録番号 "
        ' The book comes from column 0 of the current grid row through ID_Syousai, which opens and
        ' closes its own connection before this query runs. If it returns 0, the query filters on
        ' ID 0.
        str_Sql = str_Sql + "WHERE Ｔ＿図書.ID=" & CStr(ID_Syousai(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(0))) & " "
        str_Sql = str_Sql + "AND Ｔ＿図書.除籍フラグ= 0 AND Ｔ＿図書.不明図書フラグ= 0 AND T＿貸出.貸出中フラグ= 1"


        Try
            '接続オブジェクトを開く
            SelConnect.ConnectionString = Connection
            SelCommand.Connection = SelConnect

            'SQL文字
            SelCommand.CommandText = str_Sql

            'データベースをオープン
            SelConnect.Open()

            'データリーダーのオープン
            Reader = SelCommand.ExecuteReader

            'データリーダーがない場合
            If Reader.HasRows = False Then
                Return 0
            End If

            'データリーダーを次の行に移動
            'データリーダーの1ページ目を選択
            Reader.Read()

            ' The count arrives under the column alias 登録番号のカウント and is converted to Integer on
            ' return.
            Return Reader("登録番号のカウント")

        Catch e As System.Exception

            If Not Reader Is Nothing Then Reader.Close()
            If Not SelConnect Is Nothing Then SelConnect.Close()
            Throw
        Finally

            If Not Reader Is Nothing Then Reader.Close()
            If Not SelConnect Is Nothing Then SelConnect.Close()

        End Try

    End Function

    'Ｔ＿図書 から カウントする関数
    Private Function Count(ByVal BookCode As Integer) As Integer
        ' Counts the active Ｔ＿図書 rows that share the ID of the current grid row's book, excluding
        ' withdrawn and missing ones. For example, an ID with three active 登録番号 gives 3. A return
        ' of -1 signals that no row came back, which is distinct from a count of 0.
        Dim str_Sql As String

        Dim SelConnect As New SqlConnection
        Dim SelCommand As New SqlCommand	'変数使うときは必ず初期化が必要

        Dim Reader As SqlDataReader

        '＜＜＜ ＳＱＬの連結文を作成します ＞＞＞
        str_Sql = "SELECT Count(Ｔ＿図書.登録番号) AS 登録番号のカウント "
        str_Sql = str_Sql + "FROM Ｔ＿図書 "
        ' Gets the ID the same way as Kasidasi_Count: from column 0 of the current grid row
        ' through ID_Syousai.
        str_Sql = str_Sql + "WHERE Ｔ＿図書.ID=" & CStr(ID_Syousai(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(0))) & " "
        str_Sql = str_Sql + "AND Ｔ＿図書.除籍フラグ= 0 "
        str_Sql = str_Sql + "AND Ｔ＿図書.不明図書フラグ= 0 "

        Try
            '接続オブジェクトを開く
            SelConnect.ConnectionString = Connection
            SelCommand.Connection = SelConnect

            'SQL文字
            SelCommand.CommandText = str_Sql

            'データベースをオープン
            SelConnect.Open()

            'データリーダーのオープン
            Reader = SelCommand.ExecuteReader

            'データリーダーがない場合
            If Reader.HasRows = False Then
                Return -1
            End If

            'データリーダーを次の行に移動
            'データリーダーの1ページ目を選択
            Reader.Read()

            Return Reader("登録番号のカウント")

        Catch e As System.Exception

            If Not Reader Is Nothing Then Reader.Close()
            If Not SelConnect Is Nothing Then SelConnect.Close()
            Throw
        Finally

            If Not Reader Is Nothing Then Reader.Close()
            If Not SelConnect Is Nothing Then SelConnect.Close()

        End Try

    End Function


    Private Sub Grid_Search_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Grid_Search.MouseUp

    End Sub

    ''' <summary>
    ''' Runs the search with the current criteria and rebuilds the caption. Unlike but_Clear_Click,
    ''' it does not select row 0 first and keeps whatever row the grid holds as current.
    ''' </summary>
    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

        Call Set_SQL()
        '＊＊＊＊＊＊＊＊＊　スクロールバー＆タイトル行の表示変更　＊＊＊＊＊＊＊＊＊＊
        If tblSearch.Rows.Count = 0 Then
            '件数なし
            Grid_Search.CaptionText = "本のかず" & "　-　" & "[なし]"


        Else
            ' Highlights the row that is current after Set_SQL refilled tblSearch, before its
            ' number is read back for lastRow and the caption.
            Grid_Search.Select(Grid_Search.CurrentCell.RowNumber)

            '“前行”と選択を解除
            Dim Cur As Integer
            Cur = Grid_Search.CurrentCell.RowNumber

            Grid_Search.Select(Cur)
            lastRow = Cur

            'スクロールバー＆タイトル行表示
            Grid_Search.CaptionText = "本のかず" & "　-　" & "[ " & Format(Grid_Search.CurrentCell.RowNumber + 1, "#,###") & " / " & Format(tblSearch.Rows.Count, "#,###") & " ] " & Me.tblSearch.Rows(lastRow).Item(0)

        End If


        Me.Cursor = System.Windows.Forms.Cursors.Arrow
    End Sub


    ''' <summary>
    ''' Fills the form title, group caption, two labels and LOCAL_MSG with hiragana texts. Slots 8
    ''' to 11 hold relative bitmap paths, which resolve against the working directory. The slots are
    ''' fixed positions, so changing an index changes which text that slot supplies.
    ''' </summary>
    Private Sub Local_Msg_Set()
        Me.Text = "けんさく"
        grp_Search.Text = "じょうけんをにゅうりょくしてください。"

        LOCAL_MSG(0) = "を　ふくむ　本をさがしました。"
        LOCAL_MSG(1) = "さつ"

        LOCAL_MSG(2) = "本の" & "なまえ"    '本の名前
        LOCAL_MSG(3) = "かいた" & "ひと"    '書いた人
        LOCAL_MSG(4) = "しゅっぱん" & "しゃ" '出版社
        LOCAL_MSG(5) = "よやく"            '予約
        LOCAL_MSG(6) = "ないよう"          '内容
        LOCAL_MSG(7) = "本の" & "ばんごう" '本の番号
        LOCAL_MSG(8) = "BITMAP\YES.BMP"
        LOCAL_MSG(9) = "BITMAP\NO1.BMP"
        LOCAL_MSG(10) = "BITMAP\NO2.BMP"
        LOCAL_MSG(11) = "BITMAP\NO3.BMP"
        LOCAL_MSG(12) = "本を" & "しらべています"
        LOCAL_MSG(13) = "しょりちゅう．．．．しばらくおまちください"

        Label2.Text = ":" & "かしだし" & "できます"
        Label4.Text = ":" & "かしだし" & "ちゅう"

    End Sub

End Class

' Handles the third search-criterion row of a book search form and the helpers around it. After
' txt_start3 is validated, the item chosen in cob_item3 decides how its text is turned into
' half-width, checked as a number or date, and cut to a Shift_JIS byte limit. IsHalf decides
' whether that width conversion runs. Enter-key handlers pass focus from each item combo to its
' visible input and then to the next row, wrapping from row three back to row one. The clear and
' rerun handlers call Set_SQL and rebuild the grid caption from tblSearch and lastRow, while the
' SqlClient query helpers each open and close their own connection.
Imports Insiders.Windows.Forms
Imports VBReport
Imports System.Text
Imports System.Data.OleDb

Partial Public Class frm_14_Search
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs after validation has succeeded, so the text is rewritten in place rather than blocking
    ''' the focus change. A failed format check shows a message and refocuses the box, but the byte
    ''' cut further down in the same case still runs. Every limit counts Shift_JIS bytes, where a
    ''' full-width character takes 2 and a half-width one takes 1.
    ''' </summary>
    Private Sub txt_start3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_start3.Validated

        ' Only the listed item names are handled; any other cob_item3 text leaves txt_start3
        ' untouched.
        Select Case cob_item3.Text

            Case "登録番号"
                ' IsHalf returns False for an empty string, so StrConv also runs on empty text and
                ' leaves it empty. For "12３" the full-width 3 makes IsHalf False, and Narrow turns
                ' the text into "123" before IsNumeric sees it.
                If Not IsHalf(txt_start3.Text) Then txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                If Len(txt_start3.Text) > 0 Then
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        ' Focus puts the caret back in the box after the message, and the value
                        ' stays as typed so the user can correct it.
                        txt_start3.Focus()
                    End If
                End If
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' Text of 10 or more bytes is replaced by its first 10 bytes decoded back. For
                ' example, twelve half-width digits (12 bytes) become the first ten digits, and
                ' SelectionStart then puts the caret at the end.
                If enc.GetByteCount(txt_start3.Text) > 9 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 10))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            ' The three date items follow the same flow as the number item but test with IsDate,
            ' so any form IsDate accepts under the current culture passes. The 10-byte cut fits a
            ' yyyy/MM/dd string exactly.
            Case "受入日", "除籍日", "不明日"
                If Not IsHalf(txt_start3.Text) Then txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                If Len(txt_start3.Text) > 0 Then
                    If Not IsDate(txt_start3.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 9 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 10))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            ' Title and author items get no width conversion or format check, only a byte cap.
            Case "書名", "副書名", "叢書名", "著者名"
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 254 Then
                    Dim cut As String = txt_start3.Text
                    ' Removes one character at a time from the end until the text fits in 255
                    ' bytes, so a 2-byte character is never split. For example, 130 full-width
                    ' characters (260 bytes) lose three, leaving 127 characters and 254 bytes.
                    Do While enc.GetByteCount(cut) > 255
                        cut = cut.Substring(0, cut.Length - 1)
                    Loop
                    txt_start3.Text = cut
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "書名ヨミ", "副書名ヨミ", "叢書名ヨミ", "著者名ヨミ"
                ' Reading items switch the IME to katakana for further typing. Then, unless the
                ' text is already all half-width, hiragana is turned into katakana and everything
                ' into half-width, so "ほん" becomes "ﾎﾝ" before the 255-byte cut.
                txt_start3.ImeMode = ImeMode.Katakana
                If Not IsHalf(txt_start3.Text) Then
                    txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Katakana)
                    txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                End If
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 254 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 255))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "出版年"
                ' Unlike the other numeric items, the width conversion here runs only on non-empty
                ' text. The value is then capped at 4 bytes, so "12345" becomes "1234".
                If Len(txt_start3.Text) > 0 Then
                    If Not IsHalf(txt_start3.Text) Then txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 3 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 4))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "頁数"
                ' Page counts get no Narrow conversion before IsNumeric, and their 50-byte cap is
                ' wider than that of any other item checked with IsNumeric.
                If Len(txt_start3.Text) > 0 Then
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 49 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 50))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "大きさ"
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 49 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 50))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            ' Both money items keep at most 7 bytes, so an 8-digit value such as 12345678 becomes
            ' 1234567 after the message has been shown.
            Case "本体価格", "受入金額"
                If Not IsHalf(txt_start3.Text) Then txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                If Len(txt_start3.Text) > 0 Then
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 6 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 7))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            ' ISBN text is neither converted nor checked, only capped at 15 bytes.
            Case "ISBN"
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 14 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 15))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "MARC_NO"
                ' MARC_NO is turned into half-width but is not checked as a number, then capped at
                ' 255 bytes.
                If Not IsHalf(txt_start3.Text) Then txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 254 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 255))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "内容", "件名"
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' Text of 500 bytes or more is cut to its first 499 bytes. In every other case the
                ' cut length is one more than the threshold in the If.
                If enc.GetByteCount(txt_start3.Text) > 499 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 499))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "備考", "付記"
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 49 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 50))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "除籍番号"
                If Not IsHalf(txt_start3.Text) Then txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                If Len(txt_start3.Text) > 0 Then
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' Text of 8 or more bytes keeps its first 8 bytes, after the same half-width and
                ' numeric handling as the registration number.
                If enc.GetByteCount(txt_start3.Text) > 7 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 8))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "除籍理由", "不明理由", "任意項目", "キーワード"
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 254 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 255))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

            Case "未点検回数"
                ' Same flow as the money items, including the 7-byte cap.
                If Not IsHalf(txt_start3.Text) Then txt_start3.Text = StrConv(txt_start3.Text, VbStrConv.Narrow)
                If Len(txt_start3.Text) > 0 Then
                    If Not IsNumeric(txt_start3.Text) Then
                        MsgBox("入力形式が違います", MsgBoxStyle.OkOnly, "入力エラー")
                        txt_start3.Focus()
                    End If
                End If
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
                If enc.GetByteCount(txt_start3.Text) > 6 Then
                    txt_start3.Text = New String(enc.GetChars(enc.GetBytes(txt_start3.Text), 0, 7))
                    txt_start3.SelectionStart = Len(txt_start3.Text)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Tells whether no character of Value takes 2 Shift_JIS bytes, checking one character at a
    ''' time with Mid and returning False at the first 2-byte one. An empty string reaches End
    ''' Function with no Return, so the Boolean default, False, comes back.
    ''' </summary>
    Private Function IsHalf(ByVal Value As String) As Boolean

        Dim i As Long

        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")

        If Len(Value) = 0 Then

        Else

            For i = 1 To Len(Value)

                'バイト数 2 だったら、すなわち全角だったら、False をリターンする。
                If enc.GetByteCount(Mid(Value, i, 1)) = 2 Then
                    Return False
                End If

            Next

            '半角だったら
            Return True

        End If


    End Function

    ''' <summary>
    ''' The mirror of IsHalf: True only when no character encodes to a single Shift_JIS byte, so
    ''' "ＡＢ" gives True and "Ａb" gives False. Empty input also gives the default False.
    ''' </summary>
    Private Function IsFull(ByVal Value As String) As Boolean

        Dim i As Long

        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")

        If Len(Value) = 0 Then

        Else

            For i = 1 To Len(Value)

                'バイト数 1 だったら、すなわち半角だったら、False をリターンする。
                If enc.GetByteCount(Mid(Value, i, 1)) = 1 Then
                    Return False
                End If

            Next

            '全角だったら
            Return True

        End If


    End Function

    ''' <summary>
    ''' Only delegates to Set_SQL. It declares no return type and assigns no result, so a caller
    ''' gets Nothing.
    ''' </summary>
    Private Function Narabikae()
        Set_SQL()

    End Function

    ''' <summary>
    ''' When the form gets Enter, focus moves forward to the next tab stop, descending into
    ''' containers and wrapping after the last control. Setting Handled keeps the Enter character
    ''' from reaching the control.
    ''' </summary>
    Private Sub frm_14_Search_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If (e.KeyChar = ChrW(Keys.Enter)) Then
            '[Enter]
            '[Tab]キーをシミュレート
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            '標準動作を取り消し
            e.Handled = (True)
        End If

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Empties every criterion text box, combo and date box, then hides the input controls. It then
    ''' reruns Set_SQL and rebuilds the caption the same way Button1_Click_1 does, with a wait
    ''' cursor shown in between.
    ''' </summary>
    Private Sub but_Clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Me.Cursor = Cursors.WaitCursor

        tblSearch.Clear()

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


        ' While these inputs are hidden, Enter in a cob_item combo leaves focus where it is,
        ' because its KeyDown handler finds neither input Visible.
        txt_start1.Visible = False
        txt_start2.Visible = False
        txt_start3.Visible = False

        cob_start1.Visible = False
        cob_start2.Visible = False
        cob_start3.Visible = False

        txt_Date1.Visible = False
        txt_Date3.Visible = False
        txt_Date5.Visible = False

        Set_SQL()

        ' After Set_SQL, an empty tblSearch gets the caption for no registered books; otherwise
        ' the caption shows the current position and the total.
        If (tblSearch.Rows.Count = 0) Then
            Grid_Search.CaptionText = "蔵書数　-　" + "[未登録]"

        Else
            Dim Rows As Integer

            '全ての行の選択を解除
            Grid_Search.Select(0)

            ' The row number is read back from the current cell after the selection. lastRow keeps
            ' it, and the caption's final part uses column 0 of that row.
            Rows = Grid_Search.CurrentCell.RowNumber
            Grid_Search.Select(Rows)

            lastRow = Rows

            ' For example, current row index 4 with 1,234 rows gives "[ 5 / 1,234 ] " followed by
            ' column 0 of row lastRow; "#,###" adds the thousands separators.
            Grid_Search.CaptionText = "蔵書数　-　" + "[ " & Format(Grid_Search.CurrentCell.RowNumber + 1, "#,###") & " / " & Format(tblSearch.Rows.Count, "#,###") & " ] " & tblSearch.Rows(lastRow).Item(0)

        End If

        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Enter jumps from the item combo to whichever row-1 input is visible, the text box first. If
    ''' neither is visible, e.Handled stays False.
    ''' </summary>
    Private Sub cob_item1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_item1.KeyDown

        If (e.KeyCode = Keys.Enter) Then
            If Me.txt_start1.Visible = True Then
                Me.txt_start1.Focus()
                e.Handled = (True)
            ElseIf Me.cob_start1.Visible = True Then
                Me.cob_start1.Focus()
                e.Handled = (True)
            End If

        End If

    End Sub

    Private Sub cob_item2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_item2.KeyDown

        If (e.KeyCode = Keys.Enter) Then

            If Me.txt_start2.Visible = True Then
                Me.txt_start2.Focus()
                e.Handled = (True)
            ElseIf Me.cob_start2.Visible = True Then
                Me.cob_start2.Focus()
                e.Handled = (True)
            End If

        End If


    End Sub

    Private Sub cob_item3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_item3.KeyDown

        If (e.KeyCode = Keys.Enter) Then
            If Me.txt_start3.Visible = True Then
                Me.txt_start3.Focus()
                e.Handled = (True)
            ElseIf Me.cob_start3.Visible = True Then
                Me.cob_start3.Focus()
                e.Handled = (True)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Enter in a row's value combo moves on to the next row's item combo. Row 2 leads to
    ''' cob_item3, and cob_start3 wraps back to cob_item1, closing the cycle.
    ''' </summary>
    Private Sub cob_start1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_start1.KeyDown

        If (e.KeyCode = Keys.Enter) Then
            Me.cob_item2.Focus()
            e.Handled = (True)
        End If

    End Sub

    Private Sub cob_start2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_start2.KeyDown

        If (e.KeyCode = Keys.Enter) Then
            Me.cob_item3.Focus()
            e.Handled = (True)
        End If

    End Sub

    Private Sub cob_start3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cob_start3.KeyDown

        If (e.KeyCode = Keys.Enter) Then
            Me.cob_item1.Focus()
            e.Handled = (True)
        End If


    End Sub

    ''' <summary>
    ''' Returns True when the detail row with this ID has its loan-out ban set. It queries only rows
    ''' with 帯出禁止フラグ = TRUE for that ID and tests HasRows, so any other outcome, including an
    ''' unknown ID, gives False.
    ''' </summary>
    Private Function Kintai(ByVal IN_BOOK_ID As Double) As Boolean
        '帯出禁止

        Dim SQL_Str As String

        Dim cn As New SqlClient.SqlConnection         'データベース接続オブジェクト Connection
        Dim cm As New SqlClient.SqlCommand            'データベースコマンドオブジェクト Command
        Dim rd As SqlClient.SqlDataReader = Nothing   'データリーダーオブジェクト DataReader

        SQL_Str = ""
        SQL_Str += "SELECT " & "ID, "
        SQL_Str += "帯出禁止フラグ " & ""
        SQL_Str += "FROM Ｔ＿図書詳細 "
        SQL_Str += "WHERE 帯出禁止フラグ = TRUE AND "
        SQL_Str += "ID = " & IN_BOOK_ID

        Try

            cn.ConnectionString = Connection
            cm.Connection = cn
            cm.CommandText = SQL_Str

            cn.Open()

            rd = cm.ExecuteReader()

            If rd.HasRows() Then
                Kintai = True
            Else
                rd.Read()
                Kintai = False
            End If

        Catch ex As Exception
            ' エラーの場合
            If rd IsNot Nothing Then rd.Close()
            If cn IsNot Nothing Then cn.Close()
            ' Throw passes the original exception on. The Finally block still runs and closes both
            ' objects a second time, which SqlConnection.Close allows.
            Throw
        Finally
            ' 必ず実行する処理
            If rd IsNot Nothing Then rd.Close()
            If cn IsNot Nothing Then cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Looks up the ID of the book with registration number BookCode, counting only rows whose
    ''' 除籍フラグ and 不明図書フラグ are both 0. It returns 0 when no row matches, and when several match it
    ''' takes the first row read.
    ''' </summary>
    Private Function ID_Syousai(ByVal BookCode As Integer) As Integer
        '照合

        Dim SQL_Str As String

        Dim cn As New SqlClient.SqlConnection         'データベース接続オブジェクト Connection
        Dim cm As New SqlClient.SqlCommand            'データベースコマンドオブジェクト Command
        Dim rd As SqlClient.SqlDataReader = Nothing   'データリーダーオブジェクト DataReader

        SQL_Str = ""
        SQL_Str += "SELECT  " & "Ｔ＿図書.登録番号"
        SQL_Str += ", Ｔ＿図書.ID "
        SQL_Str += "FROM Ｔ＿図書 "
        SQL_Str += "WHERE Ｔ＿図書.登録番号=" & BookCode & " "
        SQL_Str += "AND Ｔ＿図書.除籍フラグ=0 "
        SQL_Str += "AND Ｔ＿図書.不明図書フラグ=0"

        Try

            cn.ConnectionString = Connection
            cm.Connection = cn
            cm.CommandText = SQL_Str

            cn.Open()

            rd = cm.ExecuteReader()

            If rd.HasRows() Then
                'データあり
                rd.Read()
                ' CInt narrows the ID to Integer; a value outside Integer range would raise
                ' OverflowException, which the Catch block rethrows.
                ID_Syousai = CInt(rd("ID"))
            Else
                ID_Syousai = 0
            End If

        Catch ex As Exception
            ' エラーの場合
            If rd IsNot Nothing Then rd.Close()
            If cn IsNot Nothing Then cn.Close()
            Throw
        Finally
            ' 必ず実行する処理
            If rd IsNot Nothing Then rd.Close()
            If cn IsNot Nothing Then cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Counts 貸出 rows with 貸出中フラグ=1, joined on 登録番号 to active books that share the ID of the book
    ''' in the grid's current row. Column 0 of that tblSearch row goes to ID_Syousai, which opens
    ''' and closes its own connection while the SQL text is being built. For example, if that ID
    ''' matches two active copies that are both out, the result is 2.
    ''' </summary>
    Private Function Kasidasi_Count(ByVal BookCode As Integer) As Integer
        '貸出中？　件数をカウント 

        Dim SQL_Str As String

        Dim cn As New SqlClient.SqlConnection         'データベース接続オブジェクト Connection
        Dim cm As New SqlClient.SqlCommand            'データベースコマンドオブジェクト Command
        Dim rd As SqlClient.SqlDataReader = Nothing   'データリーダーオブジェクト DataReader

        SQL_Str = ""
        SQL_Str += "SELECT Count(T＿貸出.登録番号) AS 登録番号のカウント "
        SQL_Str += "FROM T＿貸出 INNER JOIN Ｔ＿図書 ON T＿貸出.登録番号 = Ｔ＿図書.登録番号 "
        SQL_Str += "WHERE Ｔ＿図書.ID=" & ID_Syousai(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(0)) & " "
        SQL_Str += "AND Ｔ＿図書.除籍フラグ=0 AND Ｔ＿図書.不明図書フラグ=0 AND T＿貸出.貸出中フラグ=1"

        Try

            cn.ConnectionString = Connection
            cm.Connection = cn
            cm.CommandText = SQL_Str

            cn.Open()

            rd = cm.ExecuteReader()

            If rd.HasRows() Then
                'データあり
                rd.Read()
                Kasidasi_Count = CInt(rd("登録番号のカウント"))
            Else
                'データなし
                Kasidasi_Count = 0
            End If

        Catch ex As Exception
            ' エラーの場合
            If rd IsNot Nothing Then rd.Close()
            If cn IsNot Nothing Then cn.Close()
            Throw
        Finally
            ' 必ず実行する処理
            If rd IsNot Nothing Then rd.Close()
            If cn IsNot Nothing Then cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Counts the active Ｔ＿図書 rows (both flags 0) that share the ID of the current grid row's book,
    ''' which is resolved through ID_Syousai just as in Kasidasi_Count.
    ''' </summary>
    Private Function Count(ByVal BookCode As Integer) As Integer
        '件数をカウント 

        Dim SQL_Str As String

        Dim cn As New SqlClient.SqlConnection         'データベース接続オブジェクト Connection
        Dim cm As New SqlClient.SqlCommand            'データベースコマンドオブジェクト Command
        Dim rd As SqlClient.SqlDataReader = Nothing   'データリーダーオブジェクト DataReader

        SQL_Str = ""
        SQL_Str += "SELECT Count(Ｔ＿図書.登録番号) AS 登録番号のカウント "
        SQL_Str += "FROM Ｔ＿図書 "
        SQL_Str += "WHERE Ｔ＿図書.ID=" & ID_Syousai(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(0)) & " "
        SQL_Str += "AND Ｔ＿図書.除籍フラグ=0 "
        SQL_Str += "AND Ｔ＿図書.不明図書フラグ=0 "

        Try

            cn.ConnectionString = Connection
            cm.Connection = cn
            cm.CommandText = SQL_Str

            cn.Open()

            rd = cm.ExecuteReader()

            If rd.HasRows() Then
                'データあり
                rd.Read()
                Count = CInt(rd("登録番号のカウント"))
            Else
                'データなし
                Count = -1
            End If

        Catch ex As Exception
            ' エラーの場合
            If rd IsNot Nothing Then rd.Close()
            If cn IsNot Nothing Then cn.Close()
            Throw
        Finally
            ' 必ず実行する処理
            If rd IsNot Nothing Then rd.Close()
            If cn IsNot Nothing Then cn.Close()
        End Try

    End Function

    Private Sub Grid_Search_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Grid_Search.MouseUp

    End Sub

    ''' <summary>
    ''' Reruns Set_SQL without touching the criteria and rebuilds the caption. Unlike
    ''' but_Clear_Click, it reselects the grid's current row instead of row 0, so the caption
    ''' reports that position.
    ''' </summary>
    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Me.Cursor = Cursors.WaitCursor

        Set_SQL()

        If (tblSearch.Rows.Count = 0) Then
            Grid_Search.CaptionText = "蔵書数　-　" + "[未登録]"

        Else
            Dim Rows As Integer

            Grid_Search.Select(Grid_Search.CurrentCell.RowNumber)

            Rows = Grid_Search.CurrentCell.RowNumber
            Grid_Search.Select(Rows)

            lastRow = Rows

            Grid_Search.CaptionText = "蔵書数　-　" + "[ " & Format(Grid_Search.CurrentCell.RowNumber + 1, "#,###") & " / " & Format(tblSearch.Rows.Count, "#,###") & " ] " & tblSearch.Rows(lastRow).Item(0)

        End If

        Me.Cursor = Cursors.Arrow

    End Sub

End Class

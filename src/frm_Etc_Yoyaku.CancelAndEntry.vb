' Fills the reservation grid for one book, lets staff cancel a reservation from the grid's last
' column, and normalizes a code typed into txt_Code before looking the user up. YoyakuBookSerch
' queries SQL Server into tblYoyaku, which Grid_Yoyaku displays. A cancel deletes from Ｔ＿予約
' through YoyakuDelet and then from Ｔ＿予約ランク through YoyakuRankDelet. All database work shares the
' form-level oConn, oCommand and oDataReader, so these methods must not overlap. The delete
' methods do not set oConn's connection string and rely on YoyakuBookSerch having set it earlier.
' When Ukeire_Syousai is 1, the grid handlers pin the cursor to column 0 so nothing can be
' cancelled.
Option Strict Off
Option Explicit On 
Imports System.Data.SqlClient
Partial Public Class frm_Etc_Yoyaku
    Inherits System.Windows.Forms.Form

#Region " デザイナで生成されたコード "

#End Region

    '******************************************************************************
    '機能 : 予約情報取得
    '引数 : IN_BOOK_ID as String    検索文字列
    '戻値 : なし
    '******************************************************************************
    Private Function YoyakuBookSerch(ByVal IN_BOOK_ID As String)
        Dim oString As String

        '表形状決定
        If tblYoyaku.Columns.Count = 0 Then
            ' Runs only while tblYoyaku has no columns, so the schema is built once and later
            ' calls keep it. The Object arrays in the read loop fill these twelve columns by
            ' position, so adding or reordering a column here means changing every one of those
            ' arrays.
            tblYoyaku.Clear()
            tblYoyaku.Columns.Clear()
            tblYoyaku.Columns.Add(New DataColumn("選択", GetType(Boolean)))
            tblYoyaku.Columns.Add(New DataColumn("予約日", GetType(DateTime)))
            tblYoyaku.Columns.Add(New DataColumn("ID", GetType(Long)))
            tblYoyaku.Columns.Add(New DataColumn("書名", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("請求番号", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("利用者番号", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("利用者氏名", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("利用者", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("取消", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("印刷済フラグ", GetType(Boolean)))
            tblYoyaku.Columns.Add(New DataColumn("ふりがな", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("性別", GetType(String)))

        End If
        '  予約表クリア

        tblYoyaku.Rows.Clear()

        '取消画像のパス
        ImagePath = Application.StartupPath + "\Images\"

        '利用者表示区分 0:利用者氏名表示  1:利用者非表示
        If Flg_Yayakumei = "1" Then
            'ふりがな追加　H.B.ファイルへ対応
            oString = "SELECT Ｔ＿予約.予約日, "
            oString += "Ｔ＿予約.ID, "
            ' With Flg_Yayakumei "1", the user fields come back as fixed asterisk strings and no
            ' user data reaches the grid. The GROUP BY below still groups on the real user
            ' columns, so two users reserving on the same date remain two rows that look
            ' identical.
            oString += "('******')AS 利用者番号, "
            oString += "('******')AS 利用者氏名, "
            oString += "('******')AS 利用者, "
            oString += "'' AS 請求番号, "
            oString += "Ｔ＿図書詳細.書名, "
            ' @IMAGE_FILE is bound to the Delete.jpg path under ImagePath, so every row carries
            ' the same value in 取消.
            oString += "(@IMAGE_FILE) AS 取消, "
            oString += "('******')AS ふりがな, "
            oString += "('****')AS 性別 "

            ' The INNER JOIN to Ｔ＿図書詳細 means a reservation appears only when its book also has a
            ' detail row.
            oString += "FROM (Ｔ＿図書 INNER JOIN "
            oString += "(Ｔ＿予約 LEFT JOIN Ｔ＿利用者 ON Ｔ＿予約.生徒番号 = Ｔ＿利用者.利用者番号) ON Ｔ＿図書.ID = Ｔ＿予約.ID) "
            oString += "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID "
            ' The LEFT JOIN to Ｔ＿利用者 combined with this Is Not Null test keeps only reservations
            ' whose 生徒番号 matches a user. Reservations with no matching user are dropped.
            oString += "WHERE Ｔ＿利用者.利用者番号 Is Not Null AND Ｔ＿予約.ID=@BOOK_ID "
            ' Grouping on the selected columns (SQL Server refuses a constant such as '' there)
            ' merges reservations that match in all of them. For example, the same user reserving
            ' the same book twice on the same date shows as one row.
            oString += "GROUP BY Ｔ＿予約.予約日, "
            oString += "Ｔ＿予約.ID, "
            oString += "Ｔ＿利用者.利用者番号, "
            oString += "Ｔ＿利用者.利用者氏名, "
            oString += "Ｔ＿利用者.利用者, "
            oString += "Ｔ＿図書詳細.書名, "
            oString += "Ｔ＿利用者.ふりがな, "
            oString += "Ｔ＿利用者.性別 "
            ' Newest reservation date comes first. Because WHERE fixes a single ID, the ID sort
            ' never changes the order.
            oString += "ORDER BY Ｔ＿予約.予約日 DESC, "
            oString += "Ｔ＿予約.ID ASC "

        Else
            'ふりがな追加　H.B.ファイルへ対応
            oString = "SELECT Ｔ＿予約.予約日, "
            oString += "Ｔ＿予約.ID, "
            oString += "Ｔ＿利用者.利用者番号, "
            ' ISNULL turns missing user or book text into '' so the CStr calls in the read loop
            ' get strings, not DBNull. 利用者番号 needs no ISNULL because the WHERE clause already
            ' excludes null user numbers.
            oString += "ISNULL(Ｔ＿利用者.利用者氏名,'') As 利用者氏名, "
            oString += "ISNULL(Ｔ＿利用者.利用者,'') AS 利用者, "
            oString += "'' AS 請求番号, "
            oString += "ISNULL(Ｔ＿図書詳細.書名,'')AS 書名, "
            oString += "(@IMAGE_FILE) AS 取消, "
            oString += "ISNULL(Ｔ＿利用者.ふりがな,'')AS ふりがな, "
            oString += "ISNULL(Ｔ＿利用者.性別,'') AS 性別 "
            oString += "FROM (Ｔ＿図書 INNER JOIN "
            oString += "(Ｔ＿予約 LEFT JOIN Ｔ＿利用者 ON Ｔ＿予約.生徒番号 = Ｔ＿利用者.利用者番号) ON Ｔ＿図書.ID = Ｔ＿予約.ID) "
            oString += "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID "
            oString += "WHERE Ｔ＿利用者.利用者番号 Is Not Null AND Ｔ＿予約.ID=@BOOK_ID "
            oString += "GROUP BY Ｔ＿予約.予約日, "
            oString += "Ｔ＿予約.ID, "
            oString += "Ｔ＿利用者.利用者番号, "
            oString += "ISNULL(Ｔ＿利用者.利用者氏名,''), "
            oString += "ISNull(Ｔ＿利用者.利用者,''), "
            oString += "ISNULL(Ｔ＿図書詳細.書名,''), "
            oString += "ISNULL(Ｔ＿利用者.ふりがな,''), "
            oString += "ISNULL(Ｔ＿利用者.性別,'') "
            oString += "ORDER BY Ｔ＿予約.予約日 DESC, "
            oString += "Ｔ＿予約.ID ASC "
        End If

        '***https**********************************************************
        '更新日:2010.8.26
        '内容  :cgiの仕様終了につき、ADOへ改修
        '*****************************************************************
        Try
            ' The connection string is assigned on every search. YoyakuDelet and YoyakuRankDelet
            ' do not assign it and depend on it being set here.
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = oString
            ' oCommand is shared, so clearing first stops parameter names left by an earlier
            ' command from being added twice.
            oCommand.Parameters.Clear()
            oCommand.Parameters.Add(New SqlParameter("@IMAGE_FILE", SqlDbType.NVarChar))
            oCommand.Parameters("@IMAGE_FILE").Value = ImagePath + "Delete.jpg"
            oCommand.Parameters.Add(New SqlParameter("@BOOK_ID", SqlDbType.NVarChar))
            oCommand.Parameters("@BOOK_ID").Value = IN_BOOK_ID

            oConn.Open()
            ' The reader stays open through the loop and is closed in Finally, or in Catch on
            ' failure.
            oDataReader = oCommand.ExecuteReader()

            Do While oDataReader.Read() = True

                ' The four branches differ only in whether 請求番号 and ふりがな are read or replaced by
                ' "". CStr on DBNull.Value would throw InvalidCastException.
                If oDataReader.Item("請求番号") Is DBNull.Value Then

                    If oDataReader.Item("ふりがな") Is DBNull.Value Then
                        ' 選択 and 印刷済フラグ start as False, and CInt's result widens into the Long ID
                        ' column.
                        tblYoyaku.Rows.Add(New Object() {False, CDate(oDataReader.Item("予約日")), CInt(oDataReader.Item("ID")), CStr(oDataReader.Item("書名")), "", CStr(oDataReader.Item("利用者番号")), CStr(oDataReader.Item("利用者氏名")), CStr(oDataReader.Item("利用者")), ImagePath + "Delete.jpg", False, "", CStr(oDataReader.Item("性別"))})
                        ' AcceptChanges after each add leaves the row Unchanged, so the table
                        ' holds no pending additions. Later change tracking then sees only edits
                        ' made in the grid.
                        tblYoyaku.AcceptChanges()
                    Else
                        tblYoyaku.Rows.Add(New Object() {False, CDate(oDataReader.Item("予約日")), CInt(oDataReader.Item("ID")), CStr(oDataReader.Item("書名")), "", CStr(oDataReader.Item("利用者番号")), CStr(oDataReader.Item("利用者氏名")), CStr(oDataReader.Item("利用者")), ImagePath + "Delete.jpg", False, CStr(oDataReader.Item("ふりがな")), CStr(oDataReader.Item("性別"))})
                        tblYoyaku.AcceptChanges()
                    End If
                Else
                    If oDataReader.Item("ふりがな") Is DBNull.Value Then
                        tblYoyaku.Rows.Add(New Object() {False, CDate(oDataReader.Item("予約日")), CInt(oDataReader.Item("ID")), CStr(oDataReader.Item("書名")), CStr(oDataReader.Item("請求番号")), CStr(oDataReader.Item("利用者番号")), CStr(oDataReader.Item("利用者氏名")), CStr(oDataReader.Item("利用者")), ImagePath + "Delete.jpg", False, "", CStr(oDataReader.Item("性別"))})
                        tblYoyaku.AcceptChanges()
                    Else
                        tblYoyaku.Rows.Add(New Object() {False, CDate(oDataReader.Item("予約日")), CInt(oDataReader.Item("ID")), CStr(oDataReader.Item("書名")), CStr(oDataReader.Item("請求番号")), CStr(oDataReader.Item("利用者番号")), CStr(oDataReader.Item("利用者氏名")), CStr(oDataReader.Item("利用者")), ImagePath + "Delete.jpg", False, CStr(oDataReader.Item("ふりがな")), CStr(oDataReader.Item("性別"))})
                        tblYoyaku.AcceptChanges()
                    End If
                End If

            Loop

        Catch ex As Exception
            ' Errors are swallowed: rows added before the failure stay in tblYoyaku and the caller
            ' gets no signal. Finally then closes the reader and connection again, which has no
            ' effect on objects already closed.
            If Not (oDataReader Is Nothing) Then
                oDataReader.Close()
            End If
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        Finally
            If Not (oDataReader Is Nothing) Then
                oDataReader.Close()
            End If
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        End Try
        ' No return value is ever assigned, so callers receive Nothing. The result exists only in
        ' tblYoyaku.
        Exit Function
    End Function

#Region "予約取消しチェックボックス"

    '******************************************************************************
    '機能 : データグリッドの移動処理
    '戻値 : 無し
    '******************************************************************************
    Private Sub Grid_Yoyaku_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Grid_Yoyaku.CurrentCellChanged
        ' When Ukeire_Syousai is 1, the cursor is forced back to column 0 and the row is selected,
        ' so landing on the cancel column can never start a deletion.
        If Ukeire_Syousai = 1 Then
            Grid_Yoyaku.CurrentCell = New DataGridCell(Grid_Yoyaku.CurrentCell.RowNumber, 0)
            Grid_Yoyaku.Select(Grid_Yoyaku.CurrentCell.RowNumber)
            Exit Sub
        End If

        '予約取消の場合
        With Grid_Yoyaku.CurrentCell
            ' The cancel column is identified only as the last column style. A style appended
            ' after it would move the trigger to that new column.
            If .ColumnNumber = Grid_Yoyaku.TableStyles(0).GridColumnStyles.Count - 1 Then  '他の列と区別していないがより確実な選択式に
                Dim IntIDNo As Integer
                Dim IntTanaNo As Double
                Dim DatYoyaku_Day As DateTime

                ' Reading tblYoyaku by CurrentRowIndex assumes grid row n is table row n, which
                ' holds only while the grid shows tblYoyaku in its own order.
                IntIDNo = tblYoyaku.Rows(Grid_Yoyaku.CurrentRowIndex).Item("ID")
                ' Under Option Strict Off the string 利用者番号 converts implicitly to Double, for
                ' example "1024" becomes 1024. It is later sent as Float to match 生徒番号.
                IntTanaNo = tblYoyaku.Rows(Grid_Yoyaku.CurrentRowIndex).Item("利用者番号")
                DatYoyaku_Day = CDate(tblYoyaku.Rows(Grid_Yoyaku.CurrentRowIndex).Item("予約日"))

                Dim StrMessageNoa As String

                ' The dialog result is stored as a String and compared with MsgBoxResult values.
                ' This works because DialogResult and MsgBoxResult both use 6 for Yes and 7 for
                ' No.
                StrMessageNoa = MessageBox.Show("取り消してよろしいですか？", "確認", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                Select Case StrMessageNoa
                    Case MsgBoxResult.Yes
                        ' The reservation row is deleted first, which also refreshes through
                        ' YoyakuSearch, and then the ranking row. Both calls run whatever the
                        ' first one returns.
                        YoyakuDelet(IntIDNo, IntTanaNo, DatYoyaku_Day)
                        YoyakuRankDelet(IntIDNo, IntTanaNo, DatYoyaku_Day)
                        txt_Code.Focus()
                    Case MsgBoxResult.No
                        Exit Sub
                End Select
            Else
                ' Clicking any other column just selects the whole row.
                Grid_Yoyaku.Select(Grid_Yoyaku.CurrentCell.RowNumber)     '行選択
            End If
        End With
    End Sub

    '******************************************************************************
    '機能 : 予約取消処理
    '引数 : BookID, SeitoNo, Day
    '戻値 : エラー時は例外内容
    '******************************************************************************
    Private Function YoyakuDelet(ByVal BookID As Integer, ByVal SeitoNo As Double, ByVal Day As DateTime)
        '************************************************
        '更新日:2010.08.26
        '更新部分：予約処理
        '内容  :cgiの仕様終了につき、ADOへ改修
        '*************************************************
        Dim oString As String
        ' The row is matched on date, book ID and user number together. 予約日 must equal the stored
        ' value exactly, time part included, which holds because Day comes from the DateTime read
        ' by the search.
        oString = "DELETE " _
        & "FROM Ｔ＿予約 " _
        & "WHERE Ｔ＿予約.予約日=@予約日 AND Ｔ＿予約.ID=@ID " _
        & "And Ｔ＿予約.生徒番号=@生徒番号"
        ' Open sits outside the Try, so a connection failure propagates to the caller instead of
        ' being turned into returned text.
        oCommand.Connection = oConn
        oConn.Open()
        Try
            oCommand.CommandText = oString
            ' The three parameters are added to whatever oCommand already holds. YoyakuBookSerch
            ' clears only before its own adds, so its parameters are still present here.
            oCommand.Parameters.Add(New SqlParameter("@予約日", SqlDbType.DateTime))
            oCommand.Parameters("@予約日").Value = Day
            ' The book ID is sent as Int, matching the Integer it is converted to.
            oCommand.Parameters.Add(New SqlParameter("@ID", SqlDbType.Int))
            oCommand.Parameters("@ID").Value = BookID
            ' Float matches the Double SeitoNo, so a user number of 1024 is sent as 1024.0.
            oCommand.Parameters.Add(New SqlParameter("@生徒番号", SqlDbType.Float))
            oCommand.Parameters("@生徒番号").Value = SeitoNo

            oCommand.ExecuteNonQuery()
            ' Clearing after a successful execute leaves oCommand empty, so YoyakuRankDelet can
            ' add the same three parameter names.
            oCommand.Parameters.Clear()
        Catch ex As Exception
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
            ' On failure the exception text is returned, and Exit Function skips the refresh.
            ' Finally still closes oConn.
            YoyakuDelet = ex.ToString
            Exit Function
        Finally
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        End Try
        ' This runs only on success and only after Finally has closed oConn, so the connection is
        ' free again when YoyakuSearch runs.
        YoyakuSearch()
    End Function

    '******************************************************************************
    '機能 : 予約－ランキング取消処理
    '引数 : BookID, SeitoNo, Day
    '戻値 : エラー時は例外内容
    '******************************************************************************
    Private Function YoyakuRankDelet(ByVal BookID As Integer, ByVal SeitoNo As Double, ByVal Day As DateTime)
        '************************************************
        '更新日:2010.08.26
        '更新部分：予約処理
        '内容  :cgiの仕様終了につき、ADOへ改修
        '*************************************************
        Dim oString As String
        ' This removes the ranking entry keyed the same way as the reservation.
        oString = "DELETE " _
        & "FROM Ｔ＿予約ランク " _
        & "WHERE Ｔ＿予約ランク.予約日=@予約日 AND Ｔ＿予約ランク.ID=@ID " _
        & "And Ｔ＿予約ランク.生徒番号=@生徒番号"
        ' Like YoyakuDelet, this relies on oConn's connection string already being set, and a
        ' failure to open propagates to the caller.
        oCommand.Connection = oConn
        oConn.Open()
        Try
            oCommand.CommandText = oString
            oCommand.Parameters.Add(New SqlParameter("@予約日", SqlDbType.DateTime))
            oCommand.Parameters("@予約日").Value = Day
            oCommand.Parameters.Add(New SqlParameter("@ID", SqlDbType.Int))
            oCommand.Parameters("@ID").Value = BookID
            oCommand.Parameters.Add(New SqlParameter("@生徒番号", SqlDbType.Float))
            oCommand.Parameters("@生徒番号").Value = SeitoNo

            oCommand.ExecuteNonQuery()
            ' The parameters are cleared only after a successful delete.
            oCommand.Parameters.Clear()
        Catch ex As Exception
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
            ' A successful delete returns Nothing. A failure returns the exception text, and no
            ' list refresh happens in either case.
            YoyakuRankDelet = ex.ToString
        Finally
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        End Try
    End Function

    '******************************************************************************
    '機能 : ランキング表示終了処理
    '戻値 : 無し
    '******************************************************************************
    Private Sub but_SearchEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The ranking rows are emptied first, then the reservation grid is shown and enabled while
        ' the ranking grid is hidden and disabled.
        tblRank.Rows.Clear()                                '表行をクリア
        Grid_Yoyaku.Visible = True                          '〔一覧へ〕クリック後に〔印刷〕をクリックした場合
        Grid_Yoyaku.Enabled = True                          '〔一覧へ〕クリック後に〔印刷〕をクリックした場合
        DG_Ranking.Visible = False                          '〔一覧へ〕クリック後に〔印刷〕をクリックした場合
        DG_Ranking.Enabled = False                          '〔一覧へ〕クリック後に〔印刷〕をクリックした場合
    End Sub

    '*********************************************************************************
    '機能 : 〔全選択解除〕ボタン押下時の処理
    '引数 : 無し
    '戻値 : 無し
    '備考 :
    '*********************************************************************************
    Private Sub but_Release_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Release.Click
        Dim intCol As Integer = Grid_Yoyaku.CurrentCell.ColumnNumber
        ' Each row's column 0 (選択) is set to False. With an empty table the loop body never runs.
        For intRow As Integer = 0 To tblYoyaku.Rows.Count - 1
            intCol = intRow
            tblYoyaku.Rows(intCol).Item(0) = False
        Next
    End Sub

    '*********************************************************************************
    '機能 : 生徒コードバリデート
    '引数 : なし
    '戻値 : なし
    '備考 :
    '*********************************************************************************
    Private Sub txt_Code_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_Code.Validating
        '附属用
        Dim strNo As String = ""
        ' The guest-number lookup runs only when m_bOthersGuestNo1 is set. An empty result keeps
        ' the typed text unchanged.
        If m_bOthersGuestNo1 = True Then
            strNo = m_ClsSerchCute.SerchGuestNo(txt_Code.Text)                      '図書館にない利用者ならスペースが、利用者がいればその番号が、複数あればスペースがはいってくる
            If strNo <> "" Then
                txt_Code.Text = strNo
            End If

            Dim eJIS As System.Text.Encoding
            eJIS = System.Text.Encoding.GetEncoding("Shift_Jis")                    'データベースへshiftjisで渡すことになった為
            ' For example, 25 single-byte digits count as 25 bytes, which is more than 19, so the
            ' first 20 bytes are decoded back into 20 characters. Text of exactly 20 bytes is
            ' rebuilt unchanged.
            If eJIS.GetByteCount(Me.txt_Code.Text) > 19 Then                        '文字数CHECK
                txt_Code.Text = New String(eJIS.GetChars(eJIS.GetBytes(Me.txt_Code.Text), 0, 20))     '文字数が２０を超えた場合２０文字の所まで
                ' Rebuilding Text resets the caret, so it is moved back to the end.
                txt_Code.SelectionStart = Len(txt_Code.Text)
            End If
        Else
            Dim eJIS As System.Text.Encoding
            eJIS = System.Text.Encoding.GetEncoding("Shift_Jis")                    'データベースへshiftjisで渡すことになった為
        End If

        ' CD_FLG keeps the first 10 characters, so "123456789012" becomes "1234567890".
        If CD_FLG = True Then       '2006.11.01追加
            txt_Code.Text = Mid(txt_Code.Text, 1, 10)
        End If
        ' This guard keeps Mid from receiving a length of -1 on empty text, which would throw.
        If Len(txt_Code.Text) > 0 Then      '2007.1.30追加
            If CD_FLG2 = True Then       '2007.01.22追加 CD_FLG2
                ' CD_FLG2 drops the last character. With both flags set, "123456789012" becomes
                ' "1234567890" and then "123456789".
                Cute_Len = Len(txt_Code.Text)
                txt_Code.Text = Mid(txt_Code.Text, 1, Cute_Len - 1)
            End If
        End If

        '文字空ならクリア
        If txt_Code.Text.Trim.Length = 0 Then
            ' An empty or all-blank code clears all five user display fields.
            txt_Name.Text = ""
            txt_Gakka.Text = ""
            txt_Gakunen.Text = ""
            txt_Class.Text = ""
            txt_Bangou.Text = ""
        Else
            ' The lookup happens only while no name is shown. Changing the code after a user is
            ' displayed does not fetch again until the name is cleared.
            ' Text that is not numeric is not looked up; txt_Code_Validated then shows the message.
            If txt_Name.Text = "" And IsNumeric(txt_Code.Text) Then
                ' CDbl is safe here only because IsNumeric has just accepted the text.
                Call SearchUserInfo(CDbl(txt_Code.Text))
            Else
            End If
        End If
    End Sub

    '*********************************************************************************
    '機能 : 図書コードバリデート処理
    '引数 : なし
    '戻値 : なし
    '備考 :
    '*********************************************************************************
    Private Sub txt_BookCode_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        '文字空ならクリア
        If lbl_BookCode1.Text.Trim.Length = 0 Then
            ' This handler reads lbl_BookCode1, not a text box. A blank label clears the four book
            ' fields.
            txt_BookName.Text = ""
            txt_Copy.Text = ""
            txt_Series.Text = ""
            txt_Author.Text = ""
        Else
            ' SearchBookInfo gets the label text as a Double and 0 as its second argument.
            Call SearchBookInfo(CDbl(lbl_BookCode1.Text), 0)
        End If
    End Sub

    '******************************************************************************
    '機能 : キー押下処理
    '引数 :
    '戻値 : なし
    '備考 : テキストボックスの場合、次のコントロールへ移動するように
    '******************************************************************************
    Private Sub frm_Etc_Yoyaku_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        '*****************************************************
        '日本語を含む場合は１０桁でチェックする
        Dim eJIS As System.Text.Encoding
        ' This cap runs on every key press, before the key is examined. For example,
        ' "123456789012" (12 bytes) is cut to "1234567890". On Enter, a lookup below can lengthen
        ' the text again, which the 20-byte cap then limits.
        eJIS = System.Text.Encoding.GetEncoding("Shift_Jis")        'データベースへshiftjisで渡すことになった為
        If eJIS.GetByteCount(Me.txt_Code.Text) > 9 Then                       '文字数CHECK
            txt_Code.Text = New String(eJIS.GetChars(eJIS.GetBytes(Me.txt_Code.Text), 0, 10))     '文字数が10を超えた場合10文字の所まで
            txt_Code.SelectionStart = Len(txt_Code.Text)
        End If
        '*****************************************************

        If e.KeyChar = Chr(13) Then
            ' Everything below runs only for Enter (Chr(13)), and the branches depend on which
            ' control is active.
            If Me.ActiveControl.Name = "txt_Code" Then

                Dim strDummy As String
                Dim BookNo As String

                strDummy = txt_Code.Text
                Select Case strDummy
                    ' Both special codes are exactly 10 characters, so they survive the 10-byte
                    ' cap. The form closes first, then SendKeys sends F1 or F2 to whichever window
                    ' is active afterward.
                    Case "F000000001"      '業務メニュー押下
                        Me.Close()
                        SendKeys.Send("{F1}")   'Sendkeys.Send = イベントの送信
                    Case "F000000002"       'ログアウト押下 
                        Me.Close()
                        SendKeys.Send("{F2}")   'Sendkeys.Send = イベントの送信
                    Case Else
                        If Me.ActiveControl.Name = "txt_Code" Then
                            '空の場合にはカーソルだけ移す
                            If txt_Code.Text.Length = 0 Then
                                ' Enter on an empty code only moves focus to txt_Name, and no
                                ' search runs.
                                txt_Name.Focus()
                                e.Handled = False
                                Exit Sub
                            End If

                            '全角→半角
                            If IsHalf(txt_Code.Text) = False Then
                                ' Full-width characters become half-width, for example "１２３"
                                ' becomes "123", so the code passed on to SearchUserInfo uses
                                ' half-width digits.
                                txt_Code.Text = StrConv(txt_Code.Text, VbStrConv.Narrow, 0)
                            Else
                            End If


                            If CD_FLG = True Then               '2006.11.08追加
                                txt_Code.Text = Mid(txt_Code.Text, 1, 10)
                            End If
                            If Len(txt_Code.Text) > 0 Then      '2007.1.30追加
                                If CD_FLG2 = True Then       '2007.01.22追加 CD_FLG2
                                    Cute_Len = Len(txt_Code.Text)
                                    txt_Code.Text = Mid(txt_Code.Text, 1, Cute_Len - 1)
                                End If
                            End If

                            '附属用
                            BookNo = ""
                            ' The book-number lookup is tried first. The guest lookup runs only
                            ' when that returns empty and m_bOthersGuestNo1 is set.
                            If m_bOthersBookNo1 = True Then
                                BookNo = m_ClsSerchCute.SerchBookNo(txt_Code.Text)      '図書館にない利用者ならスペースが、複数あればスペースがはいってくる
                            End If

                            If BookNo <> "" Then
                                txt_Code.Text = BookNo
                            ElseIf (m_bOthersGuestNo1 = True) Then
                                BookNo = m_ClsSerchCute.SerchGuestNo(txt_Code.Text)    '或る利用者ならその利用者コードが,図書館にない利用者ならスペースが
                                If BookNo <> "" Then
                                    txt_Code.Text = BookNo
                                End If
                            End If
                            If m_bOthersBookNo1 = True OrElse m_bOthersGuestNo1 = True Then
                                eJIS = System.Text.Encoding.GetEncoding("Shift_Jis")                    'データベースへshiftjisで渡すことになった為
                                ' The 20-byte cap applies only when a lookup flag is on, because
                                ' only a lookup can lengthen the text past the earlier 10-byte
                                ' cap.
                                If eJIS.GetByteCount(Me.txt_Code.Text) > 19 Then                        '文字数CHECK
                                    txt_Code.Text = New String(eJIS.GetChars(eJIS.GetBytes(Me.txt_Code.Text), 0, 20))     '文字数が２０を超えた場合２０文字の所まで
                                    txt_Code.SelectionStart = Len(txt_Code.Text)
                                End If

                            Else
                                eJIS = System.Text.Encoding.GetEncoding("Shift_Jis")                    'データベースへshiftjisで渡すことになった為
                            End If

                            '数字でない場合にはリターンを返す
                            If Len(txt_Code.Text) > 0 Then      '2007.1.30追加
                                ' Non-numeric text shows an input-error message, keeps focus on
                                ' txt_Code and skips the search.
                                If IsNumeric(txt_Code.Text) = False Then
                                    MsgBox("入力形式が違います", , "入力エラー")
                                    txt_Code.Focus()
                                    Exit Sub
                                End If
                            End If
                            '検索を行う
                            Call SearchUserInfo(CDbl(txt_Code.Text))
                            ' Handled stays False, so the Enter key continues through normal
                            ' processing after the search.
                            e.Handled = False


                        End If
                End Select

            Else
                '複数候補の場合にはフォーカスを移動する
                If Me.ActiveControl.Name <> "LB_User" Then
                    ' Enter from any control other than LB_User moves focus to LV_User with its
                    ' first item selected, but only when the list has items.
                    If LV_User.Items.Count > 0 Then
                        LV_User.Items(0).Selected = True
                        LV_User.Focus()
                    End If
                    e.Handled = False
                Else
                    '次のコントロールへ移動するように  2006.09.29価格確認画面で使用中
                    Call SelectNextControl(Me.ActiveControl, True, True, True, True)
                    ' After moving to the next control, Handled is set to True so the Enter
                    ' character goes no further.
                    e.Handled = True
                End If
            End If
        Else

        End If
    End Sub

    '******************************************************************************
    '機能 : 予約一覧選択処理
    '戻値 : 無し
    '******************************************************************************
    Private Sub Grid_Yoyaku_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Grid_Yoyaku.Click

        Dim Col As Windows.Forms.DataGridCell
        Dim ColNo As Integer

        ' This is the same Ukeire_Syousai guard as in CurrentCellChanged: the cursor goes to
        ' column 0 and the row is selected, with no value changes.
        If Ukeire_Syousai = 1 Then
            Grid_Yoyaku.CurrentCell = New DataGridCell(Grid_Yoyaku.CurrentCell.RowNumber, 0)
            Grid_Yoyaku.Select(Grid_Yoyaku.CurrentCell.RowNumber)
        Else
            If tblYoyaku.Rows.Count > 0 Then
                Col = Grid_Yoyaku.CurrentCell
                ColNo = Col.ColumnNumber
                Select Case ColNo
                    Case 0                                      '選択カラムを押された場合

                        ' The indexes here are grid column positions from the table style. For
                        ' column 0 the code only fills a null value with True and leaves non-null
                        ' values to the grid.
                        If Grid_Yoyaku.Item(Grid_Yoyaku.CurrentCell.RowNumber, 0) Is DBNull.Value Then
                            Me.Grid_Yoyaku.Item(Me.Grid_Yoyaku.CurrentCell.RowNumber, 0) = True
                        End If
                        Grid_Yoyaku.CurrentCell = New DataGridCell(Grid_Yoyaku.CurrentCell.RowNumber, 0)
                    Case 11     'Modify H.19/06/03
                        ' Column 11 is toggled here: null becomes True, otherwise the value is
                        ' inverted, so False becomes True and True becomes False.
                        If Grid_Yoyaku.Item(Grid_Yoyaku.CurrentCell.RowNumber, 11) Is DBNull.Value Then
                            Me.Grid_Yoyaku.Item(Me.Grid_Yoyaku.CurrentCell.RowNumber, 11) = True
                        Else
                            Me.Grid_Yoyaku.Item(Me.Grid_Yoyaku.CurrentCell.RowNumber, 11) = Not Grid_Yoyaku.Item(Me.Grid_Yoyaku.CurrentCell.RowNumber, 11)
                        End If
                        ' Resetting CurrentCell to the clicked column keeps the cursor on the cell
                        ' that was just changed.
                        Grid_Yoyaku.CurrentCell = New DataGridCell(Grid_Yoyaku.CurrentCell.RowNumber, 11)
                End Select
                ' The whole row is highlighted after every click in this branch, whatever column
                ' was clicked.
                Grid_Yoyaku.Select(Grid_Yoyaku.CurrentCell.RowNumber)     '行選択
            End If
        End If
    End Sub

    '******************************************************************************
    '機能 : ランキング選択処理
    '戻値 : 無し
    '******************************************************************************
    Private Sub DG_Ranking_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DG_Ranking.Click
        ' The row count check avoids selecting a row when the ranking table is empty.
        If tblRank.Rows.Count > 0 Then
            DG_Ranking.Select(DG_Ranking.CurrentCell.RowNumber)     '行選択
        End If
    End Sub
#End Region
    '******************************************************************************
    '機能 : 図書検索一覧へ戻るボタンクリック
    '戻値 : 無し
    '******************************************************************************
    Private Sub but_Ichiran_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles but_Ichiran.Click
        ' Returning to the list is ignored while Ranking_Print is True.
        If Ranking_Print = True Then Exit Sub
        Call Ichiran()
    End Sub
End Class

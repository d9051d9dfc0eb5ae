Option Strict Off
Option Explicit On
Imports System.Data.SqlClient

Partial Public Class frm_Etc_Yoyaku
    Inherits System.Windows.Forms.Form

#Region "よやくTableへ登録"
    ' よやくTableへ登録
    Private Function YoyakuAdd(ByVal SeitoNo As Double, ByVal BookNo As Integer)

        ' NowDate is read once, so the INSERT below carries one timestamp. The "yyyy/MM/dd
        ' HH:mm:ss" format keeps whole seconds and drops milliseconds.
        Dim NowDate As DateTime = DateTime.Now

        ' An empty tblYoyaku skips this loop and goes straight to the INSERT. The check only sees
        ' rows that YoyakuUserSerch last put into the table.
        For i As Integer = 0 To tblYoyaku.Rows.Count - 1

            ' Only rows already loaded into tblYoyaku are checked, and the book is matched on the
            ' form-level Id, not on BookNo.
            If tblYoyaku.Rows(i).ItemArray(2) = Id And tblYoyaku.Rows(i).ItemArray(5) = SeitoNo Then
                ' A School_Mode of 0 picks the kana-only wording, and any other value picks the
                ' kanji wording. Every message in this file follows the same pattern.
                If School_Mode = 0 Then
                    Call MessageBox.Show("この本はすでによやくされています。", "かくにん", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    Call MessageBox.Show("この本はすでに予約されています。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' The list is reloaded and every field cleared so the next scan starts from an
                ' empty screen.
                Call YoyakuSearch()
                txt_Code.Text = ""
                txt_Name.Text = ""
                txt_Gakka.Text = ""
                txt_Class.Text = ""
                txt_Gakunen.Text = ""
                txt_Bangou.Text = ""
                lbl_BookCode1.Text = ""
                txt_BookName.Text = ""
                txt_Copy.Text = ""
                txt_Series.Text = ""
                txt_Author.Text = ""
                txt_Code.Focus()
                Exit Function
            End If

        Next

        ' The statement is built as text. The date goes in as a quoted literal, and the book ID
        ' and SeitoNo are appended as plain numbers; for example, SeitoNo 1001 becomes "1001)".
        Dim oSQL As String = "INSERT INTO Ｔ＿予約 ( 予約日,ID, 生徒番号 ) "
        oSQL = oSQL & "VALUES('" & Format(NowDate, "yyyy/MM/dd HH:mm:ss") & "',"
        ' From frm_14_Search the book ID is the form-level Id; otherwise it is looked up from
        ' lbl_BookCode1 through BookCODE_ID.
        If OwnerFormName = "frm_14_Search" OrElse OwnerFormName = "Form1" Then
            oSQL = oSQL & Id & ","
        Else
            ' BookCODE_ID returns 0 after it has shown its own message. Exiting here returns
            ' Nothing before the connection is opened, so YoyakuUserSerch adds no second message.
            Dim BookId As Integer = CInt(BookCODE_ID())
            If BookId = 0 Then Exit Function
            oSQL = oSQL & BookId & ","
        End If
        oSQL = oSQL & SeitoNo & ")"

        ' oConn and oCommand are form-level objects shared by several methods. Open is called
        ' outside the Try, so a failure to open reaches the caller as an exception instead of
        ' being returned as text.
        oConn.ConnectionString = Connection
        oCommand.Connection = oConn
        oConn.Open()

        Try

            oCommand.CommandText = oSQL
            oCommand.ExecuteNonQuery()
            ' oCommand is shared with YoyakuRankAdd and YoyakuUserSerch, so parameters are cleared
            ' after each use.
            oCommand.Parameters.Clear()

        Catch ex As Exception
            ' The exception text is the only return value; on success the function returns
            ' Nothing.
            Return ex.ToString
        Finally
            ' The Finally runs even after the Catch has returned, so the shared connection is
            ' closed before any other method reuses it.
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        End Try
        ' The rank row is written only after the reservation INSERT has succeeded, because a
        ' failed INSERT has already returned. The value YoyakuRankAdd returns is not examined
        ' here.
        Call YoyakuRankAdd(SeitoNo, BookNo)

        ' The student fields are always cleared after a successful reservation.
        txt_Code.Text = ""
        txt_Name.Text = ""
        txt_Gakka.Text = ""
        txt_Class.Text = ""
        txt_Gakunen.Text = ""
        txt_Bangou.Text = ""

        ' When lbl_BookCode1 is disabled the book fields stay on screen for the next student.
        If lbl_BookCode1.Enabled = True Then
            lbl_BookCode1.Text = ""
            txt_BookName.Text = ""
            txt_Copy.Text = ""
            txt_Series.Text = ""
            txt_Author.Text = ""
        End If

        Call YoyakuSearch()

    End Function
#End Region

#Region "登録番号から図書Tableを検索"
    '登録番号から図書Tableを検索
    '図書Tableの登録番号
    Private Function BookCODE_ID() As Double

        ' These locals shadow the form-level connection and command, so the lookup can run from
        ' inside YoyakuRankAdd while the shared command is open and half filled with parameters.
        Dim oConn As New SqlConnection()
        ' Both objects are new locals that are discarded when the function ends. Only the shared
        ' Connection string is taken from the form.
        Dim oCommand As New SqlCommand()
        Dim oDataReader As SqlDataReader = Nothing
        '検索語の図書Tableの登録番号を確認するSQL文
        Dim oSQL As String = "SELECT Ｔ＿図書.登録番号, Ｔ＿図書詳細.ID "
        ' The INNER JOIN means a book is found only if it has rows in both Ｔ＿図書 and Ｔ＿図書詳細.
        oSQL &= "FROM Ｔ＿図書 INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        oSQL &= "WHERE Ｔ＿図書詳細.ID= "
        oSQL &= "@ID"
        ' Only books with 除籍フラグ and 不明図書フラグ both 0 are found.
        oSQL &= " AND Ｔ＿図書.除籍フラグ=0 "
        oSQL &= "AND Ｔ＿図書.不明図書フラグ=0"
        ' GROUP BY collapses duplicate rows from the join; only the first row is read.
        oSQL &= " GROUP BY Ｔ＿図書.登録番号, Ｔ＿図書詳細.ID"

        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = oSQL
            ' The label text holds the ID itself and is compared with Ｔ＿図書詳細.ID.
            oCommand.Parameters.AddWithValue("@ID", lbl_BookCode1.Text)
            oConn.Open()
            oDataReader = oCommand.ExecuteReader()
            ' When no row matches, the message is shown and the function falls through and returns
            ' 0.
            If oDataReader.HasRows = False Then
                If School_Mode = 0 Then
                    Call MessageBox.Show("がいとうの本がありません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    Call MessageBox.Show("該当する本が存在しません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error) 'デフォルトの設定でメッセージを表示する
                End If
                txt_Code.Focus()
            Else
                oDataReader.Read()
                ' The ID is converted to Integer and widened to the Double return type. Returning
                ' from inside the Try still runs the Finally, which closes the reader and the
                ' connection.
                Return CInt(oDataReader("ID"))
            End If

        Catch ex As Exception
            ' The reader and connection are closed here and then closed again in the Finally.
            ' Calling Close a second time on these ADO.NET objects does not throw.
            If Not (oDataReader Is Nothing) Then
                oDataReader.Close()
            End If
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
            Call MessageBox.Show(ex.Message)
            ' 0 is the value YoyakuAdd and YoyakuRankAdd test to mean "no book".
            Return 0
        Finally
            If Not (oDataReader Is Nothing) Then
                oDataReader.Close()
            End If
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        End Try
    End Function

#End Region

#Region "よやくTableへ登録"
    ''' <summary>
    ''' This adds a row to Ｔ＿予約ランク, using the same timestamp and student number as the reservation.
    ''' Unlike YoyakuAdd, it passes every value as a typed parameter.
    ''' </summary>
    Private Function YoyakuRankAdd(ByVal SeitoNo As Double, ByVal BookNo As Integer)
        Dim NowDate As DateTime = DateTime.Now
        Dim oSQL As String = "INSERT INTO Ｔ＿予約ランク ( 予約日,ID, 生徒番号 ) VALUES(@予約日,@ID, @生徒番号)"

        ' The shared connection is opened before BookCODE_ID runs. BookCODE_ID opens its own local
        ' connection, so the two connections are open at the same time.
        oConn.ConnectionString = Connection
        oCommand.Connection = oConn
        oConn.Open()

        Try
            oCommand.CommandText = oSQL
            ' This ID always comes from lbl_BookCode1 through BookCODE_ID, whatever OwnerFormName
            ' is. No rank row is written when the book is not found.
            Dim BookId As Integer = CInt(BookCODE_ID())
            ' Exit Function inside the Try still runs the Finally, so oConn is closed. No
            ' parameters have been added yet, so there is nothing left to clear.
            If BookId = 0 Then Exit Function
            oCommand.Parameters.Add(New SqlParameter("@予約日", SqlDbType.DateTime))
            ' The value is assigned as the text form of NowDate. The DateTime type of the
            ' parameter decides how it is sent when the command executes.
            oCommand.Parameters("@予約日").Value = NowDate.ToString

            ' The ID is sent as Int, matching the Integer it is converted to.
            oCommand.Parameters.Add(New SqlParameter("@ID", SqlDbType.Int))
            oCommand.Parameters("@ID").Value = BookId

            ' Float on the server side matches the Double SeitoNo, so student numbers travel
            ' without conversion.
            oCommand.Parameters.Add(New SqlParameter("@生徒番号", SqlDbType.Float))
            oCommand.Parameters("@生徒番号").Value = SeitoNo

            oCommand.ExecuteNonQuery()
            ' Parameters are cleared only on success. After an exception the three parameters
            ' remain on oCommand, and YoyakuUserSerch clears the collection before it uses the
            ' command.
            oCommand.Parameters.Clear()

        Catch ex As Exception
            Return ex.ToString
        Finally
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        End Try
    End Function

#End Region

#Region "利用者読み込み"
    '利用者読み込み
    Private Function YoyakuUserSerch()

        '予約の場合
        Dim SeitoNo As Double = CDbl(txt_Code.Text)
        ' BookCode is text, but it is passed to YoyakuAdd's Integer BookNo. Option Strict Off
        ' allows the implicit conversion, which throws if the label text is not numeric. CDbl on
        ' txt_Code above throws in the same way for empty or non-numeric text.
        Dim BookCode As String = Me.lbl_BookCode1.Text

        ' A loaded book name means reserve mode; an empty one means list the student's
        ' reservations.
        If Me.txt_BookName.Text <> "" Then
            ' Refused when Sassu() reaches Seigen(); with a limit of 3, a third existing
            ' reservation blocks the fourth.
            If Sassu() >= Seigen() Then

                If School_Mode = 0 Then
                    Call MessageBox.Show("よやくできる本のかずをこえています", "よやくエラー", MessageBoxButtons.OK, MessageBoxIcon.Error) 'デフォルトの設定でメッセージを表示する
                Else
                    Call MessageBox.Show("予約されている可能冊数を超過しています", "予約エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

                txt_Code.Focus()
                Exit Function
            End If
            ' AddResult is Nothing on success or after an early exit. Any string it holds is
            ' exception text from the INSERT.
            Dim AddResult As Object = YoyakuAdd(SeitoNo, BookCode)
            If AddResult IsNot Nothing Then Call MessageBox.Show(AddResult.ToString())
            txt_Code.Focus()
        Else
            '予約の確認
            Grid_Yoyaku.DataSource = Nothing
            ' The grid is detached before the table is cleared and refilled. It is bound again in
            ' the Finally below.
            tblYoyaku.Rows.Clear()
            '予約情報をTable（tblYoyaku）へ読み込む

            Dim Sql As String

            ' With "1", personal columns come back as '******'; the GROUP BY still lists the real
            ' columns.
            If Flg_Yayakumei = "1" Then
                Sql = "SELECT Ｔ＿予約.予約日, "
                Sql &= "Ｔ＿予約.ID, "
                Sql &= "('******')AS 利用者番号, "
                Sql &= "('******')AS 利用者氏名, "
                Sql &= "('******')AS 利用者, "
                Sql &= "'' AS 請求番号, "
                Sql &= "Ｔ＿図書詳細.書名, "
                ' @ImagePath is joined to 'Delete.jpg' on the server to make the 取消 column. The
                ' rows added below build the same path from ImagePath on the client.
                Sql &= "(@ImagePath + 'Delete.jpg') AS 取消, "
                Sql &= "('******')AS ふりがな, "
                Sql &= "('**')AS 性別 "
                ' Ｔ＿図書 and Ｔ＿図書詳細 are both INNER JOINs, so a reservation whose ID is missing from
                ' either table is left out.
                Sql &= "FROM (Ｔ＿図書 INNER JOIN "
                Sql &= "(Ｔ＿予約 LEFT JOIN Ｔ＿利用者 ON Ｔ＿予約.生徒番号 = Ｔ＿利用者.利用者番号) ON Ｔ＿図書.ID = Ｔ＿予約.ID) "
                Sql &= "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID "
                ' The WHERE on Ｔ＿利用者 drops reservations with no matching user, so the LEFT JOIN
                ' acts as an inner join here.
                Sql &= "WHERE Ｔ＿利用者.利用者番号=" & CStr(SeitoNo) & " "
                ' The GROUP BY lists every non-aggregated source column. This collapses join
                ' duplicates to one row per date, book and user combination.
                Sql &= "GROUP BY Ｔ＿予約.予約日, "
                Sql &= "Ｔ＿予約.ID, "
                Sql &= "Ｔ＿利用者.利用者番号, "
                Sql &= "Ｔ＿利用者.利用者氏名, "
                Sql &= "Ｔ＿利用者.利用者, "
                Sql &= "Ｔ＿図書詳細.書名, "
                Sql &= "Ｔ＿利用者.ふりがな, "
                Sql &= "Ｔ＿利用者.性別 "
                ' Newest reservations first; reservations made at the same time are ordered by
                ' book ID.
                Sql &= "ORDER BY Ｔ＿予約.予約日 DESC, "
                Sql &= "Ｔ＿予約.ID ASC "
            Else
                '黒塗りではない
                Sql = "SELECT Ｔ＿予約.予約日, "
                Sql &= "Ｔ＿予約.ID, "
                Sql &= "Ｔ＿利用者.利用者番号, "
                Sql &= "ISNULL(Ｔ＿利用者.利用者氏名,'') As 利用者氏名, "
                Sql &= "ISNULL(Ｔ＿利用者.利用者,'') AS 利用者, "
                Sql &= "'' AS 請求番号, "
                Sql &= "ISNULL(Ｔ＿図書詳細.書名,'')AS 書名, "
                Sql &= "(@ImagePath + 'Delete.jpg') AS 取消, "
                Sql &= "ISNULL(Ｔ＿利用者.ふりがな,'')AS ふりがな, "
                Sql &= "ISNULL(Ｔ＿利用者.性別,'') AS 性別 "
                Sql &= "FROM (Ｔ＿図書 INNER JOIN "
                Sql &= "(Ｔ＿予約 LEFT JOIN Ｔ＿利用者 ON Ｔ＿予約.生徒番号 = Ｔ＿利用者.利用者番号) ON Ｔ＿図書.ID = Ｔ＿予約.ID) "
                Sql &= "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID "
                ' CStr(SeitoNo) puts the number into the SQL as text; for example, 1001 becomes
                ' "1001".
                Sql &= "WHERE Ｔ＿利用者.利用者番号=" & CStr(SeitoNo) & " "
                Sql &= "GROUP BY Ｔ＿予約.予約日, "
                Sql &= "Ｔ＿予約.ID, "
                Sql &= "Ｔ＿利用者.利用者番号, "
                Sql &= "Ｔ＿利用者.利用者氏名, "
                Sql &= "Ｔ＿利用者.利用者, "
                Sql &= "Ｔ＿図書詳細.書名, "
                Sql &= "Ｔ＿利用者.ふりがな, "
                Sql &= "Ｔ＿利用者.性別 "
                Sql &= "ORDER BY Ｔ＿予約.予約日 DESC, "
                Sql &= "Ｔ＿予約.ID ASC "
            End If

            Try
                oConn.ConnectionString = Connection
                oCommand.Connection = oConn
                oCommand.CommandText = Sql
                ' The shared command may still hold parameters from an earlier use, so it is
                ' cleared before @ImagePath is added.
                oCommand.Parameters.Clear()
                ' Appending "" turns Nothing into "", so the parameter never gets a null value.
                oCommand.Parameters.AddWithValue("@ImagePath", ImagePath & "")
                oConn.Open()
                ' oDataReader is not declared in this function, so this is the form-level reader.
                oDataReader = oCommand.ExecuteReader()

                Dim furigana As String

                '読込正常
                Do Until oDataReader.Read = False

                    ' furigana is reset for each row, so a value from the previous row cannot
                    ' carry over.
                    furigana = ""
                    Select Case School_Mode

                        ' When the masked query runs with School_Mode 0, ふりがな is '******'. That
                        ' text goes through the Else branch: StrConv Wide turns it into "＊＊＊＊＊＊",
                        ' and the Hiragana conversion leaves it unchanged.
                        Case 0
                            ' ふりがな arrives as '' rather than DBNull when unmasked, so the empty
                            ' check is the one that falls back to 利用者氏名.
                            If oDataReader("ふりがな") Is DBNull.Value Then
                                'NULLの場合、利用者氏名で処理
                                furigana = CType(oDataReader("利用者氏名"), String).ToString
                            ElseIf oDataReader("ふりがな") = "" Then
                                'NULLの場合、利用者氏名で処理
                                furigana = CType(oDataReader("利用者氏名"), String).ToString
                            Else
                                furigana = oDataReader("ふりがな")
                                ' Widening first means half-width katakana also ends up as
                                ' full-width hiragana after the next conversion.
                                furigana = StrConv(furigana, VbStrConv.Wide) '全角変換
                                furigana = StrConv(furigana, VbStrConv.Hiragana) 'ひらがな変換
                            End If
                        Case Else
                            ' In the masked query 利用者氏名 is '******', so the masking carries into
                            ' this column.
                            furigana = CType(oDataReader("利用者氏名"), String).ToString
                    End Select

                    ' Four row shapes are chosen by whether 請求番号 and ふりがな are null. The order of
                    ' the 12 columns is always the same: flag, date, ID, title, 請求番号, user number,
                    ' name, 利用者, icon path, flag, furigana, 性別.
                    If oDataReader("請求番号") Is DBNull.Value Then
                        If oDataReader("ふりがな") Is DBNull.Value Then
                            'NULLの場合、利用者番号で処理
                            tblYoyaku.Rows.Add(New Object() {False, _
                                                            CDate(oDataReader("予約日")), _
                                                            CInt(oDataReader("ID")), _
                                                            CStr(oDataReader("書名")), _
                                                            "", _
                                                            CStr(oDataReader("利用者番号")), _
                                                            furigana, _
                                                            CStr(oDataReader("利用者")), _
                                                            ImagePath + "Delete.jpg", _
                                                            False, _
                                                            "", _
                                                            CStr(oDataReader("性別"))})
                            ' AcceptChanges marks each new row as Unchanged, so the table does not
                            ' treat the loaded rows as pending inserts.
                            tblYoyaku.AcceptChanges()
                        Else
                            ' In this shape, column 6 gets 利用者氏名 and column 10 gets the converted
                            ' furigana. In the shape used when 請求番号 is present, both columns get
                            ' furigana.
                            tblYoyaku.Rows.Add(New Object() {False, _
                                                            CDate(oDataReader("予約日")), _
                                                            CInt(oDataReader("ID")), _
                                                            CStr(oDataReader("書名")), _
                                                            "", _
                                                            CStr(oDataReader("利用者番号")), _
                                                            CStr(oDataReader("利用者氏名")), _
                                                            CStr(oDataReader("利用者")), _
                                                            ImagePath + "Delete.jpg", _
                                                            False, _
                                                            furigana, _
                                                            CStr(oDataReader("性別"))})
                            tblYoyaku.AcceptChanges()
                        End If

                    Else

                        If oDataReader("ふりがな") Is DBNull.Value Then
                            'NULLの場合、利用者番号で処理
                            tblYoyaku.Rows.Add(New Object() {False, _
                                                            CDate(oDataReader("予約日")), _
                                                            CInt(oDataReader("ID")), _
                                                            CStr(oDataReader("書名")), _
                                                            CStr(oDataReader("請求番号")), _
                                                            CStr(oDataReader("利用者番号")), _
                                                            furigana, _
                                                            CStr(oDataReader("利用者")), _
                                                            ImagePath + "Delete.jpg", _
                                                            False, _
                                                            "", _
                                                            CStr(oDataReader("性別"))})
                            tblYoyaku.AcceptChanges()
                        Else
                            ' Column order must match tblYoyaku: YoyakuAdd reads index 2 as the
                            ' book ID and index 5 as the user number for its duplicate check.
                            tblYoyaku.Rows.Add(New Object() {False, _
                                                            CDate(oDataReader("予約日")), _
                                                            CInt(oDataReader("ID")), _
                                                            CStr(oDataReader("書名")), _
                                                            CStr(oDataReader("請求番号")), _
                                                            CStr(oDataReader("利用者番号")), _
                                                            furigana, _
                                                            CStr(oDataReader("利用者")), _
                                                            ImagePath + "Delete.jpg", _
                                                            False, _
                                                            furigana, _
                                                            CStr(oDataReader("性別"))})
                            tblYoyaku.AcceptChanges()
                        End If

                    End If

                Loop
            Catch ex As Exception
                ' The full exception text is shown, then the reader and connection are closed and
                ' the list stays as far as it was filled.
                Call MessageBox.Show(ex.ToString())
                If Not (oDataReader Is Nothing) Then
                    oDataReader.Close()
                End If
                If Not (oConn Is Nothing) Then
                    oConn.Close()
                End If
                ' Exit Function still runs the Finally, so the grid is bound again with the rows
                ' loaded so far. The txt_Code.Focus call at the end of the function is skipped.
                Exit Function
            Finally
                If Not (oDataReader Is Nothing) Then
                    oDataReader.Close()
                End If
                If Not (oConn Is Nothing) Then
                    oConn.Close()
                End If
                ' Rebinding here covers the normal path and the error path alike.
                Grid_Yoyaku.DataSource = tblYoyaku
            End Try

        End If

        ' Both branches, reserving and listing, end with the cursor in txt_Code, ready for the
        ' next scan.
        txt_Code.Focus()

    End Function
#End Region

#Region "表示文字の設定"
    '画面の文字を学校の種類（Mode）にあわせる
    Private Sub Local_Msg_Set()
        ' Only LOCAL_MSG entries 1, 2, 6, 7 and 8 are set. Any other entries keep whatever value
        ' they already had.
        If School_Mode = 0 Then
            Me.Text = "よやく"
            but_Close.Text = "もどる"

            LOCAL_MSG(1) = "よやくしたひ"
            LOCAL_MSG(2) = "本の" & "なまえ"
            LOCAL_MSG(6) = "なまえ"
            LOCAL_MSG(7) = "りようしゃ"
            LOCAL_MSG(8) = "とりけし"
        Else
            Me.Text = "予約"
            but_Close.Text = "戻る"

            LOCAL_MSG(1) = "予約日"
            LOCAL_MSG(2) = "書名"
            LOCAL_MSG(6) = "利用者氏名"
            LOCAL_MSG(7) = "利用者"
            LOCAL_MSG(8) = "取消"
        End If
    End Sub
#End Region

#Region "帯出禁止・除籍・不明図書の確認"
    '帯出禁止の本なら True
    Private Function Kintai(ByVal IN_B_CODE As Double) As Boolean
        ' Kintai, Joseki and Fumei all pass a fixed column name to BookFlag and differ only in
        ' that name.
        Return BookFlag(IN_B_CODE, "帯出禁止フラグ")
    End Function

    '除籍された本なら True
    Private Function Joseki(ByVal IN_B_CODE As Double) As Boolean
        Return BookFlag(IN_B_CODE, "除籍フラグ")
    End Function

    '不明図書なら True
    Private Function Fumei(ByVal IN_B_CODE As Double) As Boolean
        Return BookFlag(IN_B_CODE, "不明図書フラグ")
    End Function

    '登録番号の本（Ｔ＿図書）のフラグが立っていれば True
    Private Function BookFlag(ByVal IN_B_CODE As Double, ByVal FlagName As String) As Boolean
        Dim oConn As New SqlConnection()
        Dim oCommand As New SqlCommand()
        ' The flag name is joined into the SQL as a column name, because a column name cannot be
        ' passed as a parameter. Each caller in this file passes a literal.
        Dim oSQL As String = "SELECT COUNT(*) FROM Ｔ＿図書 WHERE 登録番号=@BOOK_NO AND " & FlagName & "=1"

        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = oSQL
            ' IN_B_CODE is a Double, so AddWithValue sends a floating-point value to compare with
            ' 登録番号.
            oCommand.Parameters.AddWithValue("@BOOK_NO", IN_B_CODE)
            oConn.Open()
            ' COUNT(*) is read as an Integer. For example, 2 matching rows give 2, and 2 > 0 gives
            ' True; no matching rows give False.
            Return CInt(oCommand.ExecuteScalar()) > 0
        Catch ex As Exception
            ' After the message, control falls off the end of the function, which returns the
            ' Boolean default False.
            MsgBox(ex.Message)
        Finally
            ' The connection is local, and Close does not throw even if Open failed.
            oConn.Close()
        End Try
    End Function
#End Region

#Region "なまえで利用者をさがす"
    'なまえが変わったら前の候補を消す
    Private Sub txt_Name_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Name.TextChanged
        ' Any edit to the name hides the old candidates, so a list never belongs to a different
        ' name.
        LV_User.Items.Clear()
        Panel_User.Visible = False
    End Sub

    'Enter でなまえ（氏名・ふりがな）から利用者をさがし、候補を LV_User に出す
    Private Sub txt_Name_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txt_Name.KeyDown
        ' Or evaluates both sides. The search runs only on Enter with non-blank text; for example,
        ' "  " trims to "" and exits.
        If e.KeyCode <> Keys.Enter Or txt_Name.Text.Trim = "" Then Exit Sub

        Dim oConn As New SqlConnection()
        Dim oCommand As New SqlCommand()
        Dim oDataReader As SqlDataReader = Nothing
        Dim oSQL As String = "SELECT 利用者番号, ISNULL(利用者,'') AS 利用者, "
        ' A 性別 of '1' shows 男, '2' shows 女, and any other value, including NULL, shows an empty
        ' string.
        oSQL &= "CASE 性別 WHEN '1' THEN '男' WHEN '2' THEN '女' ELSE '' END AS 性別_男女, "
        oSQL &= "ISNULL(利用者氏名,'') AS 利用者氏名 "
        oSQL &= "FROM Ｔ＿利用者 "
        ' The same pattern is matched against both the name and the reading. For example, typing
        ' "やま" finds users whose name or ふりがな contains it.
        oSQL &= "WHERE 利用者氏名 LIKE @NAME OR ふりがな LIKE @NAME "
        oSQL &= "ORDER BY 利用者番号"

        LV_User.Items.Clear()
        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = oSQL
            ' The % signs are added here. A % or _ typed by the user also acts as a wildcard.
            oCommand.Parameters.AddWithValue("@NAME", "%" & txt_Name.Text.Trim & "%")
            oConn.Open()
            oDataReader = oCommand.ExecuteReader()
            Do While oDataReader.Read()
                ' The column order is 利用者, gender, name, then user number. UserChoice reads the
                ' number from SubItems(3).
                Dim Item As New ListViewItem(CStr(oDataReader("利用者")))
                Item.SubItems.Add(CStr(oDataReader("性別_男女")))
                Item.SubItems.Add(CStr(oDataReader("利用者氏名")))
                Item.SubItems.Add(CStr(oDataReader("利用者番号")))
                LV_User.Items.Add(Item)
            Loop
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            If Not (oDataReader Is Nothing) Then
                oDataReader.Close()
            End If
            oConn.Close()
        End Try

        ' If the query failed, the list is still empty, so the not-found message follows the error
        ' message.
        If LV_User.Items.Count = 0 Then
            If School_Mode = 0 Then
                MessageBox.Show("ばんごうの人は、いません。", "入力エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show("該当する利用者が存在しません。", "入力エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Exit Sub
        End If
        'この後のフォームの KeyPress が先頭の候補を選び、LV_User へ移る
        Panel_User.Visible = True
        Panel_User.BringToFront()
    End Sub

    ''' <summary>
    ''' A click chooses the item under the mouse, which is already selected when the event fires.
    ''' </summary>
    Private Sub LV_User_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LV_User.Click
        Call UserChoice()
    End Sub

    Private Sub LV_User_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles LV_User.KeyDown
        If e.KeyCode = Keys.Enter Then
            'フォームの KeyPress に利用者番号の検索をもう一度させない
            e.SuppressKeyPress = True
            Call UserChoice()
        End If
    End Sub

    '選んだ利用者の番号で利用者検索（本があれば予約）
    Private Sub UserChoice()
        ' If nothing is selected, the panel stays open and nothing changes.
        If LV_User.SelectedItems.Count = 0 Then Exit Sub
        Dim UserNo As String = LV_User.SelectedItems(0).SubItems(3).Text
        Panel_User.Visible = False
        ' Only the user number, SubItems(3), is passed on, and the panel is already hidden.
        txt_UserCodeText = UserNo
    End Sub

    'キャンセル
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Cancelling keeps the typed name and returns focus to it, so the search can be edited and
        ' run again.
        Panel_User.Visible = False
        txt_Name.Focus()
    End Sub

    Private Sub Grid_Yoyaku_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Grid_Yoyaku.GotFocus
        ' With no rows there is nothing to highlight. Otherwise the current row is selected as a
        ' whole when the grid gains focus.
        If tblYoyaku.Rows.Count > 0 Then
            Grid_Yoyaku.Select(Grid_Yoyaku.CurrentRowIndex)     '行選択
        End If
    End Sub
#End Region

End Class

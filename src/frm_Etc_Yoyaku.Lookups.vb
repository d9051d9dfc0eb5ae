' Loads rows of Ｔ＿予約 into tblYoyaku for display in Grid_Yoyaku, and fills the user and book text
' boxes from Ｔ＿利用者 and Ｔ＿図書詳細 when a code is looked up. SearchUserInfo fills the user boxes and
' then calls YoyakuUserSerch. SearchBookInfo fills the book boxes, stores the book's ID in the
' form field Id, runs the Kintai, Joseki and Fumei checks and then calls YoyakuBookSerch.
' YoyakuBookSerch either adds a row through YoyakuAdd when a user is loaded, or lists the Ｔ＿予約
' rows for the typed book code. YoyakuSearch and YoyakuBookSerch share the form-level oConn,
' oCommand and oDataReader, while the two lookup methods declare their own. When Flg_Yayakumei is
' "1", the queries return fixed asterisk strings in place of user details.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class frm_Etc_Yoyaku
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds tblYoyaku from Ｔ＿予約 and rebinds it to Grid_Yoyaku. A nonzero Id, which
    ''' SearchBookInfo sets from the book it finds, limits the load to that ID's rows. Zero loads
    ''' every row whose user number matches a Ｔ＿利用者 row.
    ''' </summary>
    Private Function YoyakuSearch()

        ' Filled unbound: on Mono, rows added under a bound DataGrid leave it unable to move its
        ' current cell (the cancel column could not be reached).
        Grid_Yoyaku.DataSource = Nothing
        ' Any earlier result is dropped here, so repeated searches replace the rows rather than
        ' append to them.
        tblYoyaku.Rows.Clear()

        Dim strSQL As String
        ' With the flag at "1", the user name, kana and sex columns are literal asterisk strings
        ' and are never selected from Ｔ＿利用者. The user number is still returned because the join
        ' and the WHERE need it.
        If Flg_Yayakumei = "1" Then
            strSQL = "SELECT Ｔ＿予約.予約日, "
            strSQL = strSQL & "Ｔ＿予約.ID, "
            strSQL = strSQL & "Ｔ＿利用者.利用者番号, "
            strSQL = strSQL & "('******')AS 利用者氏名, "
            strSQL = strSQL & "('******')AS 利用者, "
            strSQL = strSQL & "'' AS 請求番号, "
            strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.書名,'')AS 書名, "
            strSQL = strSQL & "(@ImagePath + 'Delete.jpg') AS 取消, "
            strSQL = strSQL & "('******')AS ふりがな, "
            strSQL = strSQL & "('**')AS 性別 "
            strSQL = strSQL & "FROM (Ｔ＿図書 INNER JOIN "
            ' The IS NOT NULL test below makes this LEFT JOIN behave as an inner match, so
            ' reservations whose 生徒番号 has no Ｔ＿利用者 row are left out. The INNER JOINs also drop
            ' rows lacking a Ｔ＿図書 or Ｔ＿図書詳細 match.
            strSQL = strSQL & "(Ｔ＿予約 LEFT JOIN Ｔ＿利用者 ON Ｔ＿予約.生徒番号 = Ｔ＿利用者.利用者番号) ON Ｔ＿図書.ID = Ｔ＿予約.ID) "
            strSQL = strSQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID "
            strSQL = strSQL & "WHERE Ｔ＿利用者.利用者番号 Is Not Null "
            ' Id = 0 leaves the filter out. Id = 42 appends "AND Ｔ＿予約.ID = 42".
            If Id <> 0 Then
                strSQL = strSQL & "AND Ｔ＿予約.ID = " & Id & " "
            End If
            ' Grouping on every selected column collapses identical rows that the joins can
            ' repeat. For example, two Ｔ＿図書 rows sharing one ID would otherwise list each
            ' reservation twice.
            strSQL = strSQL & "GROUP BY Ｔ＿予約.予約日, "
            strSQL = strSQL & "Ｔ＿予約.ID, "
            strSQL = strSQL & "Ｔ＿利用者.利用者番号, "
            strSQL = strSQL & "利用者氏名, "
            strSQL = strSQL & "利用者, "
            strSQL = strSQL & "Ｔ＿図書詳細.書名, "
            strSQL = strSQL & "ふりがな, "
            strSQL = strSQL & "性別 "
            ' Ascending date, then ID, so on a shared date the lower ID comes first.
            strSQL = strSQL & "ORDER BY Ｔ＿予約.予約日 ASC, "
            strSQL = strSQL & "Ｔ＿予約.ID ASC "
        Else
            strSQL = "SELECT Ｔ＿予約.予約日, "
            strSQL = strSQL & "Ｔ＿予約.ID, "
            strSQL = strSQL & "Ｔ＿利用者.利用者番号, "
            ' ISNULL turns missing user text into '', so the CStr calls in the read loop get
            ' strings rather than DBNull for these columns.
            strSQL = strSQL & "ISNULL(Ｔ＿利用者.利用者氏名,'') AS 利用者氏名, "
            strSQL = strSQL & "ISNULL(Ｔ＿利用者.利用者,'') AS 利用者, "
            strSQL = strSQL & "'' AS 請求番号, "
            strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.書名,'')AS 書名, "
            strSQL = strSQL & "(@ImagePath + 'Delete.jpg') AS 取消, "
            strSQL = strSQL & "ISNULL(Ｔ＿利用者.ふりがな,'')AS ふりがな, "
            strSQL = strSQL & "ISNULL(Ｔ＿利用者.性別,'') AS 性別 "
            strSQL = strSQL & "FROM (Ｔ＿図書 INNER JOIN "
            strSQL = strSQL & "(Ｔ＿予約 LEFT JOIN Ｔ＿利用者 ON Ｔ＿予約.生徒番号 = Ｔ＿利用者.利用者番号) ON Ｔ＿図書.ID = Ｔ＿予約.ID) "
            strSQL = strSQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID "
            strSQL = strSQL & "WHERE Ｔ＿利用者.利用者番号 Is Not Null "
            If Id <> 0 Then
                strSQL = strSQL & "AND Ｔ＿予約.ID = " & Id & " "
            End If
            strSQL = strSQL & "GROUP BY Ｔ＿予約.予約日, "
            strSQL = strSQL & "Ｔ＿予約.ID, "
            strSQL = strSQL & "Ｔ＿利用者.利用者番号, "
            strSQL = strSQL & "Ｔ＿利用者.利用者氏名, "
            strSQL = strSQL & "Ｔ＿利用者.利用者, "
            strSQL = strSQL & "Ｔ＿図書詳細.書名, "
            strSQL = strSQL & "Ｔ＿利用者.ふりがな, "
            strSQL = strSQL & "Ｔ＿利用者.性別 "
            strSQL = strSQL & "ORDER BY Ｔ＿予約.予約日 ASC, "
            strSQL = strSQL & "Ｔ＿予約.ID ASC "
        End If

        Try
            ' A connection string can only be set while the connection is closed. The Finally
            ' blocks here and in YoyakuBookSerch close the shared oConn after each use, which is
            ' what makes this assignment possible on the next call.
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = strSQL
            ' oCommand is shared, so a parameter list left over from an earlier search would
            ' otherwise stay attached, and a second @ImagePath would give a duplicate name.
            oCommand.Parameters.Clear()
            ' Appending "" turns a Nothing ImagePath into an empty string, so the parameter always
            ' carries a value when the query builds 取消.
            oCommand.Parameters.Add(New SqlParameter("@ImagePath", ImagePath & ""))

            oConn.Open()

            oDataReader = oCommand.ExecuteReader()

            Dim strYoyakusha As String
            ' Read returns False after the last row. An empty result leaves tblYoyaku empty, and
            ' the grid is still rebound below.
            Do Until oDataReader.Read = False

                ' The four branches differ only in which of 請求番号 and ふりがな are written as "" when
                ' DBNull. The School_Mode name rule applies only when both are present.
                If oDataReader("請求番号") Is DBNull.Value Then
                    If oDataReader("ふりがな") Is DBNull.Value Then

                        ' Values follow tblYoyaku's column order: a False flag, date, ID, 書名,
                        ' 請求番号, 利用者番号, display name, 利用者, image path, a second False flag, ふりがな
                        ' and 性別. The cancel image path is rebuilt from ImagePath in code rather
                        ' than read from the 取消 column.
                        tblYoyaku.Rows.Add(New Object() {False _
                                                            , CDate(oDataReader("予約日")) _
                                                            , CInt(oDataReader("ID")) _
                                                            , CStr(oDataReader("書名")) _
                                                            , "" _
                                                            , CStr(oDataReader("利用者番号")) _
                                                            , CStr(oDataReader("利用者氏名")) _
                                                            , CStr(oDataReader("利用者")) _
                                                            , ImagePath & "Delete.jpg" _
                                                            , False _
                                                            , "" _
                                                            , CStr(oDataReader("性別")) _
                                                            })
                        ' AcceptChanges marks the new row Unchanged, so RowState checks on the
                        ' table see only edits made after loading.
                        tblYoyaku.AcceptChanges()

                    Else

                        tblYoyaku.Rows.Add(New Object() {False _
                                                            , CDate(oDataReader("予約日")) _
                                                            , CInt(oDataReader("ID")) _
                                                            , CStr(oDataReader("書名")) _
                                                            , "" _
                                                            , CStr(oDataReader("利用者番号")) _
                                                            , CStr(oDataReader("利用者氏名")) _
                                                            , CStr(oDataReader("利用者")) _
                                                            , ImagePath & "Delete.jpg" _
                                                            , False _
                                                            , CStr(oDataReader("ふりがな")) _
                                                            , CStr(oDataReader("性別")) _
                                                            })
                        tblYoyaku.AcceptChanges()

                    End If
                Else
                    If oDataReader("ふりがな") Is DBNull.Value Then

                        tblYoyaku.Rows.Add(New Object() {False _
                                                            , CDate(oDataReader("予約日")) _
                                                            , CInt(oDataReader("ID")) _
                                                            , CStr(oDataReader("書名")) _
                                                            , CStr(oDataReader("請求番号")) _
                                                            , CStr(oDataReader("利用者番号")) _
                                                            , CStr(oDataReader("利用者氏名")) _
                                                            , CStr(oDataReader("利用者")) _
                                                            , ImagePath & "Delete.jpg" _
                                                            , False _
                                                            , "" _
                                                            , CStr(oDataReader("性別")) _
                                                            })
                        tblYoyaku.AcceptChanges()

                    Else

                        ' School_Mode 0 shows the ふりがな instead of 利用者氏名 when the ふりがな is
                        ' non-empty. It is widened and then turned to hiragana, so half-width ｶﾀｶﾅ
                        ' becomes カタカナ and then かたかな. Other modes, or an empty ふりがな, keep 利用者氏名.
                        strYoyakusha = ""
                        Select Case School_Mode
                            Case 0
                                If oDataReader("ふりがな") Is DBNull.Value Then
                                    strYoyakusha = CStr(oDataReader("利用者氏名")).ToString
                                Else
                                    If oDataReader("ふりがな") = "" Then
                                        strYoyakusha = CStr(oDataReader("利用者氏名")).ToString
                                    Else
                                        strYoyakusha = CStr(oDataReader("ふりがな"))
                                        strYoyakusha = StrConv(strYoyakusha, VbStrConv.Wide)
                                        strYoyakusha = StrConv(strYoyakusha, VbStrConv.Hiragana)
                                    End If
                                End If

                            Case Else
                                strYoyakusha = CStr(oDataReader("利用者氏名")).ToString
                        End Select

                        tblYoyaku.Rows.Add(New Object() {False _
                                                            , CDate(oDataReader("予約日")) _
                                                            , CInt(oDataReader("ID")) _
                                                            , CStr(oDataReader("書名")) _
                                                            , CStr(oDataReader("請求番号")) _
                                                            , CStr(oDataReader("利用者番号")) _
                                                            , strYoyakusha _
                                                            , CStr(oDataReader("利用者")) _
                                                            , ImagePath & "Delete.jpg" _
                                                            , False _
                                                            , CStr(oDataReader("ふりがな")) _
                                                            , CStr(oDataReader("性別")) _
                                                            })
                        tblYoyaku.AcceptChanges()

                    End If
                End If

            Loop

        Catch objException As Exception
            MessageBox.Show(objException.ToString)

            ' The Catch closes the reader and connection and the Finally closes them again. Close
            ' on an already closed reader or connection does nothing, so the repeated call has no
            ' effect.
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If

            If Not oConn Is Nothing Then
                oConn.Close()
            End If

        Finally
            ' The Finally runs after both a normal finish and the Catch, so the shared oConn is
            ' closed before the next search assigns its connection string.
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If

            If Not oConn Is Nothing Then
                oConn.Close()
            End If

        End Try
        ' The grid is rebound after the Try, so even when the query fails part way it shows the
        ' rows added before the error.
        Grid_Yoyaku.DataSource = tblYoyaku

    End Function

    Private Sub but_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Close.Click

        Close()

    End Sub

    Private Sub but_Search_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Search.Click

        ' Passes this form's Name in OwnerFormName. ShowDialog blocks until the dialog closes.
        Dim fs As New frm_Etc_UserSearch
        fs.OwnerFormName = Me.Name
        fs.ShowDialog()

    End Sub

    Private Sub but_BookSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_BookSearch.Click

    End Sub

    ''' <summary>
    ''' Looks up one Ｔ＿利用者 row by number, fills the user text boxes, then calls YoyakuUserSerch. The
    ''' local connection, command and reader shadow the form-level fields of the same names, so this
    ''' lookup leaves those untouched. Declared with no return type, it returns Nothing.
    ''' </summary>
    Public Function SearchUserInfo(ByVal IN_U_CODE As Double)

        Dim oConn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim oCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim oDataReader As SqlClient.SqlDataReader = Nothing

        Dim strSQL As String
        If Flg_Yayakumei = "1" Then
            strSQL = "SELECT "
            strSQL = strSQL & "('******')AS 利用者番号, "
            strSQL = strSQL & "('******')AS 利用者, "
            strSQL = strSQL & "('**')AS 性別_男女,"
            strSQL = strSQL & "('******')AS 利用者氏名, "
            strSQL = strSQL & "('******')AS ふりがな "
            strSQL = strSQL & "FROM Ｔ＿利用者 "
            ' IN_U_CODE is written into the SQL as text, so a whole number such as 1234 appears as
            ' 1234.
            strSQL = strSQL & "WHERE Ｔ＿利用者.利用者番号=" & IN_U_CODE & " "
            strSQL = strSQL & "ORDER BY Ｔ＿利用者.利用者 ASC,Ｔ＿利用者.性別 ASC"
        Else
            strSQL = "SELECT "
            strSQL = strSQL & "利用者番号, "
            ' The aliases are crossed. The column read below as 利用者 carries Ｔ＿利用者.利用者区分, or '0'
            ' when it is NULL. The column read as 利用者区分 carries Ｔ＿利用者.利用者. The read loop relies on
            ' these aliases.
            strSQL = strSQL & "ISNULL(Ｔ＿利用者.利用者区分,'0')As 利用者,"
            strSQL = strSQL & "ISNULL(Ｔ＿利用者.利用者,'')AS 利用者区分,"
            strSQL = strSQL & "CASE 性別 WHEN '1' THEN '男' WHEN '2' THEN '女' ELSE '' END,"
            strSQL = strSQL & "ISNULL(利用者氏名,'') AS 利用者氏名, "
            strSQL = strSQL & "ふりがな "
            strSQL = strSQL & "FROM Ｔ＿利用者 "
            strSQL = strSQL & "WHERE Ｔ＿利用者.利用者番号=" & IN_U_CODE & " "
            strSQL = strSQL & "ORDER BY Ｔ＿利用者.利用者区分 ASC,Ｔ＿利用者.利用者 ASC "
        End If

        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = strSQL

            oConn.Open()

            oDataReader = oCommand.ExecuteReader()

            ' With no matching user, every user box including txt_Code is cleared, an error worded
            ' by School_Mode is shown and focus returns to txt_Code. Exit Function still passes
            ' through the Finally, and YoyakuUserSerch is not called.
            If oDataReader.HasRows = False Then
                txt_Name.Text = ""
                txt_Gakka.Text = ""
                txt_Gakunen.Text = ""
                txt_Class.Text = ""
                txt_Bangou.Text = ""
                txt_Code.Text = ""
                If School_Mode = 0 Then
                    MessageBox.Show("ばんごうの人は、いません。", "入力エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show("該当する利用者が存在しません。", "入力エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                txt_Code.Focus()

                Exit Function

            End If

            ' The WHERE matches a single number. If several rows matched, each would overwrite the
            ' boxes and the last one read would win.
            Do Until oDataReader.Read = False

                Dim strVal As String = ""
                ' This is the same display-name rule as in YoyakuSearch: School_Mode 0 prefers the
                ' widened hiragana ふりがな and falls back to 利用者氏名 when the ふりがな is NULL or empty.
                Select Case School_Mode
                    Case 0

                        If oDataReader("ふりがな") Is DBNull.Value Then
                            strVal = CStr(oDataReader("利用者氏名")).ToString
                        Else
                            If oDataReader("ふりがな") = "" Then
                                strVal = CStr(oDataReader("利用者氏名")).ToString
                            Else
                                strVal = CStr(oDataReader("ふりがな"))
                                strVal = StrConv(strVal, VbStrConv.Wide)
                                strVal = StrConv(strVal, VbStrConv.Hiragana)
                            End If
                        End If

                    Case Else
                        strVal = CStr(oDataReader("利用者氏名")).ToString
                End Select

                txt_Name.Text = strVal
                ' CStr of a whole Double gives the plain number, so 1234.0 becomes "1234".
                ' YoyakuBookSerch later converts this text back with CDbl.
                txt_Code.Text = CStr(IN_U_CODE)

                ' Under Option Strict Off the string is compared with Case 1 as a number. "1"
                ' selects 一般, and any other numeric value, such as the default "0", selects 団体.
                Select Case CStr(oDataReader("利用者"))
                    Case 1
                        txt_Gakka.Text = "一般"
                    Case Else
                        txt_Gakka.Text = "団体"
                End Select

                ' Because of the crossed aliases above, the 利用者区分 alias holds Ｔ＿利用者.利用者, or ''
                ' when it is NULL.
                txt_Gakunen.Text = CStr(oDataReader("利用者区分"))

            Loop

        Catch objException As Exception
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If

            If Not oConn Is Nothing Then
                oConn.Close()
            End If

            MessageBox.Show(objException.ToString)
        Finally
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If

            If Not oConn Is Nothing Then
                oConn.Close()
            End If
        End Try

        ' This call runs after a normal finish and also after a caught exception, since the Catch
        ' does not leave the function. Only the no-rows path skips it.
        YoyakuUserSerch()

    End Function

    ''' <summary>
    ''' Finds a book by 登録番号 (IN_B_CODE), or by Ｔ＿図書詳細.ID when BookID is nonzero. It fills the four
    ''' book boxes and records the ID in the form field Id. It returns False for a blank
    ''' lbl_BookCode1, no match, a query error, or any of Kintai, Joseki or Fumei returning True;
    ''' otherwise it returns True.
    ''' </summary>
    Public Function SearchBookInfo(ByVal IN_B_CODE As Double, Optional ByVal BookID As Double = 0) As Boolean

        Dim oConn As SqlClient.SqlConnection = New SqlClient.SqlConnection
        Dim oCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim oDataReader As SqlClient.SqlDataReader = Nothing
        Dim strSQL As String

        ' The result starts as True, and each failure path sets it to False before leaving.
        SearchBookInfo = True

        ' lbl_BookCode1 must hold a code even when BookID is given; while it is blank, nothing is
        ' queried.
        If lbl_BookCode1.Text = "" Then
            SearchBookInfo = False
            Exit Function
        End If

        ' strSQL starts as Nothing, which VB string concatenation treats as an empty string.
        strSQL = strSQL & "SELECT "
        strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.書名,'') AS 書名, "
        strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.書名かな,'') AS 書名かな , "
        strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.副書名,'') AS 副書名 , "
        strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.副書名かな,'') AS 副書名かな , "
        strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.叢書名等,'') AS 叢書名等 , "
        strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.叢書名等かな,'') AS 叢書名等かな , "
        strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.著者名,'') AS 著者名, "
        strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.著者名かな,'') AS 著者名かな, "
        strSQL = strSQL & "Ｔ＿図書詳細.ID "

        strSQL = strSQL & "FROM Ｔ＿図書 "
        strSQL = strSQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "

        ' BookID = 0 filters on 登録番号 using IN_B_CODE. Any other BookID filters on the ID, and
        ' IN_B_CODE plays no part in the query.
        If BookID = 0 Then
            strSQL = strSQL & "WHERE 登録番号=" & IN_B_CODE & " "
        Else
            strSQL = strSQL & "WHERE Ｔ＿図書詳細.ID=" & BookID & " "
        End If

        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = strSQL

            oConn.Open()

            oDataReader = oCommand.ExecuteReader()

            ' No match clears the four book boxes but leaves lbl_BookCode1 as typed, and returns
            ' False after the Finally closes the reader and connection.
            If oDataReader.HasRows = False Then
                txt_BookName.Text = ""
                txt_Copy.Text = ""
                txt_Series.Text = ""
                txt_Author.Text = ""
                SearchBookInfo = False
                Exit Function
            End If

            Do Until oDataReader.Read = False
                ' Each text is cut to its first 20 characters. A 25-character 書名 shows characters
                ' 0 to 19, and one of exactly 20 characters is shown whole. ISNULL in the query
                ' keeps these CStr calls away from DBNull.
                If Len(CStr(oDataReader("書名"))) >= 20 Then
                    txt_BookName.Text = CStr(oDataReader("書名")).Substring(0, 20)
                Else
                    txt_BookName.Text = CStr(oDataReader("書名"))
                End If
                If Len(CStr(oDataReader("副書名"))) >= 20 Then
                    txt_Copy.Text = CStr(oDataReader("副書名")).Substring(0, 20)
                Else
                    txt_Copy.Text = CStr(oDataReader("副書名"))
                End If
                If Len(CStr(oDataReader("叢書名等"))) >= 20 Then
                    txt_Series.Text = CStr(oDataReader("叢書名等")).Substring(0, 20)
                Else
                    txt_Series.Text = CStr(oDataReader("叢書名等"))
                End If
                If Len(CStr(oDataReader("著者名"))) >= 20 Then
                    txt_Author.Text = CStr(oDataReader("著者名")).Substring(0, 20)
                Else
                    txt_Author.Text = CStr(oDataReader("著者名"))
                End If

                ' Id is form-level state. YoyakuSearch filters on it, and YoyakuBookSerch falls
                ' back to it when lbl_BookCode1 is blank. If several rows match, the last one read
                ' sets it.
                Id = CInt(oDataReader("ID"))

            Loop

        Catch objException As Exception

            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If

            If Not oConn Is Nothing Then
                oConn.Close()
            End If

            MessageBox.Show(objException.ToString)

            ' A query error returns False and skips the three checks and YoyakuBookSerch.
            SearchBookInfo = False

            Exit Function

        Finally

            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If

            If Not oConn Is Nothing Then
                oConn.Close()
            End If

        End Try

        ' The checks run only for lookups by IN_B_CODE. They are tried in the order Kintai,
        ' Joseki, Fumei. The first one returning True clears lbl_BookCode1 and the book boxes and
        ' returns False, so later checks are not called.
        If BookID = 0 Then

            If Kintai(IN_B_CODE) = True Then
                lbl_BookCode1.Text = ""
                txt_BookName.Text = ""
                txt_Copy.Text = ""
                txt_Series.Text = ""
                txt_Author.Text = ""
                SearchBookInfo = False
                Exit Function
            End If

            If Joseki(IN_B_CODE) = True Then
                lbl_BookCode1.Text = ""
                txt_BookName.Text = ""
                txt_Copy.Text = ""
                txt_Series.Text = ""
                txt_Author.Text = ""
                SearchBookInfo = False
                Exit Function
            End If

            If Fumei(IN_B_CODE) = True Then
                lbl_BookCode1.Text = ""
                txt_BookName.Text = ""
                txt_Copy.Text = ""
                txt_Series.Text = ""
                txt_Author.Text = ""
                SearchBookInfo = False
                Exit Function
            End If

            ' This line is reached only when all three checks return False.
            YoyakuBookSerch()

        End If

        ' This test is separate from the BookID check, so with BookID = 0 and this owner,
        ' YoyakuBookSerch is called twice.
        If OwnerFormName = "frm_12_Ukeire" Then
            YoyakuBookSerch(BookID)
        End If

    End Function

    ''' <summary>
    ''' When a user name is shown, this records a new row through YoyakuAdd for the user in txt_Code
    ''' and the current book. Otherwise it refills tblYoyaku with the existing Ｔ＿予約 rows for the
    ''' code in lbl_BookCode1. Declared with no return type, it returns Nothing.
    ''' </summary>
    Private Function YoyakuBookSerch()

        Dim strUCode As String
        Dim iBCode As Integer
        strUCode = txt_Code.Text

        ' IIf evaluates both arguments, and Option Strict Off converts the result to Integer. A
        ' blank label uses Id, while " 1024 " passes the Trim test and converts to 1024.
        iBCode = IIf(lbl_BookCode1.Text.Trim = "", Id, lbl_BookCode1.Text)

        If txt_Name.Text <> "" Then
            ' Sassu() at or above Seigen() blocks the add. With Seigen() = 3, a Sassu() of 3 shows
            ' the error and adds nothing, while 2 lets the add through.
            If Sassu() >= Seigen() Then
                If School_Mode = 0 Then
                    MessageBox.Show("よやくできる本のかずをこえています", "よやくエラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show("予約されている可能冊数を超過しています", "予約エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Exit Function
            End If

            ' txt_Code must hold a number here because its text goes through CDbl. SearchUserInfo
            ' writes it from the looked-up code at the same time as it fills txt_Name.
            YoyakuAdd(CDbl(strUCode), iBCode)

            ' After the add, the book fields are cleared and focus moves to txt_Code for the next
            ' entry.
            lbl_BookCode1.Text = ""
            txt_BookName.Text = ""
            txt_Copy.Text = ""
            txt_Series.Text = ""
            txt_Author.Text = ""
            txt_Code.Focus()

        Else
            Dim strSQL As String

            ' Unlike in YoyakuSearch, the grid stays bound while the table is cleared and refilled
            ' here.
            tblYoyaku.Rows.Clear()

            If Flg_Yayakumei = "1" Then

                strSQL = "SELECT Ｔ＿予約.予約日, "
                strSQL = strSQL & "Ｔ＿図書詳細.ID, "
                strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.書名,'') AS 書名, "
                strSQL = strSQL & "ISNULL(Ｔ＿図書.請求番号,'') AS 請求番号, "
                strSQL = strSQL & "('******')AS 利用者氏名, "
                strSQL = strSQL & "('******')AS 利用者番号, "
                strSQL = strSQL & "('******')AS 利用者 "
                ' Inner joins throughout mean only Ｔ＿予約 rows with a matching user, detail and book
                ' row appear.
                strSQL = strSQL & "FROM ((Ｔ＿予約 INNER JOIN Ｔ＿利用者 ON Ｔ＿予約.生徒番号 = Ｔ＿利用者.利用者番号) "
                strSQL = strSQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID) "
                strSQL = strSQL & "INNER JOIN Ｔ＿図書 ON Ｔ＿図書詳細.ID = Ｔ＿図書.ID "
                strSQL = strSQL & "WHERE Ｔ＿図書.登録番号 = @BookCode "
                strSQL = strSQL & "GROUP BY "
                strSQL = strSQL & "Ｔ＿予約.予約日, "
                strSQL = strSQL & "Ｔ＿図書詳細.ID, "
                strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.書名,''), "
                strSQL = strSQL & "ISNULL(Ｔ＿図書.請求番号,''), "
                strSQL = strSQL & "Ｔ＿利用者.利用者氏名, "
                strSQL = strSQL & "Ｔ＿利用者.利用者番号, "
                strSQL = strSQL & "Ｔ＿利用者.利用者 "
                ' Newest reservation date first, the reverse of YoyakuSearch's ascending order.
                strSQL = strSQL & "ORDER BY Ｔ＿予約.予約日 DESC,"
                strSQL = strSQL & "Ｔ＿予約.ID ASC"

            Else
                strSQL = "SELECT Ｔ＿予約.予約日, "
                strSQL = strSQL & "Ｔ＿図書詳細.ID, "
                strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.書名,'') AS 書名, "
                strSQL = strSQL & "ISNULL(Ｔ＿図書.請求番号,'') AS 請求番号, "
                strSQL = strSQL & "ISNULL(Ｔ＿利用者.利用者氏名,'') As 利用者氏名, "
                strSQL = strSQL & "Ｔ＿利用者.利用者番号,"
                strSQL = strSQL & "ISNULL(Ｔ＿利用者.利用者,'')AS 利用者 "
                strSQL = strSQL & "FROM ((Ｔ＿予約 INNER JOIN Ｔ＿利用者 ON Ｔ＿予約.生徒番号 = Ｔ＿利用者.利用者番号) "
                strSQL = strSQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿予約.ID = Ｔ＿図書詳細.ID) "
                strSQL = strSQL & "INNER JOIN Ｔ＿図書 ON Ｔ＿図書詳細.ID = Ｔ＿図書.ID "
                strSQL = strSQL & "WHERE Ｔ＿図書.登録番号 = @BookCode "
                strSQL = strSQL & "GROUP BY "
                strSQL = strSQL & "Ｔ＿予約.予約日, "
                strSQL = strSQL & "Ｔ＿図書詳細.ID, "
                strSQL = strSQL & "ISNULL(Ｔ＿図書詳細.書名,''), "
                strSQL = strSQL & "ISNULL(Ｔ＿図書.請求番号,''), "
                strSQL = strSQL & "ISNULL(Ｔ＿利用者.利用者氏名,''), "
                strSQL = strSQL & "Ｔ＿利用者.利用者番号, "
                strSQL = strSQL & "ISNULL(Ｔ＿利用者.利用者,'') "
                strSQL = strSQL & "ORDER BY Ｔ＿予約.予約日 DESC,"
                strSQL = strSQL & "Ｔ＿予約.ID ASC"
            End If

            Try
                oConn.ConnectionString = Connection
                oCommand.Connection = oConn
                oCommand.CommandText = strSQL
                ' The command is shared with YoyakuSearch, whose @ImagePath would still be
                ' attached without this clear.
                oCommand.Parameters.Clear()
                ' Appending "" turns a Nothing label text into an empty string before it is sent
                ' as @BookCode.
                oCommand.Parameters.Add(New SqlParameter("@BookCode", lbl_BookCode1.Text & ""))

                oConn.Open()

                oDataReader = oCommand.ExecuteReader()

                Do Until oDataReader.Read = False

                    ' This row has ten values with no cancel image, unlike the twelve-value rows
                    ' built in YoyakuSearch.
                    tblYoyaku.Rows.Add(New Object() {False _
                                                        , CDate(oDataReader("予約日")) _
                                                        , CInt(oDataReader("ID")) _
                                                        , CStr(oDataReader("書名")) _
                                                        , CStr(oDataReader("請求番号")) _
                                                        , CStr(oDataReader("利用者番号")) _
                                                        , CStr(oDataReader("利用者氏名")) _
                                                        , CStr(oDataReader("利用者")) _
                                                        , "" _
                                                        , False _
                                                        })

                    ' Each loaded row is marked Unchanged, as in YoyakuSearch.
                    tblYoyaku.AcceptChanges()

                Loop

            Catch objException As Exception

                ' The error is shown; the Finally still closes the reader and connection.
                MessageBox.Show(objException.ToString)
                Exit Function

            Finally

                If Not oDataReader Is Nothing Then
                    oDataReader.Close()
                End If

                If Not oConn Is Nothing Then
                    oConn.Close()
                End If

            End Try

        End If
        ' This line is reached after either branch, unless the limit message or a query error has
        ' already left the function.
        txt_Code.Focus()

    End Function

End Class

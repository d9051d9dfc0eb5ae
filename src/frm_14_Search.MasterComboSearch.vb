Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System

Partial Public Class frm_14_Search
    Inherits System.Windows.Forms.Form

    '*********************************************************************************
    '　機能：コンボボックスの項目作成
    '　引数：項目名(ItemName), コンボボックス(Obj)
    '　戻値：エラー時はエラーメッセージ
    '*********************************************************************************
    Private Function CreateComboItem(ByVal ItemName As String, ByVal Obj As ComboBox)

        ' Holds the query chosen by ItemName. It stays empty when no master table applies, which
        ' selects the fixed yes/no list at the end of the function.
        Dim SQlStr As String
        Dim dtr As SqlDataReader = Nothing
        Dim dbConnection As SqlConnection = New SqlConnection
        Dim dbCommand As SqlCommand = New SqlCommand

        ' Each branch aliases its value column as コンボ内容, so the one read loop below serves every
        ' master. Each also drops blank and NULL values so they never show as choices.
        Select Case ItemName
            Case "媒体種別"
                SQlStr = "SELECT "
                SQlStr += "媒体種別 AS コンボ内容 "
                SQlStr += "FROM Ｔ＿媒体種別マスタ "
                SQlStr += "WHERE 媒体種別<>'' AND 媒体種別 IS NOT NULL  "
                SQlStr += "ORDER BY ID ASC "

            ' GROUP BY removes duplicate publisher names, and this list is sorted by name rather
            ' than by master ID.
            Case "出版社"
                SQlStr = "SELECT "
                SQlStr += "出版社 AS コンボ内容 "
                SQlStr += "FROM Ｔ＿出版社マスタ "
                SQlStr += "WHERE 出版社<>'' AND 出版社 IS NOT NULL "
                SQlStr += "GROUP BY 出版社 "
                SQlStr += "ORDER BY 出版社 ASC "

            Case "財源"
                SQlStr = "SELECT "
                SQlStr += "受入財源 AS コンボ内容 "
                SQlStr += "FROM Ｔ＿受入財源マスタ "
                SQlStr += "WHERE 受入財源<>'' AND 受入財源 IS NOT NULL "
                SQlStr += "ORDER BY ID ASC "

            Case "受入先"
                SQlStr = "SELECT "
                SQlStr += "受入先 AS コンボ内容 "
                SQlStr += "FROM Ｔ＿受入先マスタ "
                SQlStr += "WHERE 受入先<>'' AND 受入先 IS NOT NULL "
                SQlStr += "ORDER BY ID ASC "

            Case "保管場所"
                SQlStr = "SELECT "
                SQlStr += "保管場所 AS コンボ内容 "
                SQlStr += "FROM Ｔ＿保管場所マスタ "
                SQlStr += "WHERE 保管場所<>'' AND 保管場所 IS NOT NULL "
                SQlStr += "ORDER BY ID ASC "

            ' Both 不明理由 and 除籍理由 take their choices from the same 除籍理由 master, deduplicated and
            ' sorted by name.
            Case "不明理由", "除籍理由"
                SQlStr = "SELECT "
                SQlStr += "除籍理由 AS コンボ内容 "
                SQlStr += "FROM Ｔ＿除籍理由マスタ "
                SQlStr += "WHERE 除籍理由<>'' AND 除籍理由 IS NOT NULL "
                SQlStr += "GROUP BY 除籍理由 "
                SQlStr += "ORDER BY 除籍理由 ASC "

            ' Any other item name leaves the query empty, and the combo gets the fixed
            ' blank/はい/いいえ list instead.
            Case Else
                SQlStr = ""
        End Select

        If SQlStr.Trim <> "" Then
            Try
                '''' DBをオープン
                dbConnection.ConnectionString = Connection
                dbCommand.Connection = dbConnection
                dbCommand.CommandText = SQlStr
                dbConnection.Open()
                dtr = dbCommand.ExecuteReader
                ' Clearing first keeps repeated calls from appending duplicates. The leading blank
                ' entry, selected at index 0, lets the user leave this condition unset.
                Obj.Items.Clear()
                Obj.Items.Add("")
                While dtr.Read()
                    ' Each value is trimmed, so a padded entry such as "ABC  " is listed as "ABC".
                    ' The WHERE clause has already excluded NULL, so the String conversion never
                    ' sees DBNull.
                    Obj.Items.Add(CType(dtr.Item("コンボ内容"), String).Trim)
                End While
                Obj.SelectedIndex = 0

            Catch ex As Exception
                If Not dtr Is Nothing Then
                    dtr.Close()  'DataReaderオブジェクトのクローズ
                End If
                If Not dbConnection Is Nothing Then
                    dbConnection.Close() 'DB接続オブジェクトのクローズ
                End If
                ' The exception message is the only failure signal callers get. Finally still runs
                ' after this Return.
                Return ex.Message
            Finally
                If Not dtr Is Nothing Then
                    dtr.Close()  'DataReaderオブジェクトのクローズ
                End If
                If Not dbConnection Is Nothing Then
                    dbConnection.Close() 'DB接続オブジェクトのクローズ
                End If
            End Try

            ' On success nothing is assigned, so the function, which has no declared type, returns
            ' Nothing.
            Exit Function
        End If

        '残りの3件
        Obj.Items.Clear()
        ' Fallback list for item names without a master table: blank (selected), はい, いいえ.
        Obj.Items.Add("")
        Obj.Items.Add("はい")
        Obj.Items.Add("いいえ")
        Obj.SelectedIndex = 0

    End Function

    ''' <summary>
    ''' Copies up to three search rows into SearchKey and builds WHERE text with SqlWhere. It then
    ''' passes that text to CreateGrid_editingList, which refills the grid.
    ''' </summary>
    Private Sub but_search_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_search.Click
        Dim SqlStr As String
        Dim i As Integer

        Me.Cursor = Cursors.WaitCursor

        ' A DataGridTableStyle applies only to a table whose name equals its MappingName.
        tblStyle.MappingName = "検索"

        '検索項目の初期化
        For i = 0 To 3
            ' All four slots are blanked first, so a row left empty on this click does not keep
            ' the previous search's values.
            SearchKey(i).SearchItemName = ""
            SearchKey(i).SearchItemFrom = ""
            SearchKey(i).SearchItemTo = ""
        Next

        If cob_item1.Text.Trim <> "" Then
            SearchKey(0).SearchItemName = cob_item1.Text.Trim
            ' Select Case True takes the first visible input: the value combo, then the date box,
            ' otherwise the plain text box. Date text that IsDate rejects, such as "abc", becomes
            ' an empty From value instead of being passed on.
            Select Case True
                Case cob_start1.Visible
                    SearchKey(0).SearchItemFrom = cob_start1.Text.Trim
                    SearchKey(0).SearchItemTo = ""
                Case txt_Date1.Visible
                    If IsDate(txt_Date1.Text) = True Then
                        SearchKey(0).SearchItemFrom = txt_Date1.Text.Trim
                    Else
                        SearchKey(0).SearchItemFrom = ""
                    End If
                Case Else
                    SearchKey(0).SearchItemFrom = txt_start1.Text.Trim
            End Select
            ' The AND/OR choice is stored on this row's key and decides how the row is joined to
            ' the other conditions.
            If lbl_and.Checked = True Then
                SearchKey(0).SearchItemJoin = " AND "
            Else
                SearchKey(0).SearchItemJoin = " OR "
            End If
        End If

        If cob_item2.Text.Trim <> "" Then
            SearchKey(1).SearchItemName = cob_item2.Text.Trim
            Select Case True
                Case cob_start2.Visible
                    SearchKey(1).SearchItemFrom = cob_start2.Text.Trim
                    SearchKey(1).SearchItemTo = ""
                Case txt_Date3.Visible
                    If IsDate(txt_Date3.Text) = True Then
                        SearchKey(1).SearchItemFrom = txt_Date3.Text.Trim
                    Else
                        SearchKey(1).SearchItemFrom = ""
                    End If

                Case Else
                    SearchKey(1).SearchItemFrom = txt_start2.Text.Trim
            End Select
            If lbl_and2.Checked = True Then
                SearchKey(1).SearchItemJoin = " AND "
            Else
                SearchKey(1).SearchItemJoin = " OR "
            End If
        End If

        ' The third row follows the same visible-input order but assigns no join setting of its
        ' own.
        If cob_item3.Text.Trim <> "" Then
            SearchKey(2).SearchItemName = cob_item3.Text.Trim
            Select Case True
                Case cob_start3.Visible
                    SearchKey(2).SearchItemFrom = cob_start3.Text.Trim
                    SearchKey(2).SearchItemTo = ""
                Case txt_Date5.Visible
                    If IsDate(txt_Date5.Text) = True Then
                        SearchKey(2).SearchItemFrom = txt_Date5.Text.Trim
                    Else
                        SearchKey(2).SearchItemFrom = ""
                    End If

                Case Else
                    SearchKey(2).SearchItemFrom = txt_start3.Text.Trim
            End Select
        End If

        ' The WHERE text is built only after every SearchKey slot has been set for this click.
        SqlStr = SqlWhere()
        CreateGrid_editingList(SqlStr)

        ' The cursor goes back to the arrow once the grid has been rebuilt.
        Me.Cursor = Cursors.Arrow

    End Sub

End Class

' Fills combo boxes with entries from master tables and runs a search built from three text boxes.
' For search, but_search_Click loads the form-level SearchKey array and then calls SqlWhere. The
' resulting SQL text goes to getDataCount, then to getData only when fewer than 1000 rows match,
' and finally to CreateGrid_editingList. Along the way the count is stored in Rec_Count.
Imports System.Math
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Partial Public Class frm_13_Search

    Inherits System.Windows.Forms.Form

    '------------------------------------------
    'コンボボックスにマスタ（対象項目）の内容を追加する
    '------------------------------------------
    Private Function CreateComboItem(ByVal ItemName As String, ByVal Obj As ComboBox)
        ' The connection and command exist before the Try, so the Catch and Finally blocks can
        ' close them whatever happens.
        Dim cn As New SqlConnection
        Dim com As New SqlCommand
        Dim sql As String
        Dim rd As SqlDataReader

        ' Every query aliases its column as コンボ内容 so the read loop needs one column name. 出版社 and
        ' 除籍理由 use GROUP BY to drop duplicates and sort by name. The other queries keep master ID
        ' order. 不明理由 and 除籍理由 both read the 除籍理由 table.
        Select Case ItemName
            Case "媒体種別"
                sql = "SELECT "
                sql &= "媒体種別 AS コンボ内容 "
                sql &= "FROM Ｔ＿媒体種別マスタ "
                sql &= "WHERE 媒体種別<>'' AND 媒体種別 IS NOT NULL  "
                sql &= "ORDER BY ID ASC "
            Case "出版社"
                sql = "SELECT "
                sql &= "出版社 AS コンボ内容 "
                sql &= "FROM Ｔ＿出版社マスタ "
                sql &= "WHERE 出版社<>'' AND 出版社 IS NOT NULL "
                sql &= "GROUP BY 出版社 "
                sql &= "ORDER BY 出版社 ASC "
            Case "財源"
                sql = "SELECT "
                sql &= "受入財源 AS コンボ内容 "
                sql &= "FROM Ｔ＿受入財源マスタ "
                sql &= "WHERE 受入財源<>'' AND 受入財源 IS NOT NULL "
                sql &= "ORDER BY ID ASC "
            Case "受入先"
                sql = "SELECT "
                sql &= "受入先 AS コンボ内容 "
                sql &= "FROM Ｔ＿受入先マスタ "
                sql &= "WHERE 受入先<>'' AND 受入先 IS NOT NULL "
                sql &= "ORDER BY ID ASC "
            Case "保管場所"
                sql = "SELECT "
                sql &= "保管場所 AS コンボ内容 "
                sql &= "FROM Ｔ＿保管場所マスタ "
                sql &= "WHERE 保管場所<>'' AND 保管場所 IS NOT NULL "
                sql &= "ORDER BY ID ASC "
            Case "不明理由", "除籍理由"
                sql = "SELECT "
                sql &= "除籍理由 AS コンボ内容 "
                sql &= "FROM Ｔ＿除籍理由マスタ "
                sql &= "WHERE 除籍理由<>'' AND 除籍理由 IS NOT NULL "
                sql &= "GROUP BY 除籍理由 "
                sql &= "ORDER BY 除籍理由 ASC "

            ' Any other item name leaves the SQL empty, which selects the fixed yes/no list below.
            Case Else
                sql = ""
        End Select


       If sql.Trim <> "" Then
            '------------------------------------------
            'マスタテーブルの内容を読み込む
            '------------------------------------------
            Try
                'データベースに接続
                cn.ConnectionString = Connection
                com.Connection = cn
                com.CommandText = sql

                cn.Open()
                rd = com.ExecuteReader
                Obj.Items.Clear()
                ' A blank first entry, selected below, lets the combo start with no value chosen.
                Obj.Items.Add("")
                While (rd.Read() = True)
                    ' The WHERE clauses exclude NULL and empty values, so each row converts to a
                    ' non-empty string before trimming.
                    Obj.Items.Add(CStr(rd.Item("コンボ内容")).Trim)
                End While
                Obj.SelectedIndex = 0
                '-------------------------------
                'エラーが発生した時の処理
                '-------------------------------
            Catch ex As Exception
                ' On failure the reader and connection are closed and the message is returned. On
                ' success the function returns Nothing, since it has no Return and no declared
                ' type.
                If Not rd Is Nothing Then
                    rd.Close()
                End If
                If Not cn Is Nothing Then
                    cn.Close()
                End If

                Return ex.Message
            Finally

                ' データリーダーがNULLでは無かったら

                If Not rd Is Nothing Then
                    rd.Close()
                End If

                ' コネクションがNULLでは無かったら

                If Not cn Is Nothing Then
                    cn.Close()
                End If

            End Try
        Else
            ' For example, CreateComboItem("X", cb) leaves cb with "", "はい" and "いいえ", with the
            ' blank entry selected.
            Obj.Items.Clear()
            Obj.Items.Add("")
            Obj.Items.Add("はい")
            Obj.Items.Add("いいえ")
            Obj.SelectedIndex = 0
        End If

    End Function


    Private Sub but_search_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_search.Click
        Dim SQL_sentence As String
        Dim Rec_Count_Read As Integer

        Rec_Count_Read = 0
        tblStyle.MappingName = "検索"

        ' All four keys are blanked first, so values from a previous search never carry over, and
        ' key 3 stays empty.
        For count_Key As Integer = 0 To 3
            SearchKey(count_Key).SearchItemName = ""
            SearchKey(count_Key).SearchItemFrom = ""
            SearchKey(count_Key).SearchItemTo = ""
        Next

        ' Text is copied as typed, so an empty box gives an empty From value.
        SearchKey(0).SearchItemName = "書名"
        SearchKey(0).SearchItemFrom = txt_Syomei.Text


        SearchKey(1).SearchItemName = "著者名"
        SearchKey(1).SearchItemFrom = txt_Tyosyamei.Text

        SearchKey(2).SearchItemName = "内容"
        SearchKey(2).SearchItemFrom = txt_Naiyou.Text


        '-------------------------------
        'SQL文を取得
        '-------------------------------
        SQL_sentence = SqlWhere()

        '-------------------------------------------------------------------
        'レコード数を取得する．
        '-------------------------------------------------------------------
        Rec_Count_Read = getDataCount(SQL_sentence, Connection)
        ' The count is kept in the form-level Rec_Count, which is also passed to getData.
        Rec_Count = Rec_Count_Read

        ' With zero matches the grid is still built from the same SQL.
        If Rec_Count_Read = 0 Then
            With New frm_Ex_Msgbox

                Dim strMessage As String = ""


                CreateGrid_editingList(SQL_sentence)
            End With
        Else
            '-------------------------------------------------------------------
            'レコード数が1000件未満だったらデータを取得
            '-------------------------------------------------------------------
            If Rec_Count < 1000 Then
                getData(SQL_sentence, Connection, Rec_Count)
            Else
                Me.Cursor = Cursors.WaitCursor
            End If

            CreateGrid_editingList(SQL_sentence)
        End If
        ' Every path ends here, so the wait cursor set above is always reset.
        Me.Cursor = Cursors.Arrow

    End Sub

 
End Class

' Sets up a book search screen. On load it reads an optional settings XML for the reservation
' flag, fills the caption strings, creates the empty result table and its grid style, and lays out
' panels and the sort combo boxes. Set_SQL runs the search query, adds an ORDER BY built from a
' sort XML, fills the shared data set's 検索 table and rebinds the grid to it. Flg_Yoyaku is shared
' by both steps: it decides whether the grid has a 予約 column and whether the query returns one.
' The focus and mouse handlers track the current input box in forcurs and nMouseForcus, and each
' on-screen key adds its caption to the box that forcurs names.
Option Explicit On 

Imports System.Data.SqlClient

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The order of calls matters: the settings file sets Flg_Yoyaku, Local_Msg_Set fills
    ''' LOCAL_MSG, and only then can CreateStyle read both to build the grid columns.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim I As Integer
        Dim fontData As String

        ' forcurs 0 names no input box, so M_Btm_Click's Select Case matches nothing and a key
        ' press adds no text until one of the four boxes has had focus.
        forcurs = 0
        Me.ActiveControl = txt_KeyWord
        ' The keyword panel starts highlighted to match the keyword box, which is made the active
        ' control just above.
        pl_Keyword.BackColor = Color.Yellow
        pl_name.BackColor = Nothing
        pl_Author.BackColor = Nothing
        pl_Content.BackColor = Nothing
        txt_Syomei.Text = ""
        txt_Tyosyameir.Text = ""
        txt_Naiyou.Text = ""

        ' The settings file is optional. Without it, School_Mode, Strubg and Flg_Yoyaku keep their
        ' previous values, and any Flg_Yoyaku other than 1 leaves 予約 out of both the grid and the
        ' query.
        If System.IO.File.Exists(School) = True Then
            I = 1
            Dim xmlRead As New System.Xml.XmlTextReader(School)
            ' With XmlResolver set to Nothing, the reader does not fetch external resources such
            ' as DTDs named in the file.
            xmlRead.XmlResolver = Nothing
            ' Each element whose local name matches is read with ReadString. A non-numeric Mode or
            ' Flg_Yoyaku value makes CInt throw, and nothing in this handler catches it.
            While xmlRead.Read

                Select Case xmlRead.LocalName
                    Case "Mode"
                        School_Mode = CInt(xmlRead.ReadString())
                    Case "UseMstDir"
                        Strubg = xmlRead.ReadString()
                    Case "Flg_Yoyaku"
                        Flg_Yoyaku = CInt(xmlRead.ReadString())
                End Select
            End While
            xmlRead.Close()
        End If


        ' The sort settings file is read on every search by Set_SQL, so a change to it takes
        ' effect on the next search without a restart.
        KensakuFILENAME = Application.StartupPath & "\Database\" & "NarabikaeKensaku.xml"
        ' ImagePath has its backslashes turned into forward slashes (a startup path of C:\App
        ' gives C:/App/Images/). Set_SQL writes it as the prefix of the image paths in the query,
        ' while ImagePath2 keeps the backslashes.
        ImagePath = (Application.StartupPath & "\Images\").Replace("\", "/")   'よみこみ
        Connection = MC.Str.GetServerConnection()
        ImagePath2 = Application.StartupPath & "\Images\" 'よみこみ
        ' This must run before CreateStyle, which takes its column headers from LOCAL_MSG(2) to
        ' LOCAL_MSG(6).
        Call Local_Msg_Set()

        ' CreateTable must come first, because CreateStyle binds the grid to tblSearch and reads
        ' its DataView.
        Call CreateTable()
        Call CreateStyle()

        ' CurrentCell only names a real row when the table has rows. lastRow records the selected
        ' row index for later use.
        If tblSearch.Rows.Count <> 0 Then '該当データがある場合のみ行を選択する
            Grid_Search.Select(Grid_Search.CurrentCell.RowNumber)
            I = Grid_Search.CurrentCell.RowNumber
            Grid_Search.Select(I)
            lastRow = I
        End If

        ' The screen opens in its search layout: Panel5 and the three labels and pictures are
        ' hidden, and the search panels and buttons are shown.
        With Me
            .Panel5.Visible = False
            .Panel1.Visible = True
            .Panel2.Visible = True
            .Panel3.Visible = True
            .Panel6.Visible = True
            .Panel4.Visible = True
            .M_Bre.Visible = True
            .M_Bdel.Visible = True
            .M_Bsp.Visible = True
            .Label4.Visible = False
            .Label5.Visible = False
            .Label8.Visible = False
            .PictureBox4.Visible = False
            .PictureBox3.Visible = False
            .PictureBox1.Visible = False
            ' All three sort combo boxes get their items from the same CreateComboItem while
            ' GroupBox1 is visible, and the group is hidden again afterwards.
            .GroupBox1.Visible = True
            Call CreateComboItem(.cob_Narabi1)
            Call CreateComboItem(.cob_Narabi2)
            Call CreateComboItem(.cob_Narabi3)
            .GroupBox1.Visible = False

            ' With KeyPreview on, the form receives key events before the focused control does.
            .KeyPreview = True
        End With

    End Sub

    '******************************************************************************
    '機能      :データテーブルを作成する
    '返り値    : なし
    '******************************************************************************
    Private Sub CreateTable()


        'データテーブル作成
        ' 読み込んだデータを削除
        tblSearch.Clear()

        ' データテーブルの定義をクリア
        tblSearch.Columns.Clear()

        ' データテーブル定義作成
        tblSearch.Columns.Add(New DataColumn("書名", GetType(String)))
        ' tblSearch is reset to a ten-column schema. Clear and Columns.Clear come first so that a
        ' repeat call starts empty instead of throwing on duplicate column names. The grid styles
        ' find 書名, 著者名, 出版社, 予約 and 詳細 by these exact names, so renaming one here also needs the
        ' matching MappingName in CreateStyle.
        tblSearch.Columns.Add(New DataColumn("著者名", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("出版社", GetType(String)))
        ' The count and ID columns are typed Long, so rows put in this table need numeric values
        ' there, not text.
        tblSearch.Columns.Add(New DataColumn("蔵書数", GetType(Long)))
        tblSearch.Columns.Add(New DataColumn("貸出可能冊数", GetType(Long)))
        tblSearch.Columns.Add(New DataColumn("予約", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("詳細", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("ID", GetType(Long)))
        tblSearch.Columns.Add(New DataColumn("帯出禁止数", GetType(Long)))
        tblSearch.Columns.Add(New DataColumn("請求番号", GetType(String)))

    End Sub

#Region "データグリッドスタイルを作成する"
    '************************************************************************************************
    '* 機能名      Create_Style                      *
    '* 機能概略    データグリッドスタイルを作成する                                                 *
    '* 返り値      なし(0)                                                                         *
    '* 機能説明    データグリッドのスタイルを定義する                                     *
    '* 備考        なし                                                                             *
    '* 初版作成日  2002.04.18　　                                                   *
    '* 最終変更日  2002.04.18                                                                       *
    '************************************************************************************************
    Private Sub CreateStyle()


        ' One table style drives the grid. Set_SQL later sets its MappingName to 検索 so that it
        ' applies to the query result table.
        tblStyle = New DataGridTableStyle()                 'データグリッドスタイル作成
        Grid_Search.TableStyles.Add(tblStyle)               'データグリッドスタイル設定

        ' データグリッドを作成する
        tblStyle.PreferredRowHeight = 30        '行間更新
        tblStyle.RowHeadersVisible = True
        tblStyle.AllowSorting = False

        ' 書名
        Dim Txt_Work_title As New DataGridTextAlignColumn   '書名カラム作成
        ' The header comes from LOCAL_MSG, so Local_Msg_Set must already have run. MappingName
        ' must equal the DataColumn name for the column to show.
        Txt_Work_title.HeaderText = LOCAL_MSG(2)
        Txt_Work_title.MappingName = "書名"
        Txt_Work_title.Width = 280
        Txt_Work_title.NullText = ""
        Txt_Work_title.Alignment = HorizontalAlignment.Center
        Txt_Work_title.TextAlign = HorizontalAlignment.Left
        Txt_Work_title.TextBox.BackColor = Grid_Search.SelectionBackColor
        Txt_Work_title.TextBox.ImeMode = ImeMode.Hiragana
        Txt_Work_title.TextBox.Font = Grid_Search.Font
        tblStyle.GridColumnStyles.Add(Txt_Work_title)

        ' 著者名
        Dim Txt_Work_Writer As New DataGridTextAlignColumn  '著者名カラム作成
        Txt_Work_Writer.HeaderText = LOCAL_MSG(3)
        Txt_Work_Writer.MappingName = "著者名"
        Txt_Work_Writer.Width = 280
        Txt_Work_Writer.NullText = ""
        Txt_Work_Writer.Alignment = HorizontalAlignment.Center
        Txt_Work_Writer.TextAlign = HorizontalAlignment.Left
        Txt_Work_Writer.TextBox.BackColor = Grid_Search.SelectionBackColor
        Txt_Work_Writer.TextBox.ImeMode = ImeMode.Hiragana
        Txt_Work_Writer.TextBox.Font = Grid_Search.Font
        tblStyle.GridColumnStyles.Add(Txt_Work_Writer)

        ' 出版社
        Dim Txt_Work_Syuppan As New DataGridTextAlignColumn '出版社カラム作成
        Txt_Work_Syuppan.HeaderText = LOCAL_MSG(4)
        Txt_Work_Syuppan.MappingName = "出版社"
        Txt_Work_Syuppan.Width = 180
        Txt_Work_Syuppan.NullText = ""
        Txt_Work_Syuppan.Alignment = HorizontalAlignment.Center
        Txt_Work_Syuppan.TextAlign = HorizontalAlignment.Left
        Txt_Work_Syuppan.TextBox.BackColor = Grid_Search.SelectionBackColor
        Txt_Work_Syuppan.TextBox.ImeMode = ImeMode.Hiragana
        Txt_Work_Syuppan.TextBox.Font = Grid_Search.Font
        tblStyle.GridColumnStyles.Add(Txt_Work_Syuppan)

        ' Both are declared outside the If. 詳細 is always added, but 予約 only when Flg_Yoyaku is 1,
        ' the same test Set_SQL uses to select a 予約 value. The grid shows columns in the order
        ' they are added here.
        Dim Txt_Work_Yoyaku As DataGridImageTextBoxColumn   '予約
        Dim Txt_Work_Syousai As DataGridImageTextBoxColumn  '詳細カラム作成

        ' 予約    20181119 Redmine#1644
        If Flg_Yoyaku = 1 Then
            Txt_Work_Yoyaku = New DataGridImageTextBoxColumn
            Txt_Work_Yoyaku.HeaderText = LOCAL_MSG(5)
            Txt_Work_Yoyaku.MappingName = "予約"
            Txt_Work_Yoyaku.Alignment = HorizontalAlignment.Center
            ' The widths are fixed in pixels: 280 + 280 + 180 + 90 + 110 plus the 25-pixel row
            ' header gives 965 with the reservation column, or 875 without it.
            Txt_Work_Yoyaku.Width = 90
            tblStyle.GridColumnStyles.Add(Txt_Work_Yoyaku)
        End If

        ' 詳細
        Txt_Work_Syousai = New DataGridImageTextBoxColumn
        Txt_Work_Syousai.HeaderText = LOCAL_MSG(6)
        Txt_Work_Syousai.MappingName = "詳細"
        Txt_Work_Syousai.Alignment = HorizontalAlignment.Center
        Txt_Work_Syousai.Width = 110
        tblStyle.GridColumnStyles.Add(Txt_Work_Syousai)

        ' 奇数行の背景色と偶数行の背景色を設定
        tblStyle.AlternatingBackColor = Color.Lavender
        ' Rows alternate between the default background and Lavender, with slate grid lines set
        ' both here and on the grid itself.
        tblStyle.GridLineColor = Color.SlateGray

        'データ保持
        Dim cm As CurrencyManager
        ' cm and dv reach the view the grid shows. For a DataTable source, the CurrencyManager's
        ' List is the table's default DataView, and setting AllowNew to False removes the blank
        ' new-row line at the bottom.
        Dim dv As DataView


        'テーブルをバインド
        Grid_Search.DataSource = tblSearch

        ' キャプションを表示
        Grid_Search.CaptionVisible = True
        Grid_Search.GridLineColor = Color.SlateGray

        ' 行ヘッダの幅を指定
        Grid_Search.TableStyles(0).RowHeaderWidth = 25

        Grid_Search.TableStyles(0).AllowSorting = False
        ' Mono's grid sorts on a header click by its own AllowSorting only, not by its table style's.
        Grid_Search.AllowSorting = False
        Grid_Search.AllowDrop = False
        ' A read-only grid lets users select result rows but not edit them, so the text box
        ' settings above only affect how the cells look.
        Grid_Search.ReadOnly = True

        'グリッド追加登録があるテーブルのデータを参照
        cm = CType(BindingContext(Grid_Search.DataSource), CurrencyManager)

        'データ変更（追加含む）
        dv = CType(cm.List, DataView)

        '以下を制限（falseでOK）
        dv.AllowNew = False


    End Sub
#End Region

#Region "検索処理"
    ''' <summary>
    ''' Builds the search SQL, fills dtSet's 検索 table and rebinds the grid to it. Each row returns
    ''' an image path for 詳細 that is chosen by loan state, and an optional 予約 path. Sorting comes
    ''' from the Personal1 elements of the sort file, read in document order.
    ''' </summary>
    Private Sub Set_SQL()

        Dim I As Integer
        Dim F_Kenbairitu As Long
        Dim F_Kensu As Long
        Dim F_KashidasiKanou As Long
        Dim F_Zouso As Long
        Dim F_Zousi As Long
        Dim F_Bunrui As Long

        Dim strKeywordfind As String
        Dim strKensaku As String


        Dim strSQL As String

        Dim strCommand As String
        Dim strImagePath As String
        Dim cn As SqlConnection
        Dim da As SqlDataAdapter
        Dim drData As DataRow
        Dim Dr As SqlDataReader


        cn = New SqlConnection
        Dim sqlCmd As New SqlCommand

        I = 1

        Try
            ' After the first search, tblSearch points at dtSet's 検索 table. Clearing its rows here
            ' keeps the next Fill from adding the new results onto the old ones.
            If tblSearch.Rows.Count > 0 Then
                tblSearch.Rows.Clear()
            End If
            Dim strdbcn As String
            strdbcn = MC.Str.GetServerConnection()
            strKensaku = ""

            ' If the sort file is missing, strKensaku stays empty and the query has no ORDER BY,
            ' so the row order is whatever the server returns.
            If System.IO.File.Exists(KensakuFILENAME) Then
                ' ソートファイル読込
                Dim xmlRead As New System.Xml.XmlTextReader(KensakuFILENAME)
                xmlRead.XmlResolver = Nothing
                Dim RetStringXML As String
                While xmlRead.Read
                    RetStringXML = xmlRead.LocalName
                    Select Case RetStringXML 'xmlRead.LocalName
                        Case "Personal1"
                            ' Semicolons, single quotes and double hyphens are removed from the
                            ' key before it goes into the SQL, so a value such as 書名かな;x becomes
                            ' 書名かなx.
                            strKeywordfind = Replace(Replace(Replace(xmlRead.ReadString(), ";", ""), "'", ""), "--", "")
                            ' Only 請求番号 belongs to Ｔ＿図書; every other key is taken to be a Ｔ＿図書詳細
                            ' column.
                            If (strKeywordfind = "請求番号") Then
                                strSQL = "Ｔ＿図書."
                            Else
                                strSQL = "Ｔ＿図書詳細."
                            End If
                            If I = 1 Then
                                strKensaku = strKensaku & "ORDER BY " & strSQL & strKeywordfind
                                I = I + 1
                            Else
                                strKensaku = strKensaku & ", " & strSQL & strKeywordfind
                                I = I + 1
                            End If
                    End Select
                End While
                xmlRead.Close()


            End If  'ソート設定の読込

            ' Single quotes are doubled because the path sits inside SQL string literals: a path
            ' containing O'Neil becomes O''Neil, and the returned value reads O'Neil again.
            strImagePath = Replace(ImagePath, "'", "''")

            ' SQL文の編集
            strCommand = "SELECT Ｔ＿図書詳細.書名, " & vbCrLf
            strCommand = strCommand & "Ｔ＿図書詳細.著者名, " & vbCrLf
            strCommand = strCommand & "Ｔ＿図書詳細.出版社, " & vbCrLf
            ' When the flag is on, every row gets the same Zoom.bmp path for 予約, which matches the
            ' extra grid column CreateStyle adds under the same flag.
            If (Flg_Yoyaku = 1) Then                                                        'V5.0.2 START
                strCommand = strCommand & "'" & strImagePath & "Zoom.bmp' AS 予約, "
            End If                                                                          'V5.0.2 END

            ' The nested CASE returns the image of the first test that holds. For example, 貸出可能冊数
            ' 0 with 帯出禁止カウント 2 fails the first test and gets Zoom_3.bmp from the second.
            strCommand = strCommand & "(CASE WHEN Ｑ＿貸出可能冊数.貸出可能冊数>0 THEN " & vbCrLf
            strCommand = strCommand & "('" & strImagePath & "Zoom.bmp') ELSE " & vbCrLf              'kashikanode1

            strCommand = strCommand & "(CASE WHEN Ｑ＿貸出可能冊数.貸出可能冊数=0 AND Ｑ＿貸出可能冊数.帯出禁止カウント>0 THEN " & vbCrLf
            strCommand = strCommand & "('" & strImagePath & "Zoom_3.bmp') ELSE " & vbCrLf         'kashikinoude3

            ' This test is reached only when no copy can be lent. With 蔵書数 3 and 貸出冊数 2 the row
            ' gets Zoom_4.bmp.
            strCommand = strCommand & "(CASE WHEN Ｑ＿貸出可能冊数.蔵書数>1 AND Ｑ＿貸出可能冊数.貸出冊数>0 THEN " & vbCrLf
            strCommand = strCommand & "('" & strImagePath & "Zoom_4.bmp') ELSE " & vbCrLf      'kashikashi1

            strCommand = strCommand & "(CASE WHEN Ｔ＿図書.除籍フラグ=1 AND Ｔ＿図書.不明図書フラグ=0 THEN " & vbCrLf
            strCommand = strCommand & "('" & strImagePath & "Zoom_2.bmp') ELSE " & vbCrLf

            strCommand = strCommand & "(CASE WHEN Ｔ＿図書.除籍フラグ=0 AND Ｔ＿図書.不明図書フラグ=1 THEN  " & vbCrLf
            strCommand = strCommand & "('" & strImagePath & "Zoom_1.bmp') ELSE " & vbCrLf

            strCommand = strCommand & "(CASE WHEN Ｑ＿貸出可能冊数.貸出可能冊数>0 THEN " & vbCrLf
            strCommand = strCommand & "('" & strImagePath & "Zoom.bmp') ELSE " & vbCrLf              'kashikashi1

            strCommand = strCommand & "(CASE WHEN Ｑ＿貸出可能冊数.帯出禁止カウント>0 THEN " & vbCrLf
            strCommand = strCommand & "('" & strImagePath & "Zoom.bmp') ELSE " & vbCrLf         'kashikinoude4

            ' This is the value when no test matches, for example a single copy with nothing
            ' available, nothing on loan and no restriction count.
            strCommand = strCommand & "('" & strImagePath & "Zoom_4.bmp')" & vbCrLf         'kashikashi4

            ' There are seven CASE expressions, each closed by one end), so adding or removing a
            ' branch needs a matching change here.
            strCommand = strCommand & "end)end)end)end)end)end)end) AS 詳細," & vbCrLf



            ' ID, 帯出禁止カウント, 蔵書数 and 請求番号 are returned for use in code but have no column style, so
            ' the grid does not show them.
            strCommand = strCommand & "Ｔ＿図書詳細.ID, " & vbCrLf
            strCommand = strCommand & "Ｑ＿貸出可能冊数.帯出禁止カウント, "
            strCommand = strCommand & "Ｑ＿貸出可能冊数.蔵書数, " & vbCrLf
            strCommand = strCommand & "Ｔ＿図書.請求番号 " & vbCrLf
            strCommand = strCommand & "FROM (Ｔ＿図書 " & vbCrLf
            strCommand = strCommand & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID) " & vbCrLf
            strCommand = strCommand & "INNER JOIN Ｑ＿貸出可能冊数 ON Ｔ＿図書.ID = Ｑ＿貸出可能冊数.ID " & vbCrLf
            ' With GROUP BY, the server requires every sort key to be grouped or aggregated. That
            ' is why 書名かな and 著者名かな are grouped though not selected: a key in the sort file must
            ' be one of these grouped columns.
            strCommand = strCommand & "GROUP BY "                   '先頭に複数のスペースでは不正のため修正20171211
            strCommand = strCommand & "Ｔ＿図書詳細.書名, " & vbCrLf
            strCommand = strCommand & "Ｔ＿図書詳細.著者名, " & vbCrLf
            strCommand = strCommand & "Ｔ＿図書詳細.出版社, " & vbCrLf
            strCommand = strCommand & "Ｑ＿貸出可能冊数.蔵書数, " & vbCrLf
            strCommand = strCommand & "Ｑ＿貸出可能冊数.貸出可能冊数, " & vbCrLf
            strCommand = strCommand & "Ｑ＿貸出可能冊数.貸出冊数, " & vbCrLf
            strCommand = strCommand & "Ｔ＿図書詳細.ID, " & vbCrLf
            strCommand = strCommand & "Ｑ＿貸出可能冊数.帯出禁止カウント, "
            strCommand = strCommand & "Ｔ＿図書.除籍フラグ," & vbCrLf
            strCommand = strCommand & "Ｔ＿図書.不明図書フラグ," & vbCrLf
            strCommand = strCommand & "Ｔ＿図書詳細.書名かな, " & vbCrLf
            strCommand = strCommand & "Ｔ＿図書詳細.著者名かな, " & vbCrLf
            strCommand = strCommand & "Ｔ＿図書.請求番号 " & vbCrLf
            ' HAVING keeps only rows whose two flag columns are both 0.
            strCommand = strCommand & "HAVING "
            strCommand = strCommand & "Ｔ＿図書.除籍フラグ = 0"
            strCommand = strCommand & "AND "
            strCommand = strCommand & "Ｔ＿図書.不明図書フラグ = 0"
            strCommand = strCommand & strKensaku

            ' The adapter is built from the connection string, so Fill opens and closes its own
            ' connection. cn is not used for the query itself.
            da = New SqlDataAdapter(strCommand, strdbcn)

            da.Fill(dtSet, "検索")
            ' Fill creates the 検索 table on the first search and reuses it after that. tblSearch is
            ' repointed to it so that the row clearing at the top works on later calls.
            tblSearch = dtSet.Tables("検索")

        Catch ex As Exception
            'V5.1.0.8 export USE
            MessageBox.Show(ex.Message)
            ' On any error the message is shown and the method returns before the rebinding below.
            ' The grid keeps its previous binding, with its rows already cleared.
            If cn.State <> ConnectionState.Closed Then
                cn.Close()
            End If
            cn.Dispose()
            Exit Sub
        Finally
            If cn.State <> ConnectionState.Closed Then
                cn.Close()
            End If
            cn.Dispose()
        End Try

        ' Setting the MappingName ties the column styles to the 検索 table, and SetDataBinding
        ' switches the grid over from the table built in CreateTable.
        tblStyle.MappingName = "検索"
        Grid_Search.SetDataBinding(dtSet, "検索")

    End Sub
#End Region

    ''' <summary>
    ''' LOCAL_MSG must have at least 14 slots. Indexes 2 to 6 become grid headers, and 8 to 11 are
    ''' relative bitmap paths.
    ''' </summary>
    Private Sub Local_Msg_Set()
        '１．ラベルテキストの表示
        grp_Search.Text = "じょうけんをにゅうりょくしてください。"
        '２．メッセージ内容の設定
        LOCAL_MSG(0) = "を　ふくむ　本をさがしました。"
        LOCAL_MSG(1) = "さつ"
        LOCAL_MSG(2) = "本のなまえ"
        LOCAL_MSG(3) = "かいたひと"
        LOCAL_MSG(4) = "しゅっぱんしゃ"
        LOCAL_MSG(5) = "よやく"
        LOCAL_MSG(6) = "ないよう"
        LOCAL_MSG(7) = "本のばんごう"
        LOCAL_MSG(8) = "BITMAP\YES.BMP"
        LOCAL_MSG(9) = "BITMAP\NO1.BMP"
        LOCAL_MSG(10) = "BITMAP\NO2.BMP"
        LOCAL_MSG(11) = "BITMAP\NO3.BMP"
        LOCAL_MSG(12) = "本をしらべています"
        LOCAL_MSG(13) = "しょりちゅう．．．．しばらくおまちください"
    End Sub

#Region "詳細検索処理"

    ''' <summary>
    ''' nMouseForcus chooses which panel is yellow: 1 is the title box, 2 the author box, 3 the
    ''' content box and 4 the keyword box. Any other value changes nothing.
    ''' </summary>
    Private Sub Back_Set(ByVal pnFlg As Integer)
        Dim N As Integer

        With Me
            Select Case nMouseForcus
                Case 1
                    .pl_Keyword.BackColor = Nothing
                    .pl_name.BackColor = Color.Yellow
                    .pl_Author.BackColor = Nothing
                    .pl_Content.BackColor = Nothing
                    ' pnFlg 0 comes from a GotFocus handler and also clears the other three input
                    ' boxes, so only the focused box keeps its search text. pnFlg 1 comes from
                    ' mouse hover and only changes the colors.
                    If pnFlg = 0 Then
                        .txt_KeyWord.Text = ""
                        .txt_Tyosyameir.Text = ""
                        .txt_Naiyou.Text = ""

                    End If
                Case 2
                    .pl_Keyword.BackColor = Nothing
                    .pl_name.BackColor = Nothing
                    .pl_Author.BackColor = Color.Yellow
                    .pl_Content.BackColor = Nothing
                    If pnFlg = 0 Then
                        .txt_KeyWord.Text = ""                        '20180509
                        .txt_Syomei.Text = ""
                        .txt_Naiyou.Text = ""
                    End If
                Case 3
                    .pl_Keyword.BackColor = Nothing
                    .pl_name.BackColor = Nothing
                    .pl_Author.BackColor = Nothing
                    .pl_Content.BackColor = Color.Yellow
                    If pnFlg = 0 Then
                        .txt_KeyWord.Text = ""                          '20180509
                        .txt_Syomei.Text = ""
                        .txt_Tyosyameir.Text = ""
                    End If
                Case 4
                    .pl_Keyword.BackColor = Color.Yellow
                    .pl_name.BackColor = Nothing
                    .pl_Author.BackColor = Nothing
                    .pl_Content.BackColor = Nothing
                    If pnFlg = 0 Then                                   '20180509
                        .txt_Syomei.Text = ""                           '20180509
                        .txt_Tyosyameir.Text = ""
                        .txt_Naiyou.Text = ""
                    End If
            End Select
        End With


    End Sub

    ''' <summary>
    ''' Only three panels are reset, so pl_Keyword keeps whatever color Back_Set last gave it after
    ''' the mouse leaves.
    ''' </summary>
    Private Sub Back_Clear()
        With Me
            .pl_name.BackColor = Nothing
            .pl_Author.BackColor = Nothing
            .pl_Content.BackColor = Nothing
        End With
    End Sub

    ''' <summary>
    ''' A box that gains focus sets both forcurs, the target for the on-screen keys, and
    ''' nMouseForcus, then clears the other boxes through Back_Set(0).
    ''' </summary>
    Private Sub txt_Syomei_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Syomei.GotFocus
        forcurs = 1
        nMouseForcus = 1
        Back_Set(0)
    End Sub

    ''' <summary>
    ''' Hovering changes only nMouseForcus and the highlight. forcurs stays as it was, so keys still
    ''' type into the box that last had focus.
    ''' </summary>
    Private Sub pl_name_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pl_name.MouseEnter
        nMouseForcus = 1
        Back_Set(1)
    End Sub

    Private Sub txt_Syomei_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Syomei.MouseEnter
        nMouseForcus = 1
        Back_Set(1)
    End Sub

    Private Sub Label1_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label1.MouseEnter
        nMouseForcus = 1
        Back_Set(1)
    End Sub

    ''' <summary>
    ''' One handler serves the leave events of three controls, including the keyword panel and
    ''' Label6.
    ''' </summary>
    Private Sub pl_name_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pl_name.MouseLeave, pl_Keyword.MouseLeave, Label6.MouseLeave
        Call Back_Clear()
    End Sub

    Private Sub Label1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label1.MouseLeave
        Call Back_Clear()
    End Sub

    Private Sub txt_Tyosyameir_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Tyosyameir.GotFocus
        forcurs = 2
        nMouseForcus = 2
        Back_Set(0)
    End Sub

    Private Sub pl_Author_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pl_Author.MouseEnter
        nMouseForcus = 2
        Back_Set(1)
    End Sub

    Private Sub txt_Tyosyameir_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Tyosyameir.MouseEnter
        nMouseForcus = 2
        Back_Set(1)
    End Sub

    Private Sub Label2_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label2.MouseEnter
        nMouseForcus = 2
        Back_Set(1)
    End Sub

    Private Sub pl_Author_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pl_Author.MouseLeave
        Call Back_Clear()
    End Sub

    Private Sub Label2_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label2.MouseLeave
        Call Back_Clear()
    End Sub


    Private Sub txt_Naiyou_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Naiyou.GotFocus
        forcurs = 3
        nMouseForcus = 3
        Back_Set(0)
    End Sub

    Private Sub pl_Content_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pl_Content.MouseEnter
        nMouseForcus = 3
        Back_Set(1)
    End Sub

    Private Sub txt_Naiyou_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Naiyou.MouseEnter
        nMouseForcus = 3
        Back_Set(1)
    End Sub

    Private Sub Label3_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label3.MouseEnter
        nMouseForcus = 3
        Back_Set(1)
    End Sub


    Private Sub pl_Content_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pl_Content.MouseLeave
        Call Back_Clear()
    End Sub

    Private Sub Label3_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label3.MouseLeave
        Call Back_Clear()
    End Sub

    Private Sub txt_KeyWord_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_KeyWord.GotFocus
        forcurs = 4
        nMouseForcus = 4
        Back_Set(0)
    End Sub

    ''' <summary>
    ''' Moving the mouse over the keyword panel, the keyword box or Label6 highlights the keyword
    ''' panel without clearing any text.
    ''' </summary>
    Private Sub pl_Keyword_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pl_Keyword.MouseEnter, txt_KeyWord.MouseEnter, Label6.MouseEnter
        nMouseForcus = 4
        Back_Set(1)
    End Sub

    ''' <summary>
    ''' Each on-screen key button becomes ActiveControl when it is clicked, so ActiveControl.Text
    ''' here is that button's caption. It is appended to the box that forcurs names.
    ''' </summary>
    Private Sub M_Btm_Click()
        Select Case forcurs
            Case 1
                ' For example, with forcurs 1, txt_Syomei holding あ and a key caption of い, the
                ' box becomes あい and the caret moves to position 2.
                Me.txt_Syomei.Text = Me.txt_Syomei.Text & Me.ActiveControl.Text
                ' Giving focus back to the box raises its GotFocus handler. That calls
                ' Back_Set(0), which clears the other three boxes again but leaves this one alone.
                Me.ActiveControl = txt_Syomei
                Me.txt_Syomei.SelectionStart = Me.txt_Syomei.TextLength
            Case 2
                Me.txt_Tyosyameir.Text = Me.txt_Tyosyameir.Text & Me.ActiveControl.Text
                Me.ActiveControl = txt_Tyosyameir
                Me.txt_Tyosyameir.SelectionStart = Me.txt_Tyosyameir.TextLength
            Case 3
                Me.txt_Naiyou.Text = Me.txt_Naiyou.Text & Me.ActiveControl.Text
                Me.ActiveControl = txt_Naiyou
                Me.txt_Naiyou.SelectionStart = Me.txt_Naiyou.TextLength
            Case 4
                Me.txt_KeyWord.Text = Me.txt_KeyWord.Text & Me.ActiveControl.Text
                Me.ActiveControl = txt_KeyWord
                Me.txt_KeyWord.SelectionStart = Me.txt_KeyWord.TextLength
        End Select
        Dim I As Integer
    End Sub
    ''' <summary>
    ''' Every M_B key handler delegates to M_Btm_Click, so changing what a key press does needs only
    ''' that one method.
    ''' </summary>
    Private Sub M_B11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B11.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B12.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B13.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B14_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B14.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B15.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B21_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B21.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B22_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B22.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B23_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B23.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B24_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B24.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B25_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B25.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B31_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B31.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B32_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B32.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B33_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B33.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B34_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B34.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B35_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B35.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B41_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B41.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B42_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B42.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B43_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B43.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B44_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B44.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B45_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B45.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B51_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B51.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B52_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B52.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B53_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B53.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B54_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B54.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B55_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B55.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B61_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B61.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B62_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B62.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B63_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B63.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B64_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B64.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B65_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B65.Click
        Call M_Btm_Click()
    End Sub
    Private Sub M_B71_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B71.Click
        Call M_Btm_Click()
    End Sub

#End Region


End Class

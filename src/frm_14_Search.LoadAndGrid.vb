' Drives a book search screen. On load it reads settings from the XML file named by School, then
' builds the grid's table and column styles. Set_SQL rebuilds the result set with a query that
' works out each book's status image in SQL and takes its sort keys from a second XML file, then
' rebinds the grid to dtSet's 検索 table. A click on the reservation or detail column raises
' CurrentCellChanged, which opens a modal dialog for that row's book. The four navigation buttons
' move the binding position and keep the grid's row selection and caption in step with it.
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class frm_14_Search
    Inherits System.Windows.Forms.Form

#Region "　共通定義 "
#End Region

#Region "　ローカル変数設定 "
    ''' <summary>
    ''' Shared handle to the form. The Load handler assigns it, so it refers to the most recently
    ''' loaded instance.
    ''' </summary>
    Public Shared Property frm_14_Search_Instance() As frm_14_Search
        Get
            Return _frm_14_Search_Instance
        End Get
        Set(ByVal value As frm_14_Search)
            _frm_14_Search_Instance = value
        End Set
    End Property
#End Region

#Region "　変数領域"
#End Region

    Private Sub frm_14_Search_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Set first, before any other setup, so the shared handle is in place while the rest of
        ' Load runs.
        frm_14_Search_Instance = Me

        ' Reads only the Mode, UseMstDir and Flg_Yoyaku elements. If the file is missing, all
        ' three keep their current values.
        If System.IO.File.Exists(School) = True Then

            Dim i As Integer = 1

            Dim xmlReader As New System.Xml.XmlTextReader(School)
            ' With no resolver, the reader fetches no external resources that the settings file
            ' refers to.
            xmlReader.XmlResolver = Nothing

            While (xmlReader.Read)
                Dim xmlFields As String = xmlReader.LocalName

                If xmlFields = "Mode" Then
                    School_Mode = xmlReader.ReadString
                End If

                If xmlReader.LocalName = "UseMstDir" Then
                    Strubg = xmlReader.ReadString
                End If

                If xmlReader.LocalName = "Flg_Yoyaku" Then
                    Flg_Yoyaku = xmlReader.ReadString
                End If
            End While
            xmlReader.Close()

        End If

        '初期設定マスタ情報使用フォルダ
        Dim TempCol
        ' Keeps the third backslash-separated segment, so the path needs at least two backslashes.
        ' For example, "C:\App\Master\" splits into "C:", "App", "Master" and "", which leaves
        ' "Master".
        TempCol = Split(Strubg, "\")
        Strubg = TempCol(2)

        '---データベース接続文字列設定
        Cn.ConnectionString = MC.Str.GetServerConnection
        Connection = Cn.ConnectionString

        ' The file name is joined directly onto that segment with no separator, giving a relative
        ' name such as "MasterNarabikaeKensaku.xml".
        KensakuFILENAME = Strubg & "NarabikaeKensaku.xml"

        ' The forward-slash form is spliced into SQL string literals by Set_SQL. A startup folder
        ' of C:\App gives "C:/App/Images/". ImagePath2 keeps the backslash form.
        ImagePath = (Application.StartupPath & "\Images\").Replace("\", "/")
        ImagePath2 = Application.StartupPath & "\Images\"


        Local_Msg_Set()

        ' CreateTable must run before CreateStyle, because CreateStyle binds the grid to tblSearch
        ' and turns off AllowNew on that table's view.
        Call CreateTable()          'データテーブルの作成
        Call CreateStyle()          'グリッドのスタイル設定

        '//データが存在しない時はgridイベント処理を行わない/////////////////
        If tblSearch.Rows.Count = 0 Then
        Else
            '------------------------------------------------------------------

            Dim i2 As Integer
            With Grid_Search
                ' Selects the grid's current row and records it in lastRow, the same way the
                ' cell-change handler does.
                .Select(Grid_Search.CurrentCell.RowNumber)
                i2 = Grid_Search.CurrentCell.RowNumber
                .Select(i2)
                lastRow = i2
            End With
        End If
        ' These input controls and panels start hidden.
        txt_start1.Visible = False
        txt_start2.Visible = False
        txt_start3.Visible = False
        cob_start1.Visible = False
        cob_start2.Visible = False
        cob_start3.Visible = False
        lbl_3.Visible = False
        lbl_4.Visible = False
        lbl_6.Visible = False
        lbl_start.Visible = False
        Panel1.Visible = False
        Panel2.Visible = False
        ' The form receives key events before the focused control does.
        Me.KeyPreview = True
        Me.WindowState = FormWindowState.Normal

    End Sub

#Region "Gridイベント"
    '--Cellの内容変更時のイベント()---------------------------------
    Private Sub Grid_Search_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Grid_Search.CurrentCellChanged


        ' Each Exit Sub below returns before the cursor is reset.
        Cursor = Cursors.WaitCursor

        '//データが存在しない時はgridイベント処理を行わない/////////////////
        If tblSearch.Rows.Count = 0 Then
            Grid_Search.CaptionText = "蔵書数　-　"
        Else
            '------------------------------------------------------------------
            Dim i As Integer
            With Grid_Search
                .Select(Grid_Search.CurrentCell.RowNumber)
                i = Grid_Search.CurrentCell.RowNumber
                .Select(i)
                lastRow = i
            End With
            ' The caption shows a 1-based position, the row count and the first column of the row.
            ' For example, row index 0 of 1234 rows reads "[ 1 / 1,234 ]" followed by that row's
            ' title.
            Grid_Search.CaptionText = "蔵書数　-　[ " & Format(Grid_Search.CurrentCell.RowNumber + 1, "#,###") & " / " & Format(tblSearch.Rows.Count, "#,###") & " ] " + CStr(tblSearch.Rows(lastRow).Item(0))

            ' Column numbers are measured from the end of tblSearch. With the seven columns of
            ' Set_SQL's query, Count-4 is grid column 3 and Count-3 is column 4. When Flg_Yoyaku
            ' is 1, these are the reservation column and the detail column.
            Select Case Grid_Search.CurrentCell.ColumnNumber
                Case tblSearch.Columns.Count - 4
                    ' Item(3) of a query row holds the status image path chosen in Set_SQL. The
                    ' image name decides whether a reservation may be made.
                    If Flg_Yoyaku = 1 Then
                        If InStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(3), "Zoom_3.bmp") > 0 Then

                            ' A refused row gets an error box, and the current cell moves to
                            ' column 1, off the reservation column.
                            MessageBox.Show("予約できません。", "予約エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            Grid_Search.CurrentCell = New DataGridCell(Grid_Search.CurrentCell.RowNumber, 1)

                            Exit Sub

                        ElseIf InStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(3), "Zoom_2.bmp") > 0 Then

                            MessageBox.Show("予約できません。", "予約エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            Grid_Search.CurrentCell = New DataGridCell(Grid_Search.CurrentCell.RowNumber, 1)

                            Exit Sub

                        ElseIf InStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(3), "Zoom_1.bmp") > 0 Then

                            MessageBox.Show("予約できません。", "予約エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            Grid_Search.CurrentCell = New DataGridCell(Grid_Search.CurrentCell.RowNumber, 1)

                            Exit Sub

                        ElseIf InStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(3), "Zoom_4.bmp") > 0 Then

                            ' For a Zoom_4 row, the reservation dialog opens only when item 3
                            ' compares greater than item 4. Otherwise nothing happens.
                            If tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(3) > tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(4) Then
                                Dim frm2 As New frm_Etc_Yoyaku
                                frm2.OwnerFormName = Me.Name
                                frm2.txt_BookID = CStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(5))
                                frm2.lbl_BookCode.Text = "蔵書番号"
                                frm2.lbl_BookCode1.Text = CStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(5))
                                frm2.ShowDialog()
                            Else
                            End If
                        Else
                            ' Any other status image, Zoom.bmp included, opens the reservation
                            ' dialog straight away for the row's ID in item 5.
                            Dim frm3 As New frm_Etc_Yoyaku
                            frm3.OwnerFormName = Me.Name
                            frm3.txt_BookID = CStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(5))
                            frm3.lbl_BookCode.Text = "蔵書番号"
                            frm3.lbl_BookCode1.Text = CStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(5))
                            frm3.ShowDialog()
                        End If
                    End If
                Case tblSearch.Columns.Count - 3
                    Dim frm3 As New frm_Etc_BookID_Detail
                    frm3.OwnerFormName = Me.Name
                    ' Which row item is passed as the book ID depends on Flg_Yoyaku, because that
                    ' flag also decides whether the reservation column is present.
                    If Flg_Yoyaku = 1 Then
                        frm3.txt_BookID = CStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(5))
                    Else
                        frm3.txt_BookID = CStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(4))
                    End If
                    frm3.ShowDialog()
                Case Else
                    ' Clicking any other column only reselects the whole current row.
                    Grid_Search.Select(Grid_Search.CurrentCell.RowNumber)
            End Select

            ' CurrentCellChanged only fires on a change. Parking on column 0 lets the next click
            ' on the same icon fire it again.
            ' Mono's grid ignores a move made while it raises this event; the move is posted to run after it.
            Grid_Search.BeginInvoke(New MethodInvoker(Sub() Grid_Search.CurrentCell = New DataGridCell(Grid_Search.CurrentCell.RowNumber, 0)))
        End If

        Cursor = Cursors.Arrow

    End Sub


#End Region

#Region "Buttonイベント"

    Private Sub but_Close_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles but_Close.Click

        Me.Close()

    End Sub


    Private Sub but_first_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_first.Click

        Cursor = Cursors.WaitCursor

        '//データが存在しない時はgridイベント処理を行わない/////////////////
        If tblSearch.Rows.Count = 0 Then
            Cursor = Cursors.Arrow
            Exit Sub
        End If

        Dim p As Integer
        ' The old position is saved so that its row can be unselected after moving to the first
        ' row.
        p = BindingContext.Item(dtSet, "検索").Position

        Me.BindingContext.Item(dtSet, "検索").Position = 0
        Grid_Search.Select(BindingContext.Item(dtSet, "検索").Position)
        Grid_Search.UnSelect(p)

        Dim p4 As Integer
        p4 = 0
        ' p4 is fixed at 0, so the caption always shows row 1 here.
        Grid_Search.CaptionText = "蔵書数　-　[ " & Format(p4 + 1, "#,###") & " / " & Format(tblSearch.Rows.Count, "#,###") & " ] " + CStr(tblSearch.Rows(p4).Item(0))

        Call DisPosition()

        Cursor = Cursors.Arrow

    End Sub

    Private Sub but_proceed_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles but_proceed.Click

        '//データが存在しない時はgridイベント処理を行わない/////////////////
        If tblSearch.Rows.Count = 0 Then
            Exit Sub
        End If


        ' The currency manager keeps Position within 0 to Count-1, so at the first row this stays
        ' at 0. UnSelect then targets row 1.
        Me.BindingContext.Item(dtSet, "検索").Position = Me.BindingContext.Item(dtSet, "検索").Position - 1

        Grid_Search.Select(BindingContext.Item(dtSet, "検索").Position)

        Grid_Search.UnSelect(BindingContext.Item(dtSet, "検索").Position + 1)

        Dim p2 As Integer
        p2 = BindingContext.Item(dtSet, "検索").Position
        Grid_Search.CaptionText = "蔵書数　-　[ " & Format(p2 + 1, "#,###") & " / " & Format(tblSearch.Rows.Count, "#,###") & " ] " + CStr(tblSearch.Rows(p2).Item(0))

        Call DisPosition()

    End Sub

    Private Sub but_Next_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles but_Next.Click

        '//データが存在しない時はgridイベント処理を行わない/////////////////
        If tblSearch.Rows.Count = 0 Then
            Exit Sub
        End If


        ' At the last row, the clamp keeps Position where it is, and the row before it is
        ' unselected.
        Me.BindingContext.Item(dtSet, "検索").Position = Me.BindingContext.Item(dtSet, "検索").Position + 1

        Grid_Search.Select(BindingContext.Item(dtSet, "検索").Position)

        Grid_Search.UnSelect(BindingContext.Item(dtSet, "検索").Position - 1)

        Dim p3 As Integer
        p3 = BindingContext.Item(dtSet, "検索").Position
        Grid_Search.CaptionText = "蔵書数　-　[ " & Format(p3 + 1, "#,###") & " / " & Format(tblSearch.Rows.Count, "#,###") & " ] " + CStr(tblSearch.Rows(p3).Item(0))

        Call DisPosition()

    End Sub

    Private Sub but_last_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles but_last.Click

        '//データが存在しない時はgridイベント処理を行わない/////////////////
        If tblSearch.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim p5 As Integer
        p5 = BindingContext.Item(dtSet, "検索").Position

        ' Rows.Count is one past the last index, and the currency manager clamps it to Count-1.
        ' With 50 rows, Position becomes 49 and the caption shows 50 / 50.
        Me.BindingContext.Item(dtSet, "検索").Position = tblSearch.Rows.Count

        Grid_Search.Select(BindingContext.Item(dtSet, "検索").Position)
        Grid_Search.UnSelect(p5)

        Dim p6 As Integer
        p6 = BindingContext.Item(dtSet, "検索").Position
        Grid_Search.CaptionText = "蔵書数　-　[ " & Format(p6 + 1, "#,###") & " / " & Format(tblSearch.Rows.Count, "#,###") & " ] " + CStr(tblSearch.Rows(p6).Item(0))


        Call DisPosition()

    End Sub

    Private Sub DisPosition()
        Dim d As Integer

        d = Grid_Search.CurrentCell.RowNumber + 1

        d = Grid_Search.CurrentCell.RowNumber

    End Sub

#End Region

#Region "初期処理"
    '----------------------------------------------
    Private Sub CreateTable()
        '----------------------------------------------

        tblSearch.Clear()          'データテーブルクリア
        ' Clearing the columns as well as the rows lets this method rebuild the schema from
        ' scratch on each call.
        tblSearch.Columns.Clear()          'データテーブルクリア

        '項目名称設定
        tblSearch.Columns.Add(New DataColumn("書名", GetType(String)))
        ' The grid shows only the columns mapped in CreateStyle. The other columns stay in the
        ' table without a grid column.
        tblSearch.Columns.Add(New DataColumn("著者名", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("出版社", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("蔵書数", GetType(Long)))
        tblSearch.Columns.Add(New DataColumn("貸出可能冊数", GetType(Long)))
        tblSearch.Columns.Add(New DataColumn("予約", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("詳細", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("ID", GetType(Long)))
        tblSearch.Columns.Add(New DataColumn("帯出禁止数", GetType(Long)))
    End Sub

    '----------------------------------------------
    Private Sub CreateStyle()
        '----------------------------------------------
        tblStyle = New DataGridTableStyle
        '----DataGridへの追加--------------------------------
        Grid_Search.TableStyles.Add(tblStyle)
        '//行の高さを設定する
        tblStyle.PreferredRowHeight = 30
        '//行ヘッダーを表示するようにする
        tblStyle.RowHeadersVisible = True
        '//列のソートをしないようにする
        tblStyle.AllowSorting = False

        Dim TextBox As DataGridTextAlignColumn
        Dim bs As CurrencyManager

        '//<Column1>
        TextBox = New DataGridTextAlignColumn
        '//ヘッダーテキストの設定
        TextBox.HeaderText = LOCAL_MSG(2)                            '//<MSG(2)>
        '//表示するフィールド名の設定
        TextBox.MappingName = "書名"
        '//列幅の設定
        TextBox.Width = 280
        '//データがNullの時に表示する文字列の設定
        TextBox.NullText = ""
        '//ヘッダーのテキストの配置を設定
        TextBox.Alignment = HorizontalAlignment.Center
        '//データのテキストの配置を設定
        TextBox.TextAlign = HorizontalAlignment.Left
        '//データテキストの背景色を設定
        TextBox.TextBox.BackColor = Grid_Search.SelectionBackColor
        ' Edit boxes open in Hiragana input mode and use the grid's font. The grid itself is
        ' read-only.
        TextBox.TextBox.ImeMode = ImeMode.Hiragana
        TextBox.TextBox.Font = Grid_Search.Font
        '//DataGridTableStyleに追加
        tblStyle.GridColumnStyles.Add(TextBox)

        '//<Column2>
        TextBox = New DataGridTextAlignColumn
        '//ヘッダーテキストの設定
        TextBox.HeaderText = LOCAL_MSG(3)                            '//<MSG(3)>
        '//表示するフィールド名の設定
        TextBox.MappingName = "著者名"
        '//列幅の設定
        TextBox.Width = 280
        '//データがNullの時に表示する文字列の設定
        TextBox.NullText = ""
        '//ヘッダーのテキストの配置を設定
        TextBox.Alignment = HorizontalAlignment.Center
        '//データのテキストの配置を設定
        TextBox.TextAlign = HorizontalAlignment.Left
        '//データテキストの背景色を設定
        TextBox.TextBox.BackColor = Grid_Search.SelectionBackColor
        TextBox.TextBox.ImeMode = ImeMode.Hiragana
        TextBox.TextBox.Font = Grid_Search.Font
        '//DataGridTableStyleに追加
        tblStyle.GridColumnStyles.Add(TextBox)

        '//<Column3>
        TextBox = New DataGridTextAlignColumn
        '//ヘッダーテキストの設定
        TextBox.HeaderText = LOCAL_MSG(4)                              '//<MSG(4)>
        '//表示するフィールド名の設定
        TextBox.MappingName = "出版社"
        '//列幅の設定
        TextBox.Width = 180
        '//データがNullの時に表示する文字列の設定
        TextBox.NullText = ""
        '//ヘッダーのテキストの配置を設定
        TextBox.Alignment = HorizontalAlignment.Center
        '//データのテキストの配置を設定
        TextBox.TextAlign = HorizontalAlignment.Left
        '//データテキストの背景色を設定
        TextBox.TextBox.BackColor = Grid_Search.SelectionBackColor
        TextBox.TextBox.ImeMode = ImeMode.Hiragana
        TextBox.TextBox.Font = Grid_Search.Font
        '//DataGridTableStyleに追加
        tblStyle.GridColumnStyles.Add(TextBox)

        ' The reservation column exists only when Flg_Yoyaku is 1. This shifts the detail column's
        ' grid index, and the cell-change handler has to allow for that.
        If Flg_Yoyaku = 1 Then

            '//<Column5>
            Dim ImageColumnStyle As New DataGridImageTextBoxColumn
            '//ヘッダーテキストの設定
            ImageColumnStyle.HeaderText = LOCAL_MSG(5)                                '//<MSG(5)>
            '//表示するフィールド名の設定
            ImageColumnStyle.MappingName = "予約"
            '//ヘッダーのテキストの配置を設定
            ImageColumnStyle.Alignment = HorizontalAlignment.Center
            ' Image columns get fixed widths, and their header text is centred. No cell text
            ' alignment is set for them.
            ImageColumnStyle.Width = 90
            '//DataGridTableStyleに追加
            tblStyle.GridColumnStyles.Add(ImageColumnStyle)
        End If

        '//<Column4>
        Dim ImageColumnStyle2 As New DataGridImageTextBoxColumn
        '//ヘッダーテキストの設定
        ImageColumnStyle2.HeaderText = LOCAL_MSG(6)                                '//<MSG(6)>
        '//表示するフィールド名の設定
        ImageColumnStyle2.MappingName = "詳細"
        '//ヘッダーのテキストの配置を設定
        ImageColumnStyle2.Alignment = HorizontalAlignment.Center
        ImageColumnStyle2.Width = 110
        '//DataGridTableStyleに追加
        tblStyle.GridColumnStyles.Add(ImageColumnStyle2)

        ' Row colours are set on the table style, and grid lines on both the style and the grid.
        tblStyle.AlternatingBackColor = Color.Lavender
        tblStyle.GridLineColor = Color.SlateGray

        Grid_Search.DataSource = tblSearch
        Grid_Search.CaptionVisible = True
        Grid_Search.GridLineColor = Color.SlateGray
        ' Item(0) is tblStyle, the only style this method adds.
        Grid_Search.TableStyles.Item(0).RowHeaderWidth = 25
        Grid_Search.TableStyles.Item(0).AllowSorting = False
        ' Mono's grid sorts on a header click by its own AllowSorting only, not by its table style's.
        Grid_Search.AllowSorting = False
        Grid_Search.AllowDrop = False
        Grid_Search.ReadOnly = True

        ' The binding manager's list for a DataTable is its default DataView. Turning off AllowNew
        ' there removes the blank new-row line.
        bs = Me.BindingContext(Grid_Search.DataSource)
        Dim dv As DataView = bs.List
        dv.AllowNew = False

    End Sub
#End Region

#Region "SQL文作成"
    '----------------------------------------------
    Private Sub Set_SQL()
        '----------------------------------------------
        oConn.ConnectionString = Connection
        '//初期化
        If tblSearch.Rows.Count > 0 Then
            ' Fill appends to an existing table. After the first run, tblSearch is dtSet's 検索
            ' table, so it is cleared here to stop old results from piling up.
            tblSearch.Rows.Clear()
        End If

        ' Each single quote is doubled so the path can sit inside the SQL string literals below.
        Dim ImgPath As String = Replace(ImagePath, "'", "''")

        '//図書の書誌検索
        strSQL = "SELECT Ｔ＿図書詳細.書名, " & vbCrLf
        strSQL += "Ｔ＿図書詳細.著者名, " & vbCrLf
        strSQL += "Ｔ＿図書詳細.出版社, " & vbCrLf
        ' The nested IIF picks the first condition that holds. For example, 貸出可能冊数 = 0, 帯出禁止カウント =
        ' 0, 蔵書数 = 2 and 貸出冊数 = 2 gives Zoom_4.bmp. If no condition holds, the result is also
        ' Zoom_4.bmp.
        strSQL += "(IIF(Ｑ＿貸出可能冊数.貸出可能冊数>0,'" & ImgPath & "Zoom.bmp',IIF(Ｑ＿貸出可能冊数.貸出可能冊数=0 AND Ｑ＿貸出可能冊数.帯出禁止カウント>0,'" & ImgPath & "Zoom_2.bmp',IIF(Ｑ＿貸出可能冊数.蔵書数>1 AND Ｑ＿貸出可能冊数.貸出冊数>0,'" & ImgPath & "Zoom_4.bmp',IIF(Ｔ＿図書.除籍フラグ=1 AND Ｔ＿図書.不明図書フラグ=0,'" & ImgPath & "Zoom_2.bmp',IIF(Ｔ＿図書.除籍フラグ=0 AND Ｔ＿図書.不明図書フラグ=1,'" & ImgPath & "Zoom_2.bmp',IIF(Ｑ＿貸出可能冊数.貸出可能冊数>0,'" & ImgPath & "Zoom.bmp',IIF(Ｑ＿貸出可能冊数.帯出禁止カウント>0 ,'" & ImgPath & "Zoom.bmp','" & ImgPath & "Zoom_4.bmp')))))))) AS 詳細, " & vbCrLf
        ' Every row gets the same reservation image.
        strSQL += "('" & ImgPath & "Zoom.jpg') AS 予約, " & vbCrLf
        strSQL += "Ｔ＿図書詳細.ID, " & vbCrLf
        strSQL += "Ｑ＿貸出可能冊数.帯出禁止カウント "
        strSQL += "FROM (Ｔ＿図書 " & vbCrLf
        strSQL += "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID) " & vbCrLf
        strSQL += "INNER JOIN Ｑ＿貸出可能冊数 ON Ｔ＿図書.ID = Ｑ＿貸出可能冊数.ID " & vbCrLf
        ' Every non-aggregated select expression, including the whole IIF, must be repeated in
        ' GROUP BY. The two かな columns are added so that ORDER BY can use them.
        strSQL += "GROUP BY "
        strSQL += "Ｔ＿図書詳細.書名, " & vbCrLf
        strSQL += "Ｔ＿図書詳細.著者名, " & vbCrLf
        strSQL += "Ｔ＿図書詳細.出版社, " & vbCrLf
        strSQL += "(IIF(Ｑ＿貸出可能冊数.貸出可能冊数>0,'" & ImgPath & "Zoom.bmp',IIF(Ｑ＿貸出可能冊数.貸出可能冊数=0 AND Ｑ＿貸出可能冊数.帯出禁止カウント>0,'" & ImgPath & "Zoom_2.bmp',IIF(Ｑ＿貸出可能冊数.蔵書数>1 AND Ｑ＿貸出可能冊数.貸出冊数>0,'" & ImgPath & "Zoom_4.bmp',IIF(Ｔ＿図書.除籍フラグ=1 AND Ｔ＿図書.不明図書フラグ=0,'" & ImgPath & "Zoom_2.bmp',IIF(Ｔ＿図書.除籍フラグ=0 AND Ｔ＿図書.不明図書フラグ=1,'" & ImgPath & "Zoom_2.bmp',IIF(Ｑ＿貸出可能冊数.貸出可能冊数>0,'" & ImgPath & "Zoom.bmp',IIF(Ｑ＿貸出可能冊数.帯出禁止カウント>0 ,'" & ImgPath & "Zoom.bmp','" & ImgPath & "Zoom_4.bmp')))))))), " & vbCrLf
        strSQL += "Ｔ＿図書詳細.ID, " & vbCrLf
        strSQL += "Ｑ＿貸出可能冊数.帯出禁止カウント, "
        strSQL += "Ｔ＿図書詳細.書名かな, " & vbCrLf
        strSQL += "Ｔ＿図書詳細.著者名かな " & vbCrLf
        If File.Exists(KensakuFILENAME) Then
            Dim i As Integer
            Dim RG As String
            Dim xmlFields2 As String
            i = 1
            Dim xmlReader As New System.Xml.XmlTextReader(KensakuFILENAME)
            xmlReader.XmlResolver = Nothing
            ' Each Personal1 element adds one sort key, in document order. The first key starts
            ' ORDER BY and later keys follow after commas. "書名かな" then "著者名かな DESC" gives "ORDER
            ' BY Ｔ＿図書詳細.[書名かな],Ｔ＿図書詳細.[著者名かな] DESC". With no file, the query has no ORDER BY and
            ' the row order is not fixed.
            While (xmlReader.Read)
                xmlFields2 = xmlReader.LocalName
                If xmlFields2 = "Personal1" Then  '名前を比較
                    RG = QuoteOrderColumn(xmlReader.ReadString)
                    If i = 1 Then
                        strSQL += "ORDER BY Ｔ＿図書詳細." & RG
                        i = i + 1
                    Else
                        strSQL += ",Ｔ＿図書詳細." & RG
                        i = i + 1
                    End If
                End If
            End While
            xmlReader.Close()
        End If

        '//DataView.Table.TableNameの指定
        tblStyle.MappingName = "検索"
        ' The table style is named 検索 before filling, so it matches the table the grid is bound to
        ' below.
        oDa = New SqlDataAdapter(strSQL, oConn)
        '//データセットの生成
        oDa.Fill(dtSet, "検索")
        '//画面項目テーブル設定
        tblSearch = dtSet.Tables("検索")
        ' The results come through another view. AllowNew is turned off there too, or Mono's grid edits
        ' a new-row line on entering an empty grid.
        CType(CType(Me.BindingContext(dtSet, "検索"), CurrencyManager).List, DataView).AllowNew = False
        '//画面項目にバインド
        Grid_Search.SetDataBinding(dtSet, "検索")

    End Sub

    Private Shared Function QuoteOrderColumn(ByVal name As String) As String
        ' Splits off an optional trailing ASC or DESC, matched in any letter case, then brackets
        ' the column name and doubles any "]" inside it. "著者名かな desc" becomes "[著者名かな] DESC",
        ' "a]b" becomes "[a]]b]", and Nothing or blank text gives "[]".
        Dim col As String = If(name, "").Trim()
        Dim dir As String = ""
        Dim upper As String = col.ToUpperInvariant()
        If upper.EndsWith(" DESC") Then
            dir = " DESC"
            col = col.Substring(0, col.Length - 5).TrimEnd()
        ElseIf upper.EndsWith(" ASC") Then
            dir = " ASC"
            col = col.Substring(0, col.Length - 4).TrimEnd()
        End If
        Return "[" & col.Replace("]", "]]") & "]" & dir
    End Function
#End Region


    ''' <summary>
    ''' Setting the property stores the value first and only then calls Narabikae.
    ''' </summary>
    Public Property txt_Narabi() As String
        Get
            Return Id
        End Get
        Set(ByVal Value As String)

            Id = Value
            Narabikae()

        End Set
    End Property

End Class

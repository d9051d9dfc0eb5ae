' Drives a book-search window. Load reads a settings XML for the mode, a directory prefix and the
' reservation flag, builds an empty nine-column table and the grid style, and hides the input
' controls. Set_SQL runs a grouped SQL Server query whose 詳細 and 予約 columns hold image file paths,
' orders it by NarabikaeKensaku.xml and rebinds the grid to dtSet's 検索 table. The first, previous,
' next and last buttons move the 検索 CurrencyManager and rewrite the caption. A change of current
' cell opens a reservation or detail dialog, chosen by the clicked column and the row's icon.
' Flg_Yoyaku must be read before CreateStyle, since it decides whether the 予約 column exists and so
' what each column index means.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class frm_13_Search
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Shared handle to the form; Load stores Me here, so it refers to the instance that loaded
    ''' most recently.
    ''' </summary>
    Public Shared Property frm_13_Search_Instance() As frm_13_Search
        Get
            Return _frm_13_Search_Instance
        End Get
        Set(ByVal Value As frm_13_Search)
            _frm_13_Search_Instance = Value
        End Set
    End Property

    ''' <summary>
    ''' The order matters: Flg_Yoyaku from the settings file decides which columns CreateStyle adds,
    ''' and the connection string and sort-file path must be set before any later Set_SQL call.
    ''' </summary>
    Private Sub frm_13_Search_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim xmlREAD As System.Xml.XmlTextReader
        Dim NodeName As String
        Dim Readcount As Integer

        frm_13_Search_Instance = Me

        ' Without the settings file, School_Mode, Strubg and Flg_Yoyaku keep whatever values they
        ' already held.
        If System.IO.File.Exists(School) = True Then
            Readcount = 1
            xmlREAD = New System.Xml.XmlTextReader(School)
            ' Each matching element's text is taken with ReadString, which moves the reader past
            ' that text; an element that appears more than once leaves its last value.
            Do While xmlREAD.Read()
                NodeName = xmlREAD.LocalName
                If NodeName = "Mode" Then
                    School_Mode = xmlREAD.ReadString
                End If
                If xmlREAD.LocalName = "UseMstDir" Then
                    Strubg = xmlREAD.ReadString
                End If
                If xmlREAD.LocalName = "Flg_Yoyaku" Then
                    Flg_Yoyaku = xmlREAD.ReadString
                End If
            Loop
            xmlREAD.Close()
        End If

        ' Strubg is put directly in front of the file name with no separator, so it must end in a
        ' path separator. For example, "C:\Lib\" gives "C:\Lib\NarabikaeKensaku.xml". If the settings
        ' file is missing, Strubg stays Nothing and only the bare file name remains.
        Connection = MC.Str.GetServerConnection
        KensakuFILENAME = Strubg + "NarabikaeKensaku.xml"

        ' ImagePath ends in a backslash because Set_SQL appends file names such as Zoom.bmp to it
        ' directly.
        ImagePath = Application.StartupPath & "\Images\"
        ImagePath2 = Application.StartupPath & "\Images\"
        '---LOCAL_MSG_SET
        Call Local_Msg_Set()
        CreateTable()
        '---
        CreateStyle()

        If tblSearch.Rows.Count = 0 Then
        Else
            Grid_Search.Select(Grid_Search.CurrentCell.RowNumber)
            lastRow = Grid_Search.CurrentCell.RowNumber
            Grid_Search.Select(lastRow)
        End If

        ' The start fields, their labels and both panels begin hidden whatever the mode.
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


        ' KeyPreview lets the form's own key events run before the focused control handles a
        ' keystroke.
        Me.KeyPreview = True

        Me.WindowState = FormWindowState.Maximized
    End Sub
    Private Sub Grid_Search_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Grid_Search.CurrentCellChanged
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        '1件も該当しなかった場合
        If tblSearch.Rows.Count = 0 Then
            ' An empty result shows [なし] instead of a count, and no row is selected.
            Grid_Search.CaptionText = "本のかず　-　[なし]"
            '選択されている位置をカレントセルとする
        Else
            Grid_Search.Select(Grid_Search.CurrentCell.RowNumber)
            lastRow = Grid_Search.CurrentCell.RowNumber

            Grid_Search.Select(lastRow)
            'キャプション
            Grid_Search.CaptionText = "本のかず　-　[ " _
                                     & Format(Grid_Search.CurrentCell.RowNumber + 1, "#,###") _
                                     & " / " & Format(tblSearch.Rows.Count, "#,###") _
                                     & " ] " & tblSearch.Rows(lastRow).Item(0)
            Dim x As Integer
            x = Grid_Search.CurrentCell.ColumnNumber
            ' x counts displayed column styles. With the seven-column table that Set_SQL fills,
            ' Columns.Count - 4 is 3 and Columns.Count - 3 is 4. Those are the 予約 and 詳細 columns
            ' when Flg_Yoyaku is 1. Without 予約, 詳細 sits at 3, hence the second test in the ElseIf
            ' below.
            If Flg_Yoyaku = 1 And x = tblSearch.Columns.Count - 4 Then
                ' Item(3) is the 詳細 image path from Set_SQL. Rows whose icon is Zoom_3, Zoom_2 or
                ' Zoom_1 refuse a reservation and move the cursor to column 1. That assignment
                ' raises this event again, and the nested run sets column 0 and restores the arrow
                ' cursor before Exit Sub.
                If InStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(3), "Zoom_3.bmp") > 0 Then
                    MessageBox.Show("よやくできません。", "よやくエラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Grid_Search.CurrentCell = New DataGridCell(Grid_Search.CurrentCell.RowNumber, 1)
                    Exit Sub
                ElseIf InStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(3), "Zoom_2.bmp") > 0 Then
                    MessageBox.Show("よやくできません。", "よやくエラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Grid_Search.CurrentCell = New DataGridCell(Grid_Search.CurrentCell.RowNumber, 1)
                    Exit Sub
                ElseIf InStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(3), "Zoom_1.bmp") > 0 Then
                    MessageBox.Show("よやくできません。", "よやくエラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Grid_Search.CurrentCell = New DataGridCell(Grid_Search.CurrentCell.RowNumber, 1)
                    Exit Sub
                ElseIf InStr(tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(3), "Zoom_4.bmp") > 0 Then
                    ' A Zoom_4 row opens the reservation dialog only when Item(3) compares greater
                    ' than Item(4); any other icon, Zoom.bmp included, opens it at once.
                    If tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(3) > tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(4) Then
                        Dim Hakkou_Reg_Frm2 As New frm_Etc_Yoyaku
                        Hakkou_Reg_Frm2.OwnerFormName = Me.Name
                        ' Item(5) is the ID column in the table Set_SQL fills; it goes to the
                        ' dialog and is also shown as its label text.
                        Hakkou_Reg_Frm2.txt_BookID = tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(5)
                        Hakkou_Reg_Frm2.lbl_BookCode.Text = "蔵書番号"
                        Hakkou_Reg_Frm2.lbl_BookCode1.Text = tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(5)
                        Hakkou_Reg_Frm2.ShowDialog()
                    End If
                Else
                    Dim Hakkou_Reg_Frm3 As New frm_Etc_Yoyaku
                    Hakkou_Reg_Frm3.OwnerFormName = Me.Name
                    Hakkou_Reg_Frm3.txt_BookID = tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(5)
                    Hakkou_Reg_Frm3.lbl_BookCode.Text = "蔵書番号"
                    Hakkou_Reg_Frm3.lbl_BookCode1.Text = tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(5)
                    Hakkou_Reg_Frm3.ShowDialog()
                End If

            ElseIf x = tblSearch.Columns.Count - 3 Or (Flg_Yoyaku <> 1 And x = tblSearch.Columns.Count - 4) Then
                ' Reached for the 詳細 column in either layout; opens the detail dialog modally for
                ' the current row.
                Dim movedt As New frm_Etc_BookID_Detail2


                movedt.StartPosition = FormStartPosition.CenterScreen

                movedt.OwnerFormName = Me.Name
                If Flg_Yoyaku = 1 Then
                    movedt.txt_BookID = tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(5)
                Else
                    movedt.txt_BookID = tblSearch.Rows(Grid_Search.CurrentRowIndex).Item(4)
                End If

                movedt.ShowDialog()
            Else
                Grid_Search.Select(Grid_Search.CurrentCell.RowNumber)
            End If
            ' Returning to column 0 means a later click on the same icon cell is again a real
            ' change, so the event fires for it. The nested call this raises takes the plain
            ' branch and stops, since setting column 0 again changes nothing.
            Grid_Search.CurrentCell = New DataGridCell(Grid_Search.CurrentCell.RowNumber, 0)

        End If
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
    End Sub
    Private Sub but_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Close.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Each navigation button moves the CurrencyManager for dtSet's 検索 member, which Set_SQL binds.
    ''' It then moves the row highlight and rewrites the caption. An empty table exits first because
    ''' the caption reads a row.
    ''' </summary>
    Private Sub but_first_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_first.Click

        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        If tblSearch.Rows.Count = 0 Then
            Me.Cursor = System.Windows.Forms.Cursors.Arrow
            Exit Sub
        End If

        Dim lastRow As Integer, rowno As Integer
        lastRow = Me.BindingContext(dtSet, "検索").Position
        Me.BindingContext(dtSet, "検索").Position = 0
        Grid_Search.Select(Me.BindingContext(dtSet, "検索").Position)
        If lastRow <> Me.BindingContext(dtSet, "検索").Position Then Grid_Search.UnSelect(lastRow)

        rowno = 0
        ' Position 0 shows as row 1. "#,###" groups thousands, so row index 1233 of 5000 reads
        ' "1,234 / 5,000", followed by that row's 書名.
        Grid_Search.CaptionText = "本のかず　-　[ " _
                                & VB.Format(rowno + 1, "#,###") _
                                & " / " & VB.Format(tblSearch.Rows.Count, "#,###") _
                                & " ] " & tblSearch.Rows(rowno).Item(0)
        DisPosition()
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
    End Sub
    Private Sub but_proceed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_proceed.Click

        If tblSearch.Rows.Count = 0 Then
            Exit Sub
        End If
        ' At position 0 the CurrencyManager keeps 0, so row 0 stays selected and UnSelect(1) only
        ' clears row 1.
        Me.BindingContext(dtSet, "検索").Position = Me.BindingContext(dtSet, "検索").Position - 1
        Grid_Search.Select(Me.BindingContext(dtSet, "検索").Position)
        Grid_Search.UnSelect(Me.BindingContext(dtSet, "検索").Position + 1)

        Dim rowno As Integer
        rowno = Me.BindingContext(dtSet, "検索").Position
        Grid_Search.CaptionText = "本のかず　-　[ " _
                                    & VB.Format(rowno + 1, "#,###") _
                                    & " / " & VB.Format(tblSearch.Rows.Count, "#,###") _
                                    & " ] " & tblSearch.Rows(rowno).Item(0)
        DisPosition()

    End Sub
    Private Sub but_Next_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Next.Click
        If tblSearch.Rows.Count = 0 Then
            Exit Sub
        End If

        ' At the last row the CurrencyManager keeps the same position, so that row is selected
        ' again and the row above it is unselected.
        Me.BindingContext(dtSet, "検索").Position = Me.BindingContext(dtSet, "検索").Position + 1
        Grid_Search.Select(Me.BindingContext(dtSet, "検索").Position)
        Grid_Search.UnSelect(Me.BindingContext(dtSet, "検索").Position - 1)

        Dim rowno As Integer
        rowno = Me.BindingContext(dtSet, "検索").Position
        Grid_Search.CaptionText = "本のかず　-　[ " _
                                    & VB.Format(rowno + 1, "#,###") _
                                    & " / " & VB.Format(tblSearch.Rows.Count, "#,###") _
                                    & " ] " & tblSearch.Rows(rowno).Item(0)
        DisPosition()
    End Sub
    Private Sub but_last_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_last.Click

        If tblSearch.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim lastRow As Integer, rowno As Integer
        lastRow = Me.BindingContext(dtSet, "検索").Position
        ' Rows.Count is one past the end; the CurrencyManager clamps it to the last index, so 10
        ' rows give position 9, which rowno then uses for the caption.
        Me.BindingContext(dtSet, "検索").Position = tblSearch.Rows.Count
        Grid_Search.Select(Me.BindingContext(dtSet, "検索").Position)
        If lastRow <> Me.BindingContext(dtSet, "検索").Position Then Grid_Search.UnSelect(lastRow)

        rowno = Me.BindingContext(dtSet, "検索").Position
        Grid_Search.CaptionText = "本のかず　-　[ " _
                                    & VB.Format(rowno + 1, "#,###") _
                                    & " / " & VB.Format(tblSearch.Rows.Count, "#,###") _
                                    & " ] " & tblSearch.Rows(rowno).Item(0)
        DisPosition()
    End Sub
    Private Sub DisPosition()
        Dim colnum As Integer, rownum As Integer
        colnum = Grid_Search.CurrentCell.RowNumber + 1
        rownum = Grid_Search.CurrentCell.RowNumber
    End Sub
    ''' <summary>
    ''' Builds tblSearch as an empty nine-column table so CreateStyle has a source to bind before
    ''' any query runs. Set_SQL later points tblSearch at dtSet's 検索 table, whose columns come from
    ''' the query instead.
    ''' </summary>
    Private Sub CreateTable()
        tblSearch.Clear()
        tblSearch.Columns.Clear()

        tblSearch.Columns.Add(New DataColumn("書名", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("著者名", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("出版社", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("蔵書数", GetType(Long)))
        tblSearch.Columns.Add(New DataColumn("貸出可能冊数", GetType(Long)))
        tblSearch.Columns.Add(New DataColumn("予約", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("詳細", GetType(String)))
        tblSearch.Columns.Add(New DataColumn("ID", GetType(Long)))
        tblSearch.Columns.Add(New DataColumn("帯出禁止数", GetType(Long)))
    End Sub
    ''' <summary>
    ''' Columns are added in display order 書名, 著者名, 出版社, 予約 (only when Flg_Yoyaku is 1), then 詳細;
    ''' the index tests in Grid_Search_CurrentCellChanged depend on this order.
    ''' </summary>
    Private Sub CreateStyle()
        '-----------------------------------------------------------------
        'データグリッドにスタイルを設定する
        '-----------------------------------------------------------------

        tblStyle = New DataGridTableStyle
        Grid_Search.TableStyles.Add(tblStyle)

        tblStyle.PreferredRowHeight = 30 'レコード（行）幅
        tblStyle.RowHeadersVisible = True '行見出し
        tblStyle.AllowSorting = False

        Dim stylecol1 As New DataGridTextAlignColumn
        stylecol1.HeaderText = LOCAL_MSG(2) '"書　名"
        stylecol1.MappingName = "書名"
        stylecol1.Width = 280
        stylecol1.NullText = ""
        stylecol1.Alignment = HorizontalAlignment.Center
        stylecol1.TextAlign = HorizontalAlignment.Left
        stylecol1.TextBox.BackColor = Grid_Search.SelectionBackColor

        stylecol1.TextBox.ImeMode = ImeMode.Hiragana
        stylecol1.TextBox.Font = Grid_Search.Font
        tblStyle.GridColumnStyles.Add(stylecol1)

        Dim stylecol2 As New DataGridTextAlignColumn
        stylecol2.HeaderText = LOCAL_MSG(3) '"著者名"
        stylecol2.MappingName = "著者名"
        stylecol2.Width = 280
        stylecol2.NullText = ""
        stylecol2.Alignment = HorizontalAlignment.Center
        stylecol2.TextAlign = HorizontalAlignment.Left
        stylecol2.TextBox.BackColor = Grid_Search.SelectionBackColor

        stylecol2.TextBox.ImeMode = ImeMode.Hiragana
        stylecol2.TextBox.Font = Grid_Search.Font
        tblStyle.GridColumnStyles.Add(stylecol2)

        Dim stylecol3 As New DataGridTextAlignColumn
        stylecol3.HeaderText = LOCAL_MSG(4) '"出版社"
        stylecol3.MappingName = "出版社"
        stylecol3.Width = 180
        stylecol3.NullText = ""
        stylecol3.Alignment = HorizontalAlignment.Center
        stylecol3.TextAlign = HorizontalAlignment.Left
        stylecol3.TextBox.BackColor = Grid_Search.SelectionBackColor

        stylecol3.TextBox.ImeMode = ImeMode.Hiragana
        stylecol3.TextBox.Font = Grid_Search.Font
        tblStyle.GridColumnStyles.Add(stylecol3)

        ' Adding 予約 shifts 詳細 from grid column 3 to 4.
        If Flg_Yoyaku = 1 Then
            Dim stylecol44 As DataGridImageTextBoxColumn = Nothing

            stylecol44 = New DataGridImageTextBoxColumn


            stylecol44.HeaderText = LOCAL_MSG(5) '"予約"
            stylecol44.MappingName = "予約"
            stylecol44.Alignment = HorizontalAlignment.Center
            stylecol44.Width = 90

            tblStyle.GridColumnStyles.Add(stylecol44)


        End If

        Dim stylecol5 As DataGridImageTextBoxColumn
        stylecol5 = New DataGridImageTextBoxColumn
        stylecol5.HeaderText = LOCAL_MSG(6) '"詳細"
        stylecol5.MappingName = "詳細"
        stylecol5.Alignment = HorizontalAlignment.Center
        stylecol5.Width = 110

        tblStyle.GridColumnStyles.Add(stylecol5)


        '-- Lavender - ラベンダー色
        tblStyle.AlternatingBackColor = Color.Lavender        '背景色
        tblStyle.GridLineColor = Color.SlateGray        '罫線位置  

        Grid_Search.DataSource = tblSearch

        Grid_Search.CaptionVisible = True
        Grid_Search.GridLineColor = Color.SlateGray        '罫線位置  

        Grid_Search.TableStyles(0).RowHeaderWidth = 25
        Grid_Search.TableStyles(0).AllowSorting = False

        Grid_Search.AllowDrop = False
        Grid_Search.ReadOnly = True

        Dim bm1 As CurrencyManager
        bm1 = DirectCast(Me.BindingContext(Grid_Search.DataSource), CurrencyManager)

        ' A bound DataTable gives a CurrencyManager whose List is a DataView; turning off AllowNew
        ' stops the grid from showing an empty append row.
        Dim dv1 As DataView = DirectCast(bm1.List, DataView)
        dv1.AllowNew = False
        '--------------------------------------------------------------------------
    End Sub
    ''' <summary>
    ''' Builds and runs the search query, then rebinds the grid. tblStyle's MappingName is set to 検索
    ''' before binding so the column styles apply to the filled table.
    ''' </summary>
    Private Sub Set_SQL()

        oConn.ConnectionString = Connection

        ' After the first run tblSearch is dtSet's 検索 table, and Fill adds to existing rows, so
        ' clearing here keeps a second run from doubling the results.
        If tblSearch.Rows.Count > 0 Then
            tblSearch.Rows.Clear()
        End If

        ' Doubling quotes keeps a path such as C:\O'Data\Images\ from ending the SQL literal
        ' early; it becomes C:\O''Data\Images\.
        Dim sqlImagePath As String = Replace(ImagePath, "'", "''")

        strSQL = "SELECT Ｔ＿図書詳細.書名, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.著者名, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.出版社, " & vbCrLf
        ' The nested IIF takes the first case that matches. With 貸出可能冊数 0, 帯出禁止カウント 0, 蔵書数 2 and
        ' 貸出冊数 2, the first two tests fail and the third gives Zoom_4.bmp. With 貸出可能冊数 1 the
        ' result is Zoom.bmp at once.
        strSQL = strSQL &
        "(IIF(Ｑ＿貸出可能冊数.貸出可能冊数>0,'" & sqlImagePath & "Zoom.bmp'," &
        "IIF(Ｑ＿貸出可能冊数.貸出可能冊数=0 AND Ｑ＿貸出可能冊数.帯出禁止カウント>0,'" & sqlImagePath & "Zoom_2.bmp'," &
        "IIF(Ｑ＿貸出可能冊数.蔵書数>1 AND Ｑ＿貸出可能冊数.貸出冊数>0,'" & sqlImagePath & "Zoom_4.bmp'," & _
        "IIF(Ｔ＿図書.除籍フラグ= 1 AND Ｔ＿図書.不明図書フラグ= 0,'" & sqlImagePath & "Zoom_2.bmp'," &
        "IIF(Ｔ＿図書.除籍フラグ= 0 AND Ｔ＿図書.不明図書フラグ= 1,'" & sqlImagePath & "Zoom_2.bmp'," & _
        "IIF(Ｑ＿貸出可能冊数.貸出可能冊数>0,'" & sqlImagePath & "Zoom.bmp'," &
        "IIF(Ｑ＿貸出可能冊数.帯出禁止カウント>0 ,'" & sqlImagePath & "Zoom.bmp','" & sqlImagePath & "Zoom_4.bmp')))))))) AS 詳細, " & vbCrLf
        ' 予約 holds the same Zoom.jpg path on every row.
        strSQL = strSQL & "('" & sqlImagePath & "Zoom.jpg') AS 予約, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.ID, " & vbCrLf
        strSQL = strSQL & "Ｑ＿貸出可能冊数.帯出禁止カウント "
        strSQL = strSQL & "FROM (Ｔ＿図書 " & vbCrLf
        strSQL = strSQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID) " & vbCrLf
        ' Inner joins keep only IDs found in all three sources.
        strSQL = strSQL & "INNER JOIN Ｑ＿貸出可能冊数 ON Ｔ＿図書.ID = Ｑ＿貸出可能冊数.ID " & vbCrLf
        ' Every non-aggregated select expression but the constant 予約 is repeated here (SQL Server
        ' refuses a constant in GROUP BY), and 書名かな and 著者名かな are added, so ORDER BY can use any
        ' of these grouped columns.
        strSQL = strSQL & "GROUP BY "
        strSQL = strSQL & "Ｔ＿図書詳細.書名, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.著者名, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.出版社, " & vbCrLf
        strSQL = strSQL & _
        "(IIF(Ｑ＿貸出可能冊数.貸出可能冊数>0,'" & sqlImagePath & "Zoom.bmp'," &
        "IIF(Ｑ＿貸出可能冊数.貸出可能冊数=0 AND Ｑ＿貸出可能冊数.帯出禁止カウント>0,'" & sqlImagePath & "Zoom_2.bmp'," &
        "IIF(Ｑ＿貸出可能冊数.蔵書数>1 AND Ｑ＿貸出可能冊数.貸出冊数>0,'" & sqlImagePath & "Zoom_4.bmp'," & _
        "IIF(Ｔ＿図書.除籍フラグ= 1 AND Ｔ＿図書.不明図書フラグ= 0,'" & sqlImagePath & "Zoom_2.bmp'," &
        "IIF(Ｔ＿図書.除籍フラグ= 0 AND Ｔ＿図書.不明図書フラグ= 1,'" & sqlImagePath & "Zoom_2.bmp'," & _
        "IIF(Ｑ＿貸出可能冊数.貸出可能冊数>0,'" & sqlImagePath & "Zoom.bmp'," &
        "IIF(Ｑ＿貸出可能冊数.帯出禁止カウント>0 ,'" & sqlImagePath & "Zoom.bmp','" & sqlImagePath & "Zoom_4.bmp')))))))), " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.ID, " & vbCrLf
        strSQL = strSQL & "Ｑ＿貸出可能冊数.帯出禁止カウント, "
        strSQL = strSQL & "Ｔ＿図書詳細.書名かな, " & vbCrLf
        strSQL = strSQL & "Ｔ＿図書詳細.著者名かな " & vbCrLf

        Dim cnt As Integer
        Dim NARABIKAEMODE As String
        ' Each Personal1 element adds a sort key. For example, 書名かな then 著者名かな give "ORDER BY
        ' Ｔ＿図書詳細.書名かな,Ｔ＿図書詳細.著者名かな". Without the file the query has no ORDER BY, and row order is
        ' up to the server.
        If System.IO.File.Exists(KensakuFILENAME) Then
            cnt = 1
            Dim Xmlarabika As New System.Xml.XmlTextReader(KensakuFILENAME)
            While Xmlarabika.Read()
                Dim lNodeName As String
                lNodeName = Xmlarabika.LocalName
                If lNodeName = "Personal1" Then
                    NARABIKAEMODE = Xmlarabika.ReadString
                    If cnt = 1 Then
                        strSQL = strSQL & "ORDER BY Ｔ＿図書詳細." & NARABIKAEMODE
                        cnt = cnt + 1
                    Else
                        strSQL = strSQL & ",Ｔ＿図書詳細." & NARABIKAEMODE
                        cnt = cnt + 1
                    End If
                End If
            End While
            '終了処理
            Xmlarabika.Close()
        End If

        tblStyle.MappingName = "検索"

        ' Fill creates 検索 in dtSet on the first run and fills it again on later runs. tblSearch is
        ' then pointed at that table, so the row counts and indexes in the handlers read query
        ' results.
        oDa = New System.Data.SqlClient.SqlDataAdapter(strSQL, oConn)
        oDa.Fill(dtSet, "検索")
        'データテーブルを指定
        tblSearch = dtSet.Tables("検索")
        'データグリッドの設定（連携と読込）
        Grid_Search.SetDataBinding(dtSet, "検索")

    End Sub

    ''' <summary>
    ''' Assigning stores the value in Id through CInt, which throws on non-numeric text, and then
    ''' calls Narabikae; reading returns Id as text.
    ''' </summary>
    Public Property txt_Narabi() As String
        Get
            Return CStr(Id)
        End Get
        Set(ByVal Value As String)
            Id = CInt(Value)
            '並べ替え
            Narabikae()
        End Set
    End Property
End Class

Option Strict Off
Option Explicit On

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    '*************************************************************************************
    ' 関数名 ： CreateNo
    ' 機能説明 ： 画面で使う文言（m_LOCAL_MSG）を校種（m_School_Mode）に合わせて作成する
    ' 備考 ： 表示モード（lbl_Proc）の判定や各メッセージはすべて m_LOCAL_MSG を使うため、Load の最初に呼ぶ
    '*************************************************************************************
    Private Sub CreateNo()
        Call LOCAL_MSG_Set()
    End Sub

    '*************************************************************************************
    ' 関数名 ： CreateTable
    ' 機能説明 ： 貸出一覧（m_tblRental）の列を作成する
    ' 備考 ： 列の並びは CreateRental_WK1 が追加する値の並びと同じ。取消列は Flg_Cancel=1 の時だけ
    '*************************************************************************************
    Private Sub CreateTable()
        ' CreateDGStyle sets its table style's MappingName from this name, and a DataGrid uses a
        ' style only when the MappingName matches the bound table's name.
        m_tblRental.TableName = "Rental"
        m_tblRental.Columns.Clear()
        m_tblRental.Columns.Add(New DataColumn("書名", GetType(String)))
        m_tblRental.Columns.Add(New DataColumn("登録番号", GetType(Double)))
        m_tblRental.Columns.Add(New DataColumn("貸出年月日", GetType(String)))
        m_tblRental.Columns.Add(New DataColumn("返却予定日", GetType(String)))
        m_tblRental.Columns.Add(New DataColumn("貸出中フラグ", GetType(String)))
        m_tblRental.Columns.Add(New DataColumn("返却年月日", GetType(String)))
        m_tblRental.Columns.Add(New DataColumn("請求番号", GetType(String)))
        m_tblRental.Columns.Add(New DataColumn("延長", GetType(String)))
        ' The column order here decides the indexes that dgHistory_Click reads. With Flg_Cancel =
        ' 1 there are 10 columns: 延長 is at 7 (Count - 3), 取消 at 8 (Count - 2) and 状況_LONG at 9.
        ' Without it there are 9 columns and 延長 is at 7 (Count - 2). Column 3 holds the due date
        ' text and column 4 holds the mark that is compared with "△" and "×".
        If Flg_Cancel = 1 Then
            m_tblRental.Columns.Add(New DataColumn("取消", GetType(String)))
        End If
        ' 状況_LONG always comes last. When Flg_Cancel = 1 it is index 9, which dgHistory_Click must
        ' find non-zero before it cancels. No column style is created for it, so it stays hidden
        ' but can still be read by index.
        m_tblRental.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))
        '一覧の行番号 = テーブルの行番号で扱うため、新規行は出さない
        m_tblRental.DefaultView.AllowNew = False
    End Sub

    '*************************************************************************************
    ' 関数名 ： CreateDGStyle
    ' 機能説明 ： 貸出一覧（dgHistory）の表示スタイルを作成する
    ' 備考 ： dgHistory_Click は 延長 を 列数-3（取消あり）/列数-2（取消なし）、取消 を 列数-2 の
    '         位置で判定するので、延長・取消 は表示列の 8・9 番目に置く
    '*************************************************************************************
    Private Sub CreateDGStyle()
        Dim ts As New DataGridTableStyle
        Dim colImage As DataGridImageTextBoxColumn

        ts.MappingName = m_tblRental.TableName
        ts.AllowSorting = False
        ts.ReadOnly = True
        ' Copying the grid's own row header width keeps the style's row headers the same width the
        ' Resize calculation subtracts.
        ts.RowHeaderWidth = dgHistory.RowHeaderWidth

        AddLabelColumn(ts, "登録番号", m_LOCAL_MSG(0), 90, HorizontalAlignment.Center)
        AddLabelColumn(ts, "書名", m_LOCAL_MSG(1), 300, HorizontalAlignment.Left)
        AddLabelColumn(ts, "請求番号", m_LOCAL_MSG(2), 100, HorizontalAlignment.Left)
        AddLabelColumn(ts, "貸出年月日", m_LOCAL_MSG(3), 100, HorizontalAlignment.Center)
        AddLabelColumn(ts, "返却予定日", m_LOCAL_MSG(7), 100, HorizontalAlignment.Center)
        AddLabelColumn(ts, "貸出中フラグ", m_LOCAL_MSG(6), 50, HorizontalAlignment.Center)
        AddLabelColumn(ts, "返却年月日", m_LOCAL_MSG(5), 100, HorizontalAlignment.Center)

        colImage = New DataGridImageTextBoxColumn
        colImage.MappingName = "延長"
        colImage.HeaderText = m_LOCAL_MSG(8)
        colImage.Width = 50
        ts.GridColumnStyles.Add(colImage)
        If Flg_Cancel = 1 Then
            colImage = New DataGridImageTextBoxColumn
            colImage.MappingName = "取消"
            colImage.HeaderText = m_LOCAL_MSG(9)
            colImage.Width = 50
            ts.GridColumnStyles.Add(colImage)
        End If

        ' Clearing first lets this run more than once, because the collection will not accept a
        ' second style with the same mapping name.
        dgHistory.TableStyles.Clear()
        dgHistory.TableStyles.Add(ts)
        dgHistory.DataSource = m_tblRental
        ' Sizes 書名 at once. It has to come after the style is added, because the Resize handler
        ' exits while no table style exists.
        Call frm_21_Rental_Resize(Me, EventArgs.Empty)
    End Sub

    Private Sub AddLabelColumn(ByVal ts As DataGridTableStyle, ByVal strName As String, ByVal strHeader As String, ByVal iWidth As Integer, ByVal align As HorizontalAlignment)
        Dim col As New RentalTextColumn
        col.MappingName = strName
        col.HeaderText = strHeader
        col.Width = iWidth
        col.TextAlign = align
        ' Without this, DBNull cells such as an unset 返却年月日 would show the DataGrid's default null
        ' text instead of a blank.
        col.NullText = ""
        ts.GridColumnStyles.Add(col)
    End Sub

    '一覧は表示とクリックだけに使うので、セルの編集欄は出さない（編集欄がフォーカスを取らないように）
    Private Class RentalTextColumn
        Inherits DataGridTextAlignColumn

        ''' <summary>
        ''' The body is empty and does not call the base Edit, so no editing control is ever shown
        ''' for these columns.
        ''' </summary>
        Protected Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
        End Sub
    End Class

    '*************************************************************************************
    ' 関数名 ： frm_21_Rental_Resize
    ' 機能説明 ： 画面の大きさに合わせて、貸出一覧の書名の幅を広げる（縦スクロールバー分は空ける）
    '*************************************************************************************
    Private Sub frm_21_Rental_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim iWidth As Integer

        ' Resize can fire before the grid exists or before CreateDGStyle has added a style.
        If dgHistory Is Nothing OrElse dgHistory.TableStyles.Count = 0 Then Exit Sub

        ' For example, with a client width of 1000, a row header of 20 and VerticalScrollBarWidth
        ' at 17, the space is 959. Taking off the other columns (90+100+100+100+50+100+50, plus 50
        ' for 取消) leaves 319 for 書名.
        iWidth = dgHistory.ClientSize.Width - dgHistory.RowHeaderWidth - VerticalScrollBarWidth - 4
        For Each col As DataGridColumnStyle In dgHistory.TableStyles(0).GridColumnStyles
            If col.MappingName <> "書名" Then iWidth = iWidth - col.Width
        Next
        ' At 100 or less the old width is kept, so a narrow form scrolls sideways instead of
        ' squeezing the title.
        If iWidth > 100 Then
            dgHistory.TableStyles(0).GridColumnStyles("書名").Width = iWidth
        End If
    End Sub

    '*************************************************************************************
    ' 関数名 ： CreateRentalHistory
    ' 機能説明 ： 利用者の貸出一覧（今年度・過年度）を m_tblRental に作成し、冊数を表示する
    ' 返り値 ： True
    '*************************************************************************************
    Private Function CreateRentalHistory(ByVal IN_STUDENT_NO As Double) As Boolean
        INSTUDENTNO = IN_STUDENT_NO
        ' The three counters start at zero here and are displayed below, once the work-table
        ' builders have run.
        m_iKojinKasidasi = 0
        m_iKojinMihenkyaku = 0
        m_iEntai = 0

        '行の追加中に一覧が再描画・再配置されないよう、作成し終えるまで一覧から外す
        dgHistory.DataSource = Nothing
        ' The rows are cleared while the grid is unbound, so the grid does not redraw for each
        ' removal.
        m_tblRental.Rows.Clear()
        '個人の一覧は m_tblRental と同じ列（取消列は Flg_Cancel による）で作る
        m_tblRental_WK1 = m_tblRental.Clone()
        Call CreateRental_WK1()
        m_tblRental_Kanendo = New DataTable
        Call CreateRental_WK1_Kanendo()

        ' AddRentalRows skips a row whose 登録番号 and 貸出年月日 are already present, so this order lets
        ' current-year rows win over past-year duplicates.
        Call AddRentalRows(m_tblRental_WK1)
        Call AddRentalRows(m_tblRental_Kanendo)

        txt_KojinKasidasi.Text = CStr(m_iKojinKasidasi)
        txt_KojinMihenkyaku.Text = CStr(m_iKojinMihenkyaku)
        txt_KojinEntai.Text = CStr(m_iEntai)
        txt_KojinYoyaku.Text = CStr(GetYoyakuCount(IN_STUDENT_NO))

        dgHistory.DataSource = m_tblRental
        Return True
    End Function

    '*************************************************************************************
    ' 関数名 ： CreateRental_Class
    ' 機能説明 ： クラス貸出の一覧（延滞・貸出中・返却済・本日分・過年度）を m_tblRental に作成する
    '*************************************************************************************
    Private Sub CreateRental_Class(ByVal IN_Gakka As String, ByVal IN_Gakunen As String, ByVal IN_Class As String)
        dgHistory.DataSource = Nothing
        m_tblRental.Rows.Clear()
        'クラスの一覧は各関数が自分で列（取消列あり）を作る
        m_tblRental_WK1 = New DataTable
        Call CreateRental_Class_WK1(IN_Gakka, IN_Gakunen, IN_Class)
        Call CreateRental_Class_WK2(IN_Gakka, IN_Gakunen, IN_Class)
        Call CreateRental_Class_WK3(IN_Gakka, IN_Gakunen, IN_Class)
        Call CreateRental_Class_WK4(IN_Gakka, IN_Gakunen, IN_Class)
        m_tblRental_Kanendo = New DataTable
        Call M_KClass(IN_Gakka, IN_Gakunen, IN_Class)

        ' The first table added wins any duplicate, in the order WK1, WK2, WK3, WK4 and then past
        ' years.
        Call AddRentalRows(m_tblRental_WK1)
        Call AddRentalRows(m_tblRental_WK2)
        Call AddRentalRows(m_tblRental_WK3)
        Call AddRentalRows(m_tblRental_WK4)
        Call AddRentalRows(m_tblRental_Kanendo)

        dgHistory.DataSource = m_tblRental
    End Sub

    'ワークテーブルの行を列名で m_tblRental に追加する（同じ登録番号・貸出年月日の行は一度だけ）
    Private Sub AddRentalRows(ByVal tbl As DataTable)
        Dim i As Integer
        Dim bSame As Boolean

        For Each row As DataRow In tbl.Rows
            bSame = False
            For Each rowRental As DataRow In m_tblRental.Rows
                ' CStr on both sides compares the Double 登録番号 and the date text as strings; a
                ' DBNull in either column throws. For example, book 1234 lent twice on the same
                ' date is added once, while the same book on two different dates gives two rows.
                If CStr(rowRental("登録番号")) = CStr(row("登録番号")) And CStr(rowRental("貸出年月日")) = CStr(row("貸出年月日")) Then
                    bSame = True
                    Exit For
                End If
            Next
            If Not bSame Then
                ' Values are matched by column name, so a work table may order its columns
                ' differently. Columns it lacks stay Nothing, which Rows.Add turns into the column
                ' default.
                Dim nData(m_tblRental.Columns.Count - 1) As Object
                For i = 0 To m_tblRental.Columns.Count - 1
                    If tbl.Columns.Contains(m_tblRental.Columns(i).ColumnName) Then
                        nData(i) = row(m_tblRental.Columns(i).ColumnName)
                    End If
                Next
                m_tblRental.Rows.Add(nData)
            End If
        Next
        ' Marks the added rows as Unchanged, so the table carries no pending additions.
        m_tblRental.AcceptChanges()
    End Sub

    '*************************************************************************************
    ' 関数名 ： Return_bai
    ' 機能説明 ： 本の媒体種別（S_baitai）に貸出期間の指定があれば、その期間で返却予定日を決める
    ' 引数 ： 利用者区分（2:職員 それ以外:生徒）
    '*************************************************************************************
    Private Sub Return_bai(ByVal IN_GuestType As Integer)
        Dim iKikan As Integer = 0
        Dim i As Integer

        ' The bound is inclusive, so each medium array needs m_iMediumCount + 1 entries. If
        ' several entries match S_baitai, the last one wins.
        For i = 0 To m_iMediumCount
            If m_strMedium(i) = S_baitai Then
                If IN_GuestType = 2 Then
                    iKikan = m_ikMedium1(i)
                Else
                    iKikan = m_ikMedium2(i)
                End If
            End If
        Next
        ' A period of 0 means the medium has none, so the guest type rule applies. Otherwise, for
        ' example, 14 days from day 1 puts day 15 in the picker, and Henkyakubi(0) then moves it
        ' past closed days.
        If iKikan = 0 Then
            Call Henkyakubi(IN_GuestType)
        Else
            dtp_HenkouYotei.Value = DateAdd(DateInterval.Day, iKikan, dtp_Now.Value.Date)
            Call Henkyakubi(0)
        End If
    End Sub

    '*************************************************************************************
    ' 関数名 ： Henkyakubi
    ' 機能説明 ： 返却予定日を決めて表示し、登録に使う日付（Nitiji_K 貸出日 / Nitiji_H 返却予定日）にする
    ' 引数 ： 1:生徒（貸出日＋個人貸出期間(生徒)） 2:職員（貸出日＋個人貸出期間(職員)）
    '         0:日付選択（dtp_HenkouYotei）の日付をそのまま使う
    ' 備考 ： 返却予定日が休館日なら、開館日まで後ろへずらす
    '*************************************************************************************
    Private Sub Henkyakubi(ByVal IN_GuestType As Integer)
        Dim dteYotei As Date

        Select Case IN_GuestType
            Case 1
                ' .Date drops the time. For example, lending on day 1 with IndRenPer_Stu = 14
                ' gives day 15 before the closed-day shift.
                dteYotei = DateAdd(DateInterval.Day, m_gBaseInfo.gIndiviRentalPeriod.IndRenPer_Stu, dtp_Now.Value.Date)
            Case 2
                dteYotei = DateAdd(DateInterval.Day, m_gBaseInfo.gIndiviRentalPeriod.IndRenPer_Sta, dtp_Now.Value.Date)
            ' Any guest type other than 1 or 2 takes the date already in the picker, which
            ' Return_bai relies on.
            Case Else
                dteYotei = dtp_HenkouYotei.Value.Date
        End Select
        dteYotei = HenkyakubiEncyou(dteYotei)

        ' The comparison uses the full Value, so a picker holding a time of day is reset to
        ' midnight of the due date.
        If dtp_HenkouYotei.Value <> dteYotei Then
            dtp_HenkouYotei.Value = dteYotei
        End If
        STR_DATEW_RENTAL = MC.Str.GetWareki(dteYotei)
        dtp_HenkouYotei.CustomFormat = STR_DATEW_RENTAL
        lbl_Yotei.Text = STR_DATEW_RENTAL & Format(dteYotei, "(ddd)")
        ' Both dates are stored as "yyyy/MM/dd" text: the lending date from dtp_Now and the
        ' shifted due date.
        Nitiji_K = Format(dtp_Now.Value, "yyyy/MM/dd")
        Nitiji_H = Format(dteYotei, "yyyy/MM/dd")
    End Sub

    '*************************************************************************************
    ' 関数名 ： HenkyakubiEncyou
    ' 機能説明 ： 日付が休館日なら、休館日でない日まで後ろへずらした日付を返す
    '*************************************************************************************
    Private Function HenkyakubiEncyou(ByVal IN_Date As Date) As Date
        Dim dteDate As Date = IN_Date
        Dim i As Integer = 0

        '全て休館日の設定でも止まるよう、1年分で打ち切る
        Do While IsCloseDay(dteDate) And i < 366
            dteDate = DateAdd(DateInterval.Day, 1, dteDate)
            i = i + 1
        Loop
        Return dteDate
    End Function

    '*************************************************************************************
    ' 関数名 ： IsCloseDay
    ' 機能説明 ： 休館日か（基本情報 指定休館日）
    ' 備考 ： 指定休館日1～7 は曜日（1:日曜～7:土曜、Weekday の値）で、空白・"0" 以外なら休館。
    '         日付（yyyy/MM/dd など、カンマ区切りで複数可）が入っていれば、その日を休館とする。
    '         指定休館日10 は日付の指定のみ。
    '*************************************************************************************
    Private Function IsCloseDay(ByVal IN_Date As Date) As Boolean
        Dim strDays() As String
        Dim i As Integer

        With m_gBaseInfo.gCloseDay
            ' Indexes 0 to 6 stand for CloseDay1 to CloseDay7. Index 7 is CloseDay10, which the i
            ' < 7 test restricts to dates.
            strDays = New String() {.CloseDay1, .CloseDay2, .CloseDay3, .CloseDay4, .CloseDay5, .CloseDay6, .CloseDay7, .CloseDay10}
        End With
        For i = 0 To strDays.Length - 1
            ' Appending "" turns a Nothing field into an empty string, which the blank check below
            ' skips.
            For Each strDay As String In Split(strDays(i) & "", ",")
                If IsDate(strDay) Then
                    If CDate(strDay).Date = IN_Date.Date Then Return True
                ElseIf i < 7 And strDay <> "" And strDay <> "0" And i + 1 = Weekday(IN_Date) Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

End Class

' Shows one library user's borrowing history. The number entered in txt_SeitoNo is normalized,
' optionally mapped through m_ClsSerchCute and looked up in Ｔ＿利用者. Three loan queries then fill
' tblKojinRireki, which DG_KojinnRireki displays. Settings from SpJrConfig.xml (Mode,
' Flg_BookName) and from MC.Ctr (CD_FLG, CD_FLG2) are read before any lookup; they decide the
' label text, how the entry is trimmed and whether titles are masked. Seito_No carries the result
' between steps: Seito_NoK sets it to the found number or 0, and Jisseki and the count label act
' only when it is non-zero. The dates in txt_Date1 and txt_Date2 become a WHERE fragment added to
' every query, and leaving txt_Date2 reruns the history for the current user.
Option Strict Off
Option Explicit On
Imports System.Text
Imports main.MC
Partial Public Class frm_25_Kojinn

    ''' <summary>
    ''' Path of the settings file that ReadXml and Form1_Load read; when the file is absent, Mode
    ''' stays -1 and Flg_BookName stays 0, which selects the kanji layout and real titles.
    ''' </summary>
    Dim TenkenFILENAME As String = System.Windows.Forms.Application.StartupPath & "\SpJrConfig.xml"
    ''' <summary>
    ''' Connection string used by Seito_NoK and passed to the three loan queries; it is assigned
    ''' only in Form1_Load, so lookups need the form to have loaded.
    ''' </summary>
    Dim Connection As String
    Dim VerticalScrollBarWidth As Integer
    ''' <summary>
    ''' The user number last confirmed by Seito_NoK, or 0 when none is confirmed; Jisseki leaves the
    ''' list empty while it is 0, and every keypress in txt_SeitoNo resets it to 0.
    ''' </summary>
    Dim Seito_No As Double
    ''' <summary>
    ''' 0 selects hiragana-only captions and messages and shows the reading of the name; any other
    ''' value, including the default -1, selects kanji text and the plain name.
    ''' </summary>
    Dim Mode As Integer = -1

    Dim Strubg As String
    ''' <summary>
    ''' When 1, each of the three loan queries replaces every title with a row of asterisks; any
    ''' other value shows the title from Ｔ＿図書詳細.
    ''' </summary>
    Dim Flg_BookName As Integer
    Dim Nagasa As Integer
    ''' <summary>
    ''' When True, the Enter path keeps only the first 10 characters of the entry before the lookup.
    ''' </summary>
    Dim CD_FLG As Boolean
    ''' <summary>
    ''' When True, the Enter path drops the last character of the entry, and the number box accepts
    ''' up to 20 characters.
    ''' </summary>
    Dim CD_FLG2 As Boolean     '2007.04.20 追加
    ''' <summary>
    ''' Length of the entry just before the CD_FLG2 cut, used only to work out how many characters
    ''' to keep.
    ''' </summary>
    Dim Cute_Len As Integer     '2007.04.20 追加

    ''' <summary>
    ''' Used for the two record counts in the constructor and for mapping an entered number to a
    ''' user number through SerchGuestNo.
    ''' </summary>
    Private m_ClsSerchCute As ClsSerchCute = Nothing
    Dim m_bOthersBookNo1 As Boolean = False                         '他の図書登録№を使うかどうか
    Dim m_bOthersGuestNo1 As Boolean = False                         '他の利用者登録№を使うかどうか

    ''' <summary>
    ''' Reads the settings and connects m_ClsSerchCute before InitializeComponent, so Mode and the
    ''' two flags are known before any control exists.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '取得追加
        m_ClsSerchCute = New ClsSerchCute
        Call ReadXml()
        ' The connection comes from MC.Str.GetServerConnection, the same source Form1_Load uses
        ' for Connection, so the counts and the mapping see the same server as the history
        ' queries.
        m_ClsSerchCute.Conn(MC.Str.GetServerConnection)
        ' A count above zero turns this flag on; in this form the only effect is the wider
        ' MaxLength below.
        If m_ClsSerchCute.GetRecCount_OthersBooksNo() > 0 Then
            m_bOthersBookNo1 = True
        End If

        ' A count above zero makes both the Enter path and txt_SeitoNo_Validated pass the entry
        ' through SerchGuestNo before the user lookup.
        If m_ClsSerchCute.GetRecCount_OthersGestsNo() > 0 Then
            m_bOthersGuestNo1 = True
        End If

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' This runs after InitializeComponent because txt_SeitoNo does not exist before it, and
        ' the designer's MaxLength would otherwise overwrite this value.
        If m_bOthersBookNo1 Then
            txt_SeitoNo.MaxLength = 20
        End If

    End Sub

    ''' <summary>
    ''' Runs after the constructor: sets the default date range, builds the grid for the current
    ''' Mode, and reads CD_FLG and CD_FLG2 from MC.Ctr.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim counter As Integer
        ' Reads the same three settings as ReadXml a second time, so the values in force are the
        ' ones in the file when the form loads.
        If System.IO.File.Exists(TenkenFILENAME) Then
            counter = 1
            Dim xmlreader As New System.Xml.XmlTextReader(TenkenFILENAME)
            ' With XmlResolver set to Nothing, the reader does not fetch external resources that
            ' the file refers to.
            xmlreader.XmlResolver = Nothing

            ' Elements are matched by local name wherever they appear, so a later element with the
            ' same name overwrites an earlier value; a non-numeric Mode or Flg_BookName makes
            ' CType throw.
            While xmlreader.Read
                If xmlreader.LocalName = "Mode" Then Mode = CType(xmlreader.ReadString, Integer)
                If xmlreader.LocalName = "UseMstDir" Then Strubg = xmlreader.ReadString
                If xmlreader.LocalName = "Flg_BookName" Then Flg_BookName = CType(xmlreader.ReadString, Integer)
            End While
            xmlreader.Close()
        End If


        ' Seito_NoK and Jisseki both read this field, so it must be set before the first lookup.
        Connection = MC.Str.GetServerConnection
        VerticalScrollBarWidth = SystemInformation.VerticalScrollBarWidth

        '期間の設定
        Select Case DateAndTime.Month(Now)
            ' The range starts on April 1 of the April-to-March year that contains today: in
            ' January to March of year Y that is Y-1/04/01, in any other month Y/04/01.
            Case 1, 2, 3
                txt_Date1.Text = CStr(DateAndTime.Year(DateAndTime.Now) - 1) & "/04/01"   '日付の設定
            Case Else
                txt_Date1.Text = CStr(DateAndTime.Year(DateAndTime.Now)) & "/04/01"    '日付の設定
        End Select
        ' The end of the range defaults to today, written in yyyy/MM/dd form.
        txt_Date2.Text = Format(DateAndTime.Now, "yyyy/MM/dd")    '日付の設定

        ' Both branches build the same eight-column table and grid and differ only in header text;
        ' the captions set here follow the same hiragana or kanji choice.
        If Mode = 0 Then    '説明ラベルの設定
            Call CreateSeitoRireki()
            Button7.Text = "もどる"
            GroupBox1.Text = "りようカードのばんごうをにゅうりょくしてください。"
            Label1.Text = "ばんごう"
            Label7.Text = "きかん"
            Label3.Text = "ねん"
            Label5.Text = "くみ"
        Else
            Call CreateSeitoRireki_2()
            Button7.Text = "戻る"
            GroupBox1.Text = "利用カードの番号を入力して下さい。"
            Label1.Text = "利用者番号"
            Label7.Text = "期間"
            Label3.Text = "年"
            Label5.Text = "組"
        End If

        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
        Me.TopMost = True
        ' CD_FLG and CD_FLG2 are read once, here, and only the Enter path in txt_SeitoNo_KeyPress
        ' uses them.
        CD_FLG = MC.Ctr.GetCD_FLG()
        CD_FLG2 = MC.Ctr.GetCute_CD_FLG()

        ' This widening comes on top of the constructor's, so either condition raises MaxLength to
        ' 20.
        If CD_FLG2 = True Then
            txt_SeitoNo.MaxLength = 20
        End If

    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Form-level key events reach this handler only while KeyPreview is True; txt_SeitoNo turns
    ''' KeyPreview off while it has focus, so Enter there runs the lookup instead of moving on with
    ''' a Tab.
    ''' </summary>
    Private Sub Form32_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Enter Then
            SendKeys.Send("{TAB}")
        End If
    End Sub
    ''' <summary>
    ''' Defines the columns of tblKojinRireki and a table style that shows six of them with hiragana
    ''' headers, then binds the grid; 貸出中フラグ and 状況_LONG stay in the table but have no column style,
    ''' so the grid does not show them.
    ''' </summary>
    Private Function CreateSeitoRireki() As Long
        Dim WK_DT As System.Windows.Forms.DataGridTableStyle
        Dim Style_rCode As DataGridTextAlignColumn
        Dim Style_sCode As DataGridTextAlignColumn
        Dim Style_sItemText As DataGridTextAlignColumn
        Dim Style_sKyotu As DataGridTextAlignColumn
        Dim Style_sKenkin As DataGridTextAlignColumn
        Dim Style_sHenkin As DataGridTextAlignColumn
        Dim AP_Cur As System.Windows.Forms.CurrencyManager
        Dim AP_DV As System.Data.DataView

        WK_DT = New System.Windows.Forms.DataGridTableStyle
        WK_DT.PreferredRowHeight = 24
        WK_DT.RowHeadersVisible = True

        ' This column order must match every other work table in this form, because rows are
        ' copied between them by ItemArray position.
        tblKojinRireki.Columns.Clear()
        tblKojinRireki.Columns.Add(New DataColumn("貸出年月日", GetType(String)))
        tblKojinRireki.Columns.Add(New DataColumn("登録番号", GetType(Double)))
        tblKojinRireki.Columns.Add(New DataColumn("書名", GetType(String)))
        tblKojinRireki.Columns.Add(New DataColumn("貸出中フラグ", GetType(Boolean)))
        tblKojinRireki.Columns.Add(New DataColumn("返却年月日", GetType(String)))
        tblKojinRireki.Columns.Add(New DataColumn("返却予定日", GetType(Date)))
        tblKojinRireki.Columns.Add(New DataColumn("状況", GetType(String)))
        tblKojinRireki.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))

        '条件説明修正(2006.11.28)-----------------------------------
        Style_rCode = New DataGridTextAlignColumn
        ' Columns appear in the order their styles are added: lend date, return date, status mark,
        ' due date, number, title.
        Style_rCode.HeaderText = "かりたひ"
        Style_rCode.MappingName = "貸出年月日"
        Style_rCode.Width = 120
        ' An empty NullText shows a blank cell when a value is DBNull, instead of the grid's
        ' default null text.
        Style_rCode.NullText = ""
        Style_rCode.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_rCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Right

        Style_rCode.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_rCode.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_rCode.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_rCode)
        '-------------------------------------

        Style_sHenkin = New DataGridTextAlignColumn
        Style_sHenkin.HeaderText = "かえしたひ"
        Style_sHenkin.MappingName = "返却年月日"
        Style_sHenkin.Width = 120
        Style_sHenkin.NullText = ""
        Style_sHenkin.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_sHenkin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right

        Style_sHenkin.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_sHenkin.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_sHenkin.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_sHenkin)

        Style_sItemText = New DataGridTextAlignColumn
        ' The status column has no header; it shows the mark each query puts on its rows, which
        ' tells overdue, current and returned loans apart.
        Style_sItemText.HeaderText = ""
        Style_sItemText.MappingName = "状況"
        Style_sItemText.Width = 50
        Style_sItemText.NullText = ""
        Style_sItemText.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_sItemText.TextAlign = System.Windows.Forms.HorizontalAlignment.Center

        Style_sItemText.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_sItemText.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_sItemText.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_sItemText)

        Style_sKenkin = New DataGridTextAlignColumn
        Style_sKenkin.HeaderText = "かえすひ"
        Style_sKenkin.MappingName = "返却予定日"
        Style_sKenkin.Width = 120
        Style_sKenkin.NullText = ""
        Style_sKenkin.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_sKenkin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right

        Style_sKenkin.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_sKenkin.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_sKenkin.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_sKenkin)

        Style_sCode = New DataGridTextAlignColumn
        Style_sCode.HeaderText = "ばんごう"
        Style_sCode.MappingName = "登録番号"
        Style_sCode.Width = 120
        ' Pads the registration number to ten digits, so 123 is shown as 0000000123.
        Style_sCode.Format = "0000000000"
        Style_sCode.NullText = ""
        Style_sCode.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_sCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Right

        Style_sCode.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_sCode.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_sCode.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_sCode)

        Style_sKyotu = New DataGridTextAlignColumn
        Style_sKyotu.HeaderText = "本のなまえ"
        Style_sKyotu.MappingName = "書名"
        Style_sKyotu.Width = 410
        Style_sKyotu.NullText = ""
        Style_sKyotu.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_sKyotu.TextAlign = System.Windows.Forms.HorizontalAlignment.Left

        Style_sKyotu.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_sKyotu.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_sKyotu.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_sKyotu)

        WK_DT.AlternatingBackColor = System.Drawing.Color.AliceBlue
        WK_DT.GridLineColor = System.Drawing.Color.SlateGray
        ' TableStyles.Add appends, and the lines below change TableStyles(0), which assumes this
        ' is the first and only style; the method is therefore meant to run once per form.
        DG_KojinnRireki.TableStyles.Add(WK_DT)

        DG_KojinnRireki.CaptionVisible = False
        DG_KojinnRireki.ReadOnly = True
        DG_KojinnRireki.ParentRowsVisible = False
        DG_KojinnRireki.GridLineColor = System.Drawing.Color.SlateGray

        DG_KojinnRireki.TableStyles(0).RowHeaderWidth = 25
        ' With sorting turned off, the grid keeps the row order the queries produce: overdue
        ' loans, then current loans, then returned loans.
        DG_KojinnRireki.TableStyles(0).AllowSorting = False

        DG_KojinnRireki.PreferredRowHeight = 15
        ' Binding the DataTable itself means the later Rows.Clear and Rows.Add calls in Jisseki
        ' show up in the grid without rebinding.
        DG_KojinnRireki.DataSource = tblKojinRireki

        DG_KojinnRireki.ReadOnly = True

        ' For a DataTable source, the CurrencyManager's list is its DataView; setting AllowNew to
        ' False removes the empty new-row line at the bottom of the grid.
        AP_Cur = CType(Me.BindingContext(DG_KojinnRireki.DataSource), CurrencyManager)
        AP_DV = CType(AP_Cur.List, DataView)
        AP_DV.AllowNew = False

    End Function
    ''' <summary>
    ''' Same as CreateSeitoRireki but with kanji headers; if either method changes, both must keep
    ''' the same columns in the same order.
    ''' </summary>
    Private Function CreateSeitoRireki_2() As Long
        Dim WK_DT As System.Windows.Forms.DataGridTableStyle
        Dim Style_rCode As DataGridTextAlignColumn
        Dim Style_sCode As DataGridTextAlignColumn
        Dim Style_sItemText As DataGridTextAlignColumn
        Dim Style_sKyotu As DataGridTextAlignColumn
        Dim Style_sKenkin As DataGridTextAlignColumn
        Dim Style_sHenkin As DataGridTextAlignColumn
        Dim AP_Cur As System.Windows.Forms.CurrencyManager
        Dim AP_DV As System.Data.DataView

        WK_DT = New System.Windows.Forms.DataGridTableStyle
        WK_DT.PreferredRowHeight = 24
        WK_DT.RowHeadersVisible = True

        tblKojinRireki.Columns.Clear()
        tblKojinRireki.Columns.Add(New DataColumn("貸出年月日", GetType(String)))
        tblKojinRireki.Columns.Add(New DataColumn("登録番号", GetType(Double)))
        tblKojinRireki.Columns.Add(New DataColumn("書名", GetType(String)))
        tblKojinRireki.Columns.Add(New DataColumn("貸出中フラグ", GetType(Boolean)))
        tblKojinRireki.Columns.Add(New DataColumn("返却年月日", GetType(String)))
        tblKojinRireki.Columns.Add(New DataColumn("返却予定日", GetType(Date)))
        tblKojinRireki.Columns.Add(New DataColumn("状況", GetType(String)))
        tblKojinRireki.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))

        Style_rCode = New DataGridTextAlignColumn
        Style_rCode.HeaderText = "貸出日"
        Style_rCode.MappingName = "貸出年月日"
        Style_rCode.Width = 120
        Style_rCode.NullText = ""
        Style_rCode.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_rCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Right

        Style_rCode.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_rCode.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_rCode.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_rCode)

        Style_sHenkin = New DataGridTextAlignColumn
        Style_sHenkin.HeaderText = "返却日"
        Style_sHenkin.MappingName = "返却年月日"
        Style_sHenkin.Width = 120
        Style_sHenkin.NullText = ""
        Style_sHenkin.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_sHenkin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right

        Style_sHenkin.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_sHenkin.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_sHenkin.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_sHenkin)

        Style_sItemText = New DataGridTextAlignColumn
        Style_sItemText.HeaderText = ""
        Style_sItemText.MappingName = "状況"
        Style_sItemText.Width = 50
        Style_sItemText.NullText = ""
        Style_sItemText.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_sItemText.TextAlign = System.Windows.Forms.HorizontalAlignment.Center

        Style_sItemText.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_sItemText.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_sItemText.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_sItemText)

        Style_sKenkin = New DataGridTextAlignColumn
        Style_sKenkin.HeaderText = "返却予定日"
        Style_sKenkin.MappingName = "返却予定日"
        Style_sKenkin.Width = 120
        Style_sKenkin.NullText = ""
        Style_sKenkin.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_sKenkin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right

        Style_sKenkin.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_sKenkin.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_sKenkin.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_sKenkin)

        Style_sCode = New DataGridTextAlignColumn
        Style_sCode.HeaderText = "登録番号"
        Style_sCode.MappingName = "登録番号"
        Style_sCode.Width = 120
        Style_sCode.Format = "0000000000"
        Style_sCode.NullText = ""
        Style_sCode.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_sCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Right

        Style_sCode.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_sCode.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_sCode.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_sCode)

        Style_sKyotu = New DataGridTextAlignColumn
        Style_sKyotu.HeaderText = "資料名"
        Style_sKyotu.MappingName = "書名"
        Style_sKyotu.Width = 410
        Style_sKyotu.NullText = ""
        Style_sKyotu.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Style_sKyotu.TextAlign = System.Windows.Forms.HorizontalAlignment.Left

        Style_sKyotu.TextBox.BackColor = DG_KojinnRireki.SelectionBackColor
        Style_sKyotu.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Style_sKyotu.TextBox.Font = DG_KojinnRireki.Font

        WK_DT.GridColumnStyles.Add(Style_sKyotu)

        WK_DT.AlternatingBackColor = System.Drawing.Color.AliceBlue
        WK_DT.GridLineColor = System.Drawing.Color.SlateGray
        DG_KojinnRireki.TableStyles.Add(WK_DT)

        DG_KojinnRireki.CaptionVisible = False
        DG_KojinnRireki.ReadOnly = True
        DG_KojinnRireki.ParentRowsVisible = False
        DG_KojinnRireki.GridLineColor = System.Drawing.Color.SlateGray

        DG_KojinnRireki.TableStyles(0).RowHeaderWidth = 25
        DG_KojinnRireki.TableStyles(0).AllowSorting = False

        DG_KojinnRireki.PreferredRowHeight = 15
        DG_KojinnRireki.DataSource = tblKojinRireki

        DG_KojinnRireki.ReadOnly = True

        AP_Cur = CType(Me.BindingContext(DG_KojinnRireki.DataSource), CurrencyManager)
        AP_DV = CType(AP_Cur.List, DataView)
        AP_DV.AllowNew = False

    End Function


    ''' <summary>
    ''' Runs on every keypress in txt_SeitoNo, not only on Enter: each key clears the current list,
    ''' repairs invalid dates and resets Seito_No, and only Enter goes on to the lookup.
    ''' </summary>
    Private Sub txt_SeitoNo_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_SeitoNo.KeyPress
        Dim WK_SJ_ENC As Encoding = Encoding.GetEncoding("Shift_Jis")

        ' Only digits, letters and Backspace are inserted into the box; any other key, Enter
        ' included, is marked handled so it is not inserted, but the rest of this handler still
        ' runs for it.
        If (e.KeyChar < "0"c Or e.KeyChar > "9"c) And e.KeyChar <> Microsoft.VisualBasic.vbBack And (Char.ToUpper(e.KeyChar) < "A"c Or Char.ToUpper(e.KeyChar) > "Z"c) Then
            '  キーが押されたことを知らせない。
            e.Handled = True
        End If
        ' Keeps form-level Enter handling off while the user types, so Enter stays with this
        ' handler.
        Me.KeyPreview = False

        ' KeyPress fires before the new character is inserted, so this narrows the text typed so
        ' far; for example, full-width "１２３" becomes "123".
        If IsHalf(txt_SeitoNo.Text) = False Then
            txt_SeitoNo.Text = StrConv(txt_SeitoNo.Text, VbStrConv.Narrow) '半角
        End If

        ' Clearing the tables on each key empties the grid as soon as the user types, so the
        ' previous history is never shown next to a new number.
        tblKojinRireki.Rows.Clear()
        DataTable_WK.Rows.Clear()

        '日付の設定
        If IsDate(txt_Date1.Text) = False Then
            Select Case DateAndTime.Month(Now)
                Case 1, 2, 3
                    txt_Date1.Text = CStr(DateAndTime.Year(DateAndTime.Now) - 1) & "/04/01"
                Case Else
                    txt_Date1.Text = CStr(DateAndTime.Year(DateAndTime.Now)) & "/04/01"
            End Select
        End If

        If IsDate(txt_Date2.Text) = False Then
            txt_Date2.Text = Format(DateAndTime.Now, "yyyy/MM/dd")
        End If

        Seito_No = 0

        ' Enter arrives here as a carriage return in KeyChar.
        If (e.KeyChar = ControlChars.Cr) Then
            If Len(txt_SeitoNo.Text) > 0 Then
                If CD_FLG = True Then
                    ' For example, "123456789012" becomes "1234567890"; Mid returns the whole text
                    ' when it is ten characters or fewer.
                    txt_SeitoNo.Text = Mid(txt_SeitoNo.Text, 1, 10)
                End If

                If CD_FLG2 = True Then
                    ' Drops the last character, so "12345678901" becomes "1234567890"; when both
                    ' flags are True this cut follows the ten-character one, leaving at most nine
                    ' characters.
                    Cute_Len = Len(txt_SeitoNo.Text)
                    txt_SeitoNo.Text = Mid(txt_SeitoNo.Text, 1, Cute_Len - 1)
                End If

                Dim strGuestNo As String
                strGuestNo = ""
                If m_bOthersGuestNo1 Then
                    ' When SerchGuestNo returns a non-empty string, that value replaces the entry;
                    ' an empty result keeps the entry as typed.
                    strGuestNo = m_ClsSerchCute.SerchGuestNo(txt_SeitoNo.Text)
                    If strGuestNo <> "" Then
                        txt_SeitoNo.Text = strGuestNo
                    End If

                    WK_SJ_ENC = Encoding.GetEncoding("Shift_Jis")
                    ' Shift_JIS counts ASCII characters as one byte and full-width characters as
                    ' two; above 19 bytes the text is rebuilt from its first 20 bytes, so a
                    ' 25-digit entry is cut to 20 digits.
                    If WK_SJ_ENC.GetByteCount(txt_SeitoNo.Text) > 19 Then

                        txt_SeitoNo.Text = New String(WK_SJ_ENC.GetChars(WK_SJ_ENC.GetBytes(txt_SeitoNo.Text), 0, 20))
                        ' Moves the caret to the end of the shortened text.
                        txt_SeitoNo.SelectionStart = Len(txt_SeitoNo.Text)
                    End If
                Else
                    WK_SJ_ENC = Encoding.GetEncoding("Shift_Jis")
                End If
                If Len(txt_SeitoNo.Text) > 0 Then
                    ' IsNumeric guards the implicit String-to-Double conversion in the Seito_NoK
                    ' call; letters let through by the key filter stop here with an input-format
                    ' message.
                    If Not IsNumeric(txt_SeitoNo.Text) Then
                        MsgBox("入力方式が違います", , "入力エラー")
                        txt_SeitoNo.Focus()
                        Exit Sub
                    End If
                Else
                    ' The CD_FLG2 cut leaves a one-character entry empty, with nothing to look up.
                    Exit Sub
                End If
                ' The order matters: Seito_NoK sets Seito_No and clears the box, and Jisseki then
                ' loads the history for that number, since Jisseki returns an empty list while
                ' Seito_No is 0.
                Seito_NoK(txt_SeitoNo.Text)
                Call Jisseki()
                LBL.Visible = True

                ' After a failed lookup, Seito_NoK has already shown an error, so the count label
                ' and the image are left unchanged.
                If Seito_No = 0 Then
                Else

                    Select Case Mode
                        Case 0
                            ' The count is the total number of rows from all three queries,
                            ' formatted with a thousands separator, so 1234 reads "1,234".
                            LBL.Text = "あなたがかりた本は、" & Format(tblKojinRireki.Rows.Count, "#,##0") & "さつです。"
                        Case Else
                            LBL.Text = "あなたが借りた本は、" & Format(tblKojinRireki.Rows.Count, "#,##0") & "冊です。"
                    End Select
                    ' The image path is built from the startup folder; Image.FromFile throws when
                    ' the file is missing.
                    PB_BarcodeLogo1.Image = Image.FromFile((System.Windows.Forms.Application.StartupPath & "\images\" & "ムツツノブルーマイマイ.bmp").Replace("\", "/"))
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Collects the matching file paths in folder and then, depth-first, in every subfolder into
    ''' files; AddRange is called on files directly, so it must already be a list.
    ''' </summary>
    Private Sub GetAllFiles(ByVal folder As String, ByVal searchPattern As String, ByRef files As ArrayList)
        Dim File() As String = System.IO.Directory.GetFiles(folder, searchPattern)
        files.AddRange(File)
        Dim subDir() As String
        Dim subFolder As String
        subDir = System.IO.Directory.GetDirectories(folder)
        For Each subFolder In subDir
            GetAllFiles(subFolder, searchPattern, files)
        Next subFolder
    End Sub
    ''' <summary>
    ''' Looks up Seito in Ｔ＿利用者 through a parameter. On a hit it records Seito_No and shows the
    ''' name; on a miss it sets Seito_No to 0 and shows an error in the current Mode's script. The
    ''' input box is cleared in both cases.
    ''' </summary>
    Private Sub Seito_NoK(ByVal Seito As Double)
        Dim Cn As New SqlClient.SqlConnection
        Dim Com As New SqlClient.SqlCommand
        Dim DR As SqlClient.SqlDataReader
        Dim SQL As String
        SQL = "SELECT 利用者, 利用者氏名, ふりがな "
        SQL = SQL & "FROM Ｔ＿利用者 "
        SQL = SQL & "WHERE 利用者番号= @SEITO_NO"

        Cn.ConnectionString = Connection
        Com.Connection = Cn
        Com.CommandText = SQL
        ' The number is sent as a parameter, so it never becomes part of the SQL text.
        Com.Parameters.AddWithValue("@SEITO_NO", Seito)
        Cn.Open()
        DR = Com.ExecuteReader
        ' Only the first matching row is read; any further rows with the same number are ignored.
        If DR.HasRows() Then
            DR.Read()
            ' The stored number is numeric, so an entry such as "0000123" is kept as 123.
            Seito_No = CType(CStr(Seito), Double)

            Dim tmpFurigana As String = ""
            Select Case Mode
                Case 0
                    ' In Mode 0 the reading is shown in hiragana, and a DBNull or empty reading
                    ' falls back to the plain name; converting to full width first lets half-width
                    ' katakana become hiragana.
                    If DR("ふりがな") Is System.DBNull.Value Then
                        tmpFurigana = DR("利用者氏名").ToString
                    Else
                        If DR("ふりがな") = "" Then
                            tmpFurigana = DR("利用者氏名").ToString
                        Else
                            tmpFurigana = DR("ふりがな")
                            tmpFurigana = StrConv(tmpFurigana, VbStrConv.Wide)
                            tmpFurigana = StrConv(tmpFurigana, VbStrConv.Hiragana)
                        End If
                    End If

                Case Else
                    tmpFurigana = DR("利用者氏名").ToString
            End Select
            Me.lbl_Furigana.Text = tmpFurigana
            ' Because the box is cleared, a later Validated event sees empty text and does not
            ' repeat the lookup.
            Me.txt_SeitoNo.Clear()
        Else
            Seito_No = 0
            If Mode = 0 Then
                System.Windows.Forms.MessageBox.Show("にゅうりょくされたばんごうが、まちがっています。", "エラー", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            Else
                System.Windows.Forms.MessageBox.Show("入力された利用者番号が、間違っています。", "エラー", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            End If
            Me.txt_SeitoNo.Clear()
            txt_SeitoNo.Focus()
        End If
        If DR IsNot Nothing Then
            DR.Close()
        End If
        If Cn IsNot Nothing Then
            Cn.Close()
        End If

    End Sub
    '**********************************************************************
    '-----貸出の処理-----
    'ホーム画面での顧客履歴を作成
    Private Function CreateKojinRireki(ByVal IN_Connection As String) As Boolean

        ' Fills DataTable_WK with the three groups of loans for Seito_No, filtered by the date
        ' fragment from GetWhereTannin.
        Dim WhereTanin As String = ""

        Dim i As Long
        Dim Cn As New SqlClient.SqlConnection
        Dim Com As New SqlClient.SqlCommand
        Dim DR As SqlClient.SqlDataReader

        ' Columns are added only when a table has none, so a table already shaped by
        ' CreateSeitoRireki keeps its layout.
        If tblKojinRireki.Columns.Count = 0 Then
            tblKojinRireki.Clear()
            tblKojinRireki.Columns.Clear()
            tblKojinRireki.Columns.Add(New DataColumn("貸出年月日", GetType(String)))
            tblKojinRireki.Columns.Add(New DataColumn("登録番号", GetType(Double)))
            tblKojinRireki.Columns.Add(New DataColumn("書名", GetType(String)))
            tblKojinRireki.Columns.Add(New DataColumn("貸出中フラグ", GetType(Boolean)))
            tblKojinRireki.Columns.Add(New DataColumn("返却年月日", GetType(String)))
            tblKojinRireki.Columns.Add(New DataColumn("返却予定日", GetType(Date)))
            tblKojinRireki.Columns.Add(New DataColumn("状況", GetType(String)))
            tblKojinRireki.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))
        End If

        ' DataTable_WK collects the rows of all three queries before Jisseki copies them into the
        ' grid's table, so it needs the same eight columns in the same order.
        If DataTable_WK.Columns.Count = 0 Then
            DataTable_WK.Clear()
            DataTable_WK.Columns.Clear()
            DataTable_WK.Columns.Add(New DataColumn("貸出年月日", GetType(String)))
            DataTable_WK.Columns.Add(New DataColumn("登録番号", GetType(Double)))
            DataTable_WK.Columns.Add(New DataColumn("書名", GetType(String)))
            DataTable_WK.Columns.Add(New DataColumn("貸出中フラグ", GetType(Boolean)))
            DataTable_WK.Columns.Add(New DataColumn("返却年月日", GetType(String)))
            DataTable_WK.Columns.Add(New DataColumn("返却予定日", GetType(Date)))
            DataTable_WK.Columns.Add(New DataColumn("状況", GetType(String)))
            DataTable_WK.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))
        End If

        ' The same date fragment is passed to all three queries, so the period filters overdue,
        ' current and returned loans alike.
        WhereTanin = GetWhereTannin()
        ' The order of these calls sets the order of the list: overdue loans (×) first, then loans
        ' not yet due (△), then returned loans (○). Their Boolean results are not checked, so a
        ' failed query adds only the rows it read before failing.
        Call CreateKasidasi_WK1(Seito_No, IN_Connection, WhereTanin)
        Call CreateKasidasi_WK2(Seito_No, IN_Connection, WhereTanin)
        Call CreateKasidasi_WK3(Seito_No, IN_Connection, WhereTanin)


        For i = 0 To tblKasidasi_WK1.Rows.Count - 1
            ' ItemArray copies values by position, which is why all these tables share one column
            ' order; AcceptChanges marks each copied row as unchanged.
            DataTable_WK.Rows.Add(tblKasidasi_WK1.Rows(i).ItemArray)
            DataTable_WK.AcceptChanges()
        Next


        For i = 0 To tblKasidasi_WK2.Rows.Count - 1
            DataTable_WK.Rows.Add(tblKasidasi_WK2.Rows(i).ItemArray)
            DataTable_WK.AcceptChanges()
        Next

        For i = 0 To tblKasidasi_WK3.Rows.Count - 1
            DataTable_WK.Rows.Add(tblKasidasi_WK3.Rows(i).ItemArray)
            DataTable_WK.AcceptChanges()
        Next

    End Function

    ''' <summary>
    ''' Runs the three history queries for Seito_No and puts their rows into tblKojinRireki, fresh on
    ''' every call. Seito_No 0 (no user found) leaves the list empty.
    ''' </summary>
    Private Sub Jisseki()
        Dim i As Long

        tblKojinRireki.Rows.Clear()
        DataTable_WK.Rows.Clear()
        If Seito_No = 0 Then Exit Sub

        ' CreateKojinRireki refills DataTable_WK, whose rows are then copied one by one into
        ' tblKojinRireki, so the bound grid updates without rebinding.
        Call CreateKojinRireki(Connection)
        For i = 0 To DataTable_WK.Rows.Count - 1
            tblKojinRireki.Rows.Add(DataTable_WK.Rows(i).ItemArray)
        Next
        tblKojinRireki.AcceptChanges()
    End Sub

    'ホームからのUI条件よりWhere句を作成
    Private Function GetWhereTannin() As String

        ' Builds a condition on Ｔ＿貸出.貸出年月日 from the two date boxes, with each date wrapped in
        ' single quotes, and returns it as text joined by MC.Str.ConvWhereAddOfAnd; an empty
        ' string means no date condition.
        Dim WKPariment As String = ""
        Dim CodeKikan1 As String
        Dim CodeKikan2 As String
        Dim strjuge As String = ""
        Dim ArryWHERE As New ArrayList

        ' This branch runs when MC.Str.IsNull reports that either box has text. The operator
        ' argument tells ConvWhereCondition which bounds exist: ">" for only a start date, "<" for
        ' only an end date, Nothing for both.
        If Not MC.Str.IsNull(txt_Date1.Text) Or Not MC.Str.IsNull(txt_Date2.Text) Then
            ' Validity is tested on the control's Value, while the quoted string is built from its
            ' Text.
            If IsDate(txt_Date1.Value) Then
                If Not MC.Str.IsNull(txt_Date1.Text) Then
                    CodeKikan1 = "'" & txt_Date1.Text & "'"
                End If
            End If

            If IsDate(txt_Date2.Value) Then
                If Not MC.Str.IsNull(txt_Date2.Text) Then
                    CodeKikan2 = "'" & txt_Date2.Text & "'"
                End If
            End If

            If IsDate(txt_Date1.Value) And Not IsDate(txt_Date2.Value) Then
                strjuge = "Ｔ＿貸出.貸出年月日"
                strjuge = strjuge & MC.Str.ConvWhereCondition(CodeKikan1, CodeKikan2, ">")
            ElseIf IsDate(txt_Date2.Value) And Not IsDate(txt_Date1.Value) Then
                strjuge = "Ｔ＿貸出.貸出年月日"
                strjuge = strjuge & MC.Str.ConvWhereCondition(CodeKikan1, CodeKikan2, "<")
            ElseIf IsDate(txt_Date1.Value) = True And IsDate(txt_Date2.Value) = True Then
                strjuge = "Ｔ＿貸出.貸出年月日"
                strjuge = strjuge & MC.Str.ConvWhereCondition(CodeKikan1, CodeKikan2, Nothing)
            End If

            If strjuge <> "" Then
                ' Any doubled single quote in the fragment is collapsed to one before the fragment
                ' is added.
                strjuge = Replace(strjuge, "''", "'")
                ArryWHERE.Add(strjuge)
            End If

        ElseIf Not IsDate(txt_Date1.Value) And Not IsDate(txt_Date2.Value) Then
            Select Case DateAndTime.Month(Now)
                Case 1, 2, 3
                    ' Subtracting one year with DateAdd before taking the year gives last year's
                    ' number.
                    CodeKikan1 = "'" & DateAndTime.Year(DateAndTime.DateAdd(DateInterval.Year, -1, DateAndTime.Now)) & "/04/01" & "'"
                    CodeKikan2 = "'" & DateAndTime.Year(DateAndTime.Now) & "/03/31" & "'"
                Case 4, 5, 6, 7, 8, 9, 10, 11, 12
                    CodeKikan1 = "'" & DateAndTime.Year(DateAndTime.Now) & "/04/01" & "'"
                    ' Addition binds tighter than &, so the year is incremented before it is
                    ' joined to the string, giving Y+1/03/31.
                    CodeKikan2 = "'" & DateAndTime.Year(DateAndTime.Now) + 1 & "/03/31" & "'"
            End Select

            If IsDate(CodeKikan1) Then
                strjuge = "Ｔ＿貸出.貸出年月日"
                strjuge = strjuge & MC.Str.ConvWhereCondition(CodeKikan1, CodeKikan2, ">")
            ElseIf IsDate(CodeKikan2) Then
                strjuge = "Ｔ＿貸出.貸出年月日"
                strjuge = strjuge & MC.Str.ConvWhereCondition(CodeKikan1, CodeKikan2, "<")
            ElseIf IsDate(CodeKikan1) = True And IsDate(txt_Date2.Value) Then
                strjuge = "Ｔ＿貸出.貸出年月日"
                strjuge = strjuge & MC.Str.ConvWhereCondition(CodeKikan1, CodeKikan2, Nothing)
            End If

            If strjuge <> "" Then
                strjuge = Replace(strjuge, "''", "'")
                ArryWHERE.Add(strjuge)
            End If

        End If

        '
        'WHERE文作成
        '
        If Not IsNothing(ArryWHERE) Then
            '条件を"AND"で連結
            WKPariment = MC.Str.ConvWhereAddOfAnd(ArryWHERE)
            ArryWHERE.Clear()
        End If
        ' Each query checks this value with Trim.Length before appending it, so an empty result
        ' adds no condition.
        Return WKPariment

    End Function

    ''' <summary>
    ''' Fills tblKasidasi_WK1 with the user's loans that are still flagged as lent and whose due
    ''' date is before today. Each row is marked × with code 1, and rows are sorted by due date,
    ''' then lend date, then number. Returns True when the query and the reading finish, False on
    ''' any exception.
    ''' </summary>
    Public Function CreateKasidasi_WK1(ByVal IN_USER_NO As Double, ByVal IN_CONNECTION As String, ByVal IN_WHERE As String) As Boolean

        Dim Cn As New SqlClient.SqlConnection
        Dim Com As New SqlClient.SqlCommand
        Dim DR As SqlClient.SqlDataReader
        Dim SQL As String
        Dim WRet As Boolean

        ' Rows are cleared on every call, so the table never holds rows left over from a previous
        ' user.
        tblKasidasi_WK1.Rows.Clear()

        If tblKasidasi_WK1.Columns.Count = 0 Then
            tblKasidasi_WK1.Clear()
            tblKasidasi_WK1.Columns.Clear()
            tblKasidasi_WK1.Columns.Add(New DataColumn("貸出年月日", GetType(String)))
            tblKasidasi_WK1.Columns.Add(New DataColumn("登録番号", GetType(Double)))
            tblKasidasi_WK1.Columns.Add(New DataColumn("書名", GetType(String)))
            tblKasidasi_WK1.Columns.Add(New DataColumn("貸出中フラグ", GetType(Boolean)))
            tblKasidasi_WK1.Columns.Add(New DataColumn("返却年月日", GetType(String)))
            tblKasidasi_WK1.Columns.Add(New DataColumn("返却予定日", GetType(Date)))
            tblKasidasi_WK1.Columns.Add(New DataColumn("状況", GetType(String)))
            tblKasidasi_WK1.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))
        End If

        SQL = "SELECT " & vbCrLf
        SQL = SQL & "Ｔ＿貸出.貸出年月日, " & vbCrLf
        SQL = SQL & "Ｔ＿貸出.登録番号, " & vbCrLf
        SQL = SQL & "Ｔ＿図書詳細.書名, " & vbCrLf
        SQL = SQL & "Ｔ＿図書詳細.書名かな, " & vbCrLf
        SQL = SQL & "Ｔ＿貸出.貸出中フラグ, " & vbCrLf
        SQL = SQL & "Ｔ＿貸出.返却年月日, " & vbCrLf
        SQL = SQL & "Ｔ＿貸出.返却予定日, " & vbCrLf
        ' The mark and the numeric code are constants in the SELECT, so every row from this query
        ' carries × and 1.
        SQL = SQL & "'×' AS 状況, " & vbCrLf
        SQL = SQL & "1 AS 状況_LONG " & vbCrLf
        SQL = SQL & "FROM ((Ｔ＿貸出 " & vbCrLf
        SQL = SQL & "LEFT JOIN Ｔ＿利用者 ON Ｔ＿貸出.生徒番号 = Ｔ＿利用者.利用者番号) " & vbCrLf
        ' The inner joins drop loans whose book or book-detail row is missing; the left join to
        ' Ｔ＿利用者 filters nothing.
        SQL = SQL & "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) " & vbCrLf
        SQL = SQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID " & vbCrLf
        SQL = SQL & "WHERE Ｔ＿貸出.生徒番号=@USER_NO " & vbCrLf
        SQL = SQL & "AND Ｔ＿貸出.貸出中フラグ=1 " & vbCrLf
        ' @TODAY is today as a yyyy/MM/dd string; only due dates strictly before it count here,
        ' and a loan due today goes to CreateKasidasi_WK2.
        SQL = SQL & "AND Ｔ＿貸出.返却予定日 < @TODAY " & vbCrLf
        If IN_WHERE.Trim.Length > 0 Then
            ' The fragment is wrapped in parentheses so any OR inside it cannot combine with the
            ' fixed conditions above.
            SQL = SQL & "AND (" & IN_WHERE & ") " & vbCrLf
        End If
        SQL = SQL & "ORDER BY Ｔ＿貸出.返却予定日 ASC ,Ｔ＿貸出.貸出年月日 ASC, Ｔ＿貸出.登録番号 ASC "


        Try
            Cn.ConnectionString = IN_CONNECTION
            Com.Connection = Cn
            Com.CommandText = SQL
            Com.Parameters.AddWithValue("@USER_NO", IN_USER_NO)
            Com.Parameters.AddWithValue("@TODAY", Format(DateAndTime.Now, "yyyy/MM/dd"))
            Cn.Open()
            DR = Com.ExecuteReader
            While DR.Read

                Dim WRet_2 As String
                WRet_2 = ""
                'Flg_BookNameによる表示判定
                If Flg_BookName = 1 Then
                    WRet_2 = "**************************"
                Else
                    WRet_2 = DR("書名").ToString
                End If

                ' The row is created with only column 0 set, and the other seven columns are
                ' filled by index; the indexes follow the column order defined above, so
                ' reordering columns means changing these lines too.
                tblKasidasi_WK1.Rows.Add(New Object() {DR("貸出年月日")})
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(1) = DR("登録番号")
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(2) = WRet_2
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(3) = DR("貸出中フラグ")
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(4) = DR("返却年月日")
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(5) = DR("返却予定日")
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(6) = DR("状況")
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(7) = DR("状況_LONG")
                tblKasidasi_WK1.AcceptChanges()
            End While
            ' WRet becomes True only when the whole loop finishes; the Catch sets False and shows
            ' no message.
            WRet = True
        Catch ex As Exception
            WRet = False
        Finally
            If DR IsNot Nothing Then
                DR.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
        End Try
        Return WRet

    End Function
    ''' <summary>
    ''' Same as CreateKasidasi_WK1, but for loans still lent whose due date is today or later,
    ''' marked △ with code 2 and sorted with the newest lend date first.
    ''' </summary>
    Public Function CreateKasidasi_WK2(ByVal IN_USER_NO As Double, ByVal IN_CONNECTION As String, ByVal IN_WHERE As String) As Boolean

        Dim Cn As New SqlClient.SqlConnection
        Dim Com As New SqlClient.SqlCommand
        Dim DR As SqlClient.SqlDataReader
        Dim SQL As String
        Dim WRet As Boolean

        tblKasidasi_WK2.Rows.Clear()

        If tblKasidasi_WK2.Columns.Count = 0 Then
            tblKasidasi_WK2.Clear()
            tblKasidasi_WK2.Columns.Clear()
            tblKasidasi_WK2.Columns.Add(New DataColumn("貸出年月日", GetType(String)))
            tblKasidasi_WK2.Columns.Add(New DataColumn("登録番号", GetType(Double)))
            tblKasidasi_WK2.Columns.Add(New DataColumn("書名", GetType(String)))
            tblKasidasi_WK2.Columns.Add(New DataColumn("貸出中フラグ", GetType(Boolean)))
            tblKasidasi_WK2.Columns.Add(New DataColumn("返却年月日", GetType(String)))
            tblKasidasi_WK2.Columns.Add(New DataColumn("返却予定日", GetType(Date)))
            tblKasidasi_WK2.Columns.Add(New DataColumn("状況", GetType(String)))
            tblKasidasi_WK2.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))
        End If

        SQL = "SELECT "
        SQL = SQL & "Ｔ＿貸出.貸出年月日, "
        SQL = SQL & "Ｔ＿貸出.登録番号, "
        SQL = SQL & "Ｔ＿図書詳細.書名, " & vbCrLf
        SQL = SQL & "Ｔ＿図書詳細.書名かな, " & vbCrLf
        SQL = SQL & "Ｔ＿貸出.貸出中フラグ, "
        SQL = SQL & "Ｔ＿貸出.返却年月日, "
        SQL = SQL & "Ｔ＿貸出.返却予定日, "
        SQL = SQL & "'△' AS 状況, "
        SQL = SQL & "2 AS 状況_LONG "
        SQL = SQL & "FROM ((Ｔ＿貸出 "
        SQL = SQL & "LEFT JOIN Ｔ＿利用者 ON Ｔ＿貸出.生徒番号 = Ｔ＿利用者.利用者番号) "
        SQL = SQL & "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) "
        SQL = SQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        SQL = SQL & "WHERE Ｔ＿貸出.生徒番号=@USER_NO "
        SQL = SQL & "AND Ｔ＿貸出.貸出中フラグ=1 "
        ' The >= test is the complement of CreateKasidasi_WK1's < test, so each loan still out
        ' appears in exactly one of the two tables.
        SQL = SQL & "AND Ｔ＿貸出.返却予定日 >= @TODAY "
        If IN_WHERE.Trim.Length > 0 Then
            SQL = SQL & "AND (" & IN_WHERE & ") "
        End If
        SQL = SQL & "ORDER BY Ｔ＿貸出.貸出年月日 DESC, Ｔ＿貸出.登録番号 ASC "

        Try
            Cn.ConnectionString = IN_CONNECTION
            Com.Connection = Cn
            Com.CommandText = SQL
            Com.Parameters.AddWithValue("@USER_NO", IN_USER_NO)
            Com.Parameters.AddWithValue("@TODAY", Format(DateAndTime.Now, "yyyy/MM/dd"))
            Cn.Open()
            DR = Com.ExecuteReader
            While DR.Read

                Dim WRet_2 As String
                WRet_2 = ""
                'Flg_BookNameによる表示判定
                If Flg_BookName = 1 Then
                    WRet_2 = "**************************"
                Else
                    WRet_2 = DR("書名").ToString
                End If

                tblKasidasi_WK2.Rows.Add(New Object() {DR("貸出年月日")})
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(1) = DR("登録番号")
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(2) = WRet_2
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(3) = DR("貸出中フラグ")
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(4) = DR("返却年月日")
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(5) = DR("返却予定日")
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(6) = DR("状況")
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(7) = DR("状況_LONG")
                tblKasidasi_WK2.AcceptChanges()
            End While
            WRet = True
        Catch ex As Exception
            WRet = False
        Finally
            If DR IsNot Nothing Then
                DR.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
        End Try
        Return WRet

    End Function
    Public Function CreateKasidasi_WK3(ByVal IN_USER_NO As Double, ByVal IN_CONNECTION As String, ByVal IN_WHERE As String) As Boolean

        Dim Cn As New SqlClient.SqlConnection
        Dim Com As New SqlClient.SqlCommand
        Dim i As Integer = 0
        Dim DR As SqlClient.SqlDataReader
        Dim SQL As String
        Dim WRet As Boolean

        tblKasidasi_WK3.Rows.Clear()

        If tblKasidasi_WK3.Columns.Count = 0 Then
            tblKasidasi_WK3.Clear()
            tblKasidasi_WK3.Columns.Clear()
            tblKasidasi_WK3.Columns.Add(New DataColumn("貸出年月日", GetType(String)))
            tblKasidasi_WK3.Columns.Add(New DataColumn("登録番号", GetType(Double)))
            tblKasidasi_WK3.Columns.Add(New DataColumn("書名", GetType(String)))
            tblKasidasi_WK3.Columns.Add(New DataColumn("貸出中フラグ", GetType(Boolean)))
            tblKasidasi_WK3.Columns.Add(New DataColumn("返却年月日", GetType(String)))
            tblKasidasi_WK3.Columns.Add(New DataColumn("返却予定日", GetType(Date)))
            tblKasidasi_WK3.Columns.Add(New DataColumn("状況", GetType(String)))
            tblKasidasi_WK3.Columns.Add(New DataColumn("状況_LONG", GetType(Long)))
        End If

        SQL = "SELECT "
        SQL = SQL & "Ｔ＿貸出.貸出年月日, "
        SQL = SQL & "Ｔ＿貸出.登録番号, "
        SQL = SQL & "Ｔ＿図書詳細.書名, " & vbCrLf
        SQL = SQL & "Ｔ＿図書詳細.書名かな, " & vbCrLf
        SQL = SQL & "Ｔ＿貸出.貸出中フラグ, "
        SQL = SQL & "Ｔ＿貸出.返却年月日, "
        SQL = SQL & "Ｔ＿貸出.返却予定日, "
        SQL = SQL & "'○' AS 状況, "
        SQL = SQL & "5 AS 状況_LONG "
        SQL = SQL & "FROM ((Ｔ＿貸出 "
        SQL = SQL & "LEFT JOIN Ｔ＿利用者 ON Ｔ＿貸出.生徒番号 = Ｔ＿利用者.利用者番号) "
        SQL = SQL & "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) "
        SQL = SQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        SQL = SQL & "WHERE Ｔ＿貸出.生徒番号=@USER_NO "
        SQL = SQL & "AND Ｔ＿貸出.貸出中フラグ=0 "
        If IN_WHERE.Trim.Length > 0 Then
            SQL = SQL & "AND (" & IN_WHERE & ") "
        End If
        SQL = SQL & "ORDER BY Ｔ＿貸出.貸出年月日 DESC ,Ｔ＿貸出.返却予定日 ASC,  Ｔ＿貸出.登録番号 ASC "
        Try
            Cn.ConnectionString = IN_CONNECTION
            Com.Connection = Cn
            Com.CommandText = SQL
            Com.Parameters.AddWithValue("@USER_NO", IN_USER_NO)
            Cn.Open()
            DR = Com.ExecuteReader
            While DR.Read

                Dim WRet_2 As String
                WRet_2 = ""
                'Flg_BookNameによる表示判定
                If Flg_BookName = 1 Then
                    WRet_2 = "**************************"
                Else
                    WRet_2 = DR("書名").ToString
                End If

                tblKasidasi_WK3.Rows.Add(New Object() {DR("貸出年月日")})
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(1) = DR("登録番号")
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(2) = WRet_2
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(3) = DR("貸出中フラグ")
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(4) = DR("返却年月日")
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(5) = DR("返却予定日")
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(6) = DR("状況")
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(7) = DR("状況_LONG")
                tblKasidasi_WK3.AcceptChanges()
                i = i + 1
            End While
            WRet = True
        Catch ex As Exception
            WRet = False
        Finally
            If DR IsNot Nothing Then
                DR.Close()
            End If
            If Cn IsNot Nothing Then
                Cn.Close()
            End If
        End Try
        Return WRet

    End Function

    ''' <summary>
    ''' Clears the entry, the labels, every work table and the image, restores the default date
    ''' range and puts focus back in the number box, so the next user starts from an empty screen.
    ''' </summary>
    Private Sub btu_Printing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btu_Printing.Click
        Me.txt_SeitoNo.Text = ""
        Me.lb_Nen.Text = ""
        Me.lb_Kumi.Text = ""
        Me.lbl_Furigana.Text = ""
        Seito_No = 0

        tblKojinRireki.Rows.Clear()
        tblKasidasi_WK1.Rows.Clear()
        tblKasidasi_WK2.Rows.Clear()
        tblKasidasi_WK3.Rows.Clear()
        tblKasidasi_WK4.Rows.Clear()
        DataTable_WK.Rows.Clear()

        Me.LBL.Visible = False

        PB_BarcodeLogo1.Image = Nothing

        '日付の設定
        Select Case DateAndTime.Month(Now)
            Case 1, 2, 3
                txt_Date1.Text = CStr(DateAndTime.Year(DateAndTime.Now) - 1) & "/04/01"
            Case Else
                txt_Date1.Text = CStr(DateAndTime.Year(DateAndTime.Now)) & "/04/01"
        End Select

        txt_Date2.Text = Format(DateAndTime.Now, "yyyy/MM/dd")

        txt_SeitoNo.Focus()

    End Sub

    ''' <summary>
    ''' Returns True when every character takes one byte in Shift_JIS, and False at the first
    ''' two-byte character; for an empty string no Return runs, so the Boolean default False is
    ''' returned and callers narrow an empty string, which stays empty.
    ''' </summary>
    Private Function IsHalf(ByVal Value As String) As Boolean
        Dim WK_SJ_ENC_2 As Encoding = Encoding.GetEncoding("Shift_Jis")
        Dim IC As Long

        If Len(Value) = 0 Then

        Else
            For IC = 1 To Len(Value)
                ' Each character is measured on its own through Mid, so "12３" fails at the third
                ' character.
                If WK_SJ_ENC_2.GetByteCount(Mid(Value, IC, 1)) = 2 Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' While KeyPreview is on, Enter moves focus to the next tab stop and is marked handled, so the
    ''' focused control does not receive it as well.
    ''' </summary>
    Private Sub frm_25_Kojinn_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = Chr(Keys.Return) Then
            Me.SelectNextControl(Me.ActiveControl, True, True, False, True)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Reruns the history when both date boxes hold valid dates; otherwise it reports the first
    ''' invalid box and moves focus back to it.
    ''' </summary>
    Private Sub txt_Date2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Date2.Validated
        If IsDate(txt_Date1.Text) = True And IsDate(txt_Date2.Text) = True Then

            ' Jisseki uses the Seito_No already confirmed, so changing the dates reloads the same
            ' user's history without retyping the number.
            Call Jisseki()
            ' With no confirmed user the list stays empty, and the label and image are left
            ' unchanged.
            If Seito_No = 0 Then
            Else
                LBL.Visible = True
                If Seito_No = 0 Then
                Else
                    Select Case Mode
                        Case 0
                            LBL.Text = "あなたがかりた本は、" & Format(tblKojinRireki.Rows.Count, "#,##0") & "さつです。"
                        Case Else
                            LBL.Text = "あなたが借りた本は、" & Format(tblKojinRireki.Rows.Count, "#,##0") & "冊です。"
                    End Select
                    PB_BarcodeLogo1.Image = Image.FromFile((System.Windows.Forms.Application.StartupPath & "\images\" & "ムツツノブルーマイマイ.bmp").Replace("\", "/"))
                End If


            End If
        Else
            If IsDate(txt_Date1.Text) = False Then
                If Mode = 0 Then
                    System.Windows.Forms.MessageBox.Show("きかんのせっていが、まちがっています。", "エラー", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                Else
                    System.Windows.Forms.MessageBox.Show("期間の設定が、間違っています。", "エラー", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                End If
                ' Exit Sub means only the first invalid box is reported, even when both are wrong.
                txt_Date1.Focus()
                Exit Sub
            End If

            If IsDate(txt_Date2.Text) = False Then
                If Mode = 0 Then
                    System.Windows.Forms.MessageBox.Show("きかんのせっていが、まちがっています。", "エラー", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                Else
                    System.Windows.Forms.MessageBox.Show("期間の設定が、間違っています。", "エラー", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                End If
                txt_Date2.Focus()
            Else

            End If
        End If


    End Sub

    Private Sub txt_SeitoNo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_SeitoNo.LostFocus
        ' KeyPreview is on only while txt_SeitoNo does not have focus: elsewhere, Enter moves
        ' between controls through the form handlers, but inside txt_SeitoNo it reaches
        ' txt_SeitoNo_KeyPress.
        Me.KeyPreview = True
    End Sub

    Private Sub txt_SeitoNo_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_SeitoNo.GotFocus
        Me.KeyPreview = False                                  'Form のキープレビューを False にする
    End Sub

    Private Sub txt_SeitoNo_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_SeitoNo.Validating
        Dim WK_SJ_ENC As Encoding = Encoding.GetEncoding("Shift_Jis")

    End Sub

    ''' <summary>
    ''' Runs when focus leaves txt_SeitoNo after validation and repeats the Enter path's narrowing,
    ''' mapping, length limit, date repair and lookup, without the CD_FLG and CD_FLG2 cuts.
    ''' </summary>
    Private Sub txt_SeitoNo_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_SeitoNo.Validated
        ' Narrowing before the mapping hands SerchGuestNo half-width text; the second narrowing
        ' further down covers any value that SerchGuestNo returns.
        If IsHalf(txt_SeitoNo.Text) = False Then
            txt_SeitoNo.Text = StrConv(txt_SeitoNo.Text, VbStrConv.Narrow) '半角
        End If

        '取得追加
        Dim strGuestNo As String
        Dim WK_SJ_ENC As Encoding
        strGuestNo = ""
        If m_bOthersGuestNo1 Then
            strGuestNo = m_ClsSerchCute.SerchGuestNo(txt_SeitoNo.Text)
            If strGuestNo <> "" Then
                txt_SeitoNo.Text = strGuestNo
            End If
            WK_SJ_ENC = Encoding.GetEncoding("Shift_Jis")
            ' The same 20-byte limit as in the Enter path: more than 19 Shift_JIS bytes are cut
            ' back to the characters in the first 20 bytes.
            If WK_SJ_ENC.GetByteCount(txt_SeitoNo.Text) > 19 Then

                txt_SeitoNo.Text = New String(WK_SJ_ENC.GetChars(WK_SJ_ENC.GetBytes(txt_SeitoNo.Text), 0, 20))
                txt_SeitoNo.SelectionStart = Len(txt_SeitoNo.Text)
            End If
        Else
            WK_SJ_ENC = Encoding.GetEncoding("Shift_Jis")
        End If
        Me.KeyPreview = False

        If IsHalf(txt_SeitoNo.Text) = False Then
            txt_SeitoNo.Text = StrConv(txt_SeitoNo.Text, VbStrConv.Narrow) '半角
        End If

        '日付の設定
        If IsDate(txt_Date1.Text) = False Then
            Select Case DateAndTime.Month(Now)
                Case 1, 2, 3
                    txt_Date1.Text = CStr(DateAndTime.Year(DateAndTime.Now) - 1) & "/04/01"
                Case Else
                    txt_Date1.Text = CStr(DateAndTime.Year(DateAndTime.Now)) & "/04/01"
            End Select
        End If

        If IsDate(txt_Date2.Text) = False Then
            txt_Date2.Text = Format(DateAndTime.Now, "yyyy/MM/dd")
        End If

        If Len(txt_SeitoNo.Text) > 0 Then
            ' Reset before the numeric check, so an invalid entry leaves no user confirmed.
            Seito_No = 0

            If Not IsNumeric(txt_SeitoNo.Text) Then
                If Mode = 0 Then
                    System.Windows.Forms.MessageBox.Show("にゅうりょくされたばんごうが、まちがっています。", "エラー", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                Else
                    System.Windows.Forms.MessageBox.Show("入力した番号が、間違っています。", "エラー", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                End If
                Me.txt_SeitoNo.Focus()
                ' The entry and all user labels are emptied, so nothing from the previous user
                ' remains next to the error.
                Me.txt_SeitoNo.Text = ""
                Me.lb_Nen.Text = ""
                Me.lb_Kumi.Text = ""
                Me.lbl_Furigana.Text = ""
                Me.LBL.Text = ""

                Exit Sub
            End If

            ' Seito_NoK clears the box in both outcomes, so leaving the box again right afterwards
            ' does not repeat the lookup.
            Seito_NoK(txt_SeitoNo.Text)

            Call Jisseki()
            LBL.Visible = True
            ' A failed lookup has already shown its message, so only a confirmed user gets the
            ' count and the image.
            If Seito_No = 0 Then
            Else


                Select Case Mode
                    Case 0
                        LBL.Text = "あなたがかりた本は、" & Format(tblKojinRireki.Rows.Count, "#,##0") & "さつです。"
                    Case Else
                        LBL.Text = "あなたが借りた本は、" & Format(tblKojinRireki.Rows.Count, "#,##0") & "冊です。"
                End Select

                PB_BarcodeLogo1.Image = Image.FromFile((System.Windows.Forms.Application.StartupPath & "\images\" & "ムツツノブルーマイマイ.bmp").Replace("\", "/"))
            End If
        End If
    End Sub


    ''' <summary>
    ''' CD有無 of Ｔ＿基本情報 (read in MC.Ctr).
    ''' </summary>
    Public Function GetCD_FLG() As Boolean
        Return MC.Ctr.GetCD_FLG()
    End Function

    ''' <summary>
    ''' Reads Mode, UseMstDir and Flg_BookName from the settings file when it exists; an element
    ''' that is missing leaves its field unchanged.
    ''' </summary>
    Private Sub ReadXml()

        Dim Comp As Boolean = False
        Dim counter As Integer

        ' Called from the constructor before InitializeComponent, so a non-numeric Mode or
        ' Flg_BookName makes CType throw while the form is being created.
        If System.IO.File.Exists(TenkenFILENAME) Then
            counter = 1
            Dim xmlreader As New System.Xml.XmlTextReader(TenkenFILENAME)
            xmlreader.XmlResolver = Nothing

            While xmlreader.Read ' xmlにデータが無くなるまで継続処理
                If xmlreader.LocalName = "Mode" Then
                    Mode = CType(xmlreader.ReadString, Integer)
                End If
                If xmlreader.LocalName = "UseMstDir" Then
                    Strubg = xmlreader.ReadString
                End If
                If xmlreader.LocalName = "Flg_BookName" Then
                    Flg_BookName = CType(xmlreader.ReadString, Integer)
                End If

            End While
            'xmlにデータが無くなれば読込完了
            xmlreader.Close()

        End If

    End Sub
End Class

' Shows the loan history of one book, picked by its registration number, over a loan-date period.
' Pressing Enter in the number box trims the typed number and calls Book_Name. Book_Name calls
' GetBookInfo, which sets Book_No and shows the title and call number. Jisseki then runs
' CreateRireki, which fills three work tables (overdue, on loan, returned) and merges them through
' DataTable_WK into tblRireki, the table bound to DG_Rireki. Mode and Flg_SeitoName come from the
' XML config at Load and decide labels, grid columns and how names appear. Load must run before
' any lookup, because it sets Connection and builds the table schemas that every query writes into
' by index.
Imports System.Drawing.Printing
Imports Insiders.Windows.Forms
Imports vbReport
Imports MaskedBox
Imports VB = Microsoft.VisualBasic

Public Class frm_22_Rireki
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The table bound to DG_Rireki. Jisseki refills it by copying rows from DataTable_WK, so the
    ''' grid updates without being rebound.
    ''' </summary>
    Friend WithEvents tblRireki As System.Data.DataTable = New System.Data.DataTable
    ''' <summary>
    ''' The work tables share one nine-column layout. Each CreateKasidasi_WK method clears its own
    ''' table and refills it, and CreateRireki copies their rows positionally into DataTable_WK.
    ''' </summary>
    Friend WithEvents tblKasidasi_WK1 As System.Data.DataTable = New System.Data.DataTable
    Friend WithEvents tblKasidasi_WK2 As System.Data.DataTable = New System.Data.DataTable
    Friend WithEvents tblKasidasi_WK3 As System.Data.DataTable = New System.Data.DataTable
    Friend WithEvents tblKasidasi_WK4 As System.Data.DataTable = New System.Data.DataTable
    ''' <summary>
    ''' The merge target for the work tables. Jisseki clears it before each search, because
    ''' CreateRireki only appends to it.
    ''' </summary>
    Friend WithEvents DataTable_WK As System.Data.DataTable = New System.Data.DataTable
    ''' <summary>
    ''' The config file read in Load for Mode, UseMstDir and Flg_SeitoName. It is the same path as
    ''' School, which ReadXml reads in the constructor.
    ''' </summary>
    Private TenkenFILENAME As String = Application.StartupPath & "\SpJrConfig.xml"
    ''' <summary>
    ''' Set in Load from MC.Str.GetServerConnection. GetBookInfo and Jisseki both read it, so no
    ''' lookup can work before Load has run.
    ''' </summary>
    Dim Connection As String
    Dim VerticalScrollBarWidth As Integer                       'デフォルトのスクロールバーの幅
    ''' <summary>
    ''' The query methods declare local connection, command and reader variables with these same
    ''' names, and those locals shadow these fields inside them.
    ''' </summary>
    Private oConn As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection 'SQLのコネクション
    Private oCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand    'SQLコマンド
    Private oDataReader As System.Data.SqlClient.SqlDataReader                                      'SQLデータリーダー
    ''' <summary>
    ''' The registration number of the book whose history is shown; 0 means no book. GetBookInfo
    ''' sets it, while Button6 and failed lookups reset it, and Jisseki returns at once when it is
    ''' 0.
    ''' </summary>
    Dim Book_No As Double                                       '本の番号
    ''' <summary>
    ''' Stays -1 unless Load finds a "Mode" element. 0 selects the hiragana labels, the child grid
    ''' and furigana names; any other value, including -1 when the config file is missing, selects
    ''' the kanji layout.
    ''' </summary>
    Private Mode As Integer = -1                                'クラスか人か
    Dim Strubg As String                                        'PDF編集、バーコード作成用のディレクトリパス
    ''' <summary>
    ''' When this is 1, every name written into the work tables is replaced by a row of asterisks.
    ''' Other values, including 0 when the setting is absent, leave names visible.
    ''' </summary>
    Dim Flg_SeitoName As Integer

    Dim m_clsResql As clsReSql = Nothing

    Private m_oleConn As System.Data.SqlClient.SqlConnection = Nothing
    Private m_Connection As String

    Public Cls As Integer
    Dim TC As Integer
    Dim m_School_Mode As Integer
    Dim m_Strubg As String

    Dim School As String = Application.StartupPath & "\SpJrConfig.xml"

    ''' <summary>
    ''' Created and connected in the constructor. It supplies the count that sets m_bOthersBookNo1,
    ''' and Book_Name uses its SerchBookNo to pull a book number out of a longer scanned string.
    ''' </summary>
    Dim m_ClsSerchCute As ClsSerchCute = Nothing
    ''' <summary>
    ''' True when GetRecCount_OthersBooksNo returns more than zero. It raises the number box limit
    ''' to 20 characters and makes Book_Name pass the entry through SerchBookNo first.
    ''' </summary>
    Dim m_bOthersBookNo1 As Boolean = False '余剰バーコード検索が1件になるか(True:1件になる)
    Dim m_bOthersGuestNo1 As Boolean = False '余剰バーコード検索が1件になるか(True:1件になる)

    ''' <summary>
    ''' Read in Load. When True, the entered number is cut to its first 10 characters before lookup:
    ''' for example, "123456789012" becomes "1234567890".
    ''' </summary>
    Dim CD_FLG As Boolean
    ''' <summary>
    ''' Read in Load. When True, the last character of a non-empty entry is dropped. The cut comes
    ''' after the CD_FLG cut, so a 12-character entry with both flags set ends at 9 characters.
    ''' </summary>
    Dim CD_FLG2 As Boolean
    Dim Cute_Len As Integer

    ''' <summary>
    ''' The steps run in a fixed order. The helper objects and the config path come first, then the
    ''' count queries, then InitializeComponent, and only after that is the number box's MaxLength
    ''' touched, because the box does not exist before InitializeComponent.
    ''' </summary>
    Public Sub New(ByVal gBaseInfo As BaseInfo)
        MyBase.New()

        clsInitialization()

        m_ClsSerchCute = New ClsSerchCute()
        ReadXml()
        ' The connection string is taken directly from MC.Str here. The Connection field is only
        ' filled later, in Load.
        m_ClsSerchCute.Conn(MC.Str.GetServerConnection())

        '余剰バーコード検索文字数を取得(1件になるレベル)
        If 0 < m_ClsSerchCute.GetRecCount_OthersBooksNo() Then m_bOthersBookNo1 = True
        '余剰バーコード検索文字数を取得(1件になるレベル)
        If 0 < m_ClsSerchCute.GetRecCount_OthersGestsNo() Then m_bOthersGuestNo1 = True

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        ' A 20-character limit matches the 20-byte Shift_JIS truncation in Book_Name when the
        ' extra-barcode search is active. Otherwise the designer's MaxLength stays as it is.
        If m_bOthersBookNo1 Then
            txt_TourokuNo.MaxLength = 20
        End If
    End Sub

#Region "インスタンスを生成"
    ''' <summary>
    ''' Creates the helper objects before anything else in the constructor.
    ''' </summary>
    Private Sub clsInitialization()
        m_clsResql = New clsReSql()
        m_oleConn = New System.Data.SqlClient.SqlConnection
    End Sub
#End Region

    ''' -----------------------------------------------------------
    ''' <summary>
    '''     Form32_Loadイベント(図書別貸出履歴ダイアログーロード時)
    ''' </summary>
    ''' <param name="sender">イベントソース</param>
    ''' <param name="e">イベントハンドラ</param>
    ''' <remarks>
    '''     ロード時の処理を行います。
    ''' </remarks>
    ''' -----------------------------------------------------------
    Private Sub frm_32_Rireki_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Reads the config, sets the connection, sets the default period, builds the table
        ' schemas, styles the grid for the Mode and reads the two trimming flags. The grid style
        ' depends on Mode, so the config must be read before the Select Case further down.
        Dim intI                    As Integer
        Dim m_Nstyle      As Integer

        txt_TourokuNo.Focus()

        '参照データベース用に子供か先生かのデータを取得。
        If System.IO.File.Exists(TenkenFILENAME) Then
            intI = 1
            Dim xmlr As New System.Xml.XmlTextReader(TenkenFILENAME)
            ' With no resolver, the reader does not fetch external resources named in the config
            ' file.
            xmlr.XmlResolver = Nothing
            '要素を逐次読み込んでいく
            While xmlr.Read()
                ' Each matching element overwrites the earlier value, so the last occurrence in
                ' the file wins. A non-numeric Mode or Flg_SeitoName value makes CInt throw, and
                ' nothing in Load catches it.
                If xmlr.LocalName = "Mode" Then
                    Mode = CInt(xmlr.ReadString)
                End If
                If xmlr.LocalName = "UseMstDir" Then
                    Strubg = xmlr.ReadString()
                End If
                If xmlr.LocalName = "Flg_SeitoName" Then
                    Flg_SeitoName = CInt(xmlr.ReadString)
                End If
            End While
            xmlr.Close()
        End If
        '日付の初期値年度を設定
        Connection = MC.Str.GetServerConnection()

        VerticalScrollBarWidth = SystemInformation.VerticalScrollBarWidth
        ' The period starts on April 1 of the current school year. In February of year Y the start
        ' is (Y-1)/04/01; in May of year Y it is Y/04/01.
        Select Case Month(Now())
            Case 1 To 3
                txt_Date1.Text = Year(Now()) - 1 & "/04/01"
            Case Else
                txt_Date1.Text = Year(Now()) & "/04/01"
        End Select
        ' The end of the default period is today in yyyy/MM/dd form, the same form the query
        ' methods use when they compare dates.
        txt_Date2.Text = Format(Now(), "yyyy/MM/dd")
        'テーブル作成
        TableStyele()
        ' The grid style must be built after TableStyele, because its column MappingNames refer to
        ' tblRireki's columns.
        Select Case Mode
            Case 0  '子供
                CreateStyle()
                GroupBox2.Text = "本のばんごうをにゅうりょくしてください。"
                Label10.Text = "ばんごう"
                Label13.Text = "きかん"
                Button7.Text = "もどる"
            Case Else
                CreateStyle_2()
                GroupBox2.Text = "調べる本の番号を入力して下さい。"
                Label10.Text = "登録番号"
                Label13.Text = "期間"
                Button7.Text = "戻る"
        End Select
        '******************************************************************
        'CD作成するか？
        '******************************************************************
        CD_FLG = MC.Ctr.GetCD_FLG()

        ' Both flags are read once at Load and apply to every later entry until the form closes.
        CD_FLG2 = MC.Ctr.GetCute_CD_FLG()

     End Sub

    ''' -----------------------------------------------------------
    ''' <summary>
    '''     Button7_Clickイベント(図書別貸出履歴ダイアログ〔もどる〕)
    ''' </summary>
    ''' <param name="sender">イベントソース</param>
    ''' <param name="e">イベントハンドラ</param>
    ''' <remarks>
    '''     クリック時の処理を行います。
    ''' </remarks>
    ''' -----------------------------------------------------------
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        ' Closing the form does not clear any of the tables. They are discarded along with the
        ' form.
        Close()
    End Sub

    ''' -----------------------------------------------------------
    ''' <summary>
    '''     Form32_KeyDownイベント(図書別貸出履歴ダイアログーキーダウン時)
    ''' </summary>
    ''' <param name="sender">イベントソース</param>
    ''' <param name="e">イベントハンドラ</param>
    ''' <remarks>
    '''     キーを押した時の処理を行います。
    ''' </remarks>
    ''' -----------------------------------------------------------
    Private Sub Form32_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Runs only while KeyPreview is True. The number box turns KeyPreview off when it gets
        ' focus, so Enter typed there goes to the box's own KeyPress handler and starts the search
        ' instead of moving focus.
        If e.KeyCode = Keys.Enter Then
            SendKeys.Send("{TAB}")
        End If
    End Sub
    ''' -----------------------------------------------------------
    ''' <summary>
    '''     TableStyeleメソッド
    ''' </summary>
    ''' <remarks>
    '''     各テーブルの列を作成する
    ''' 
    ''' </remarks>
    ''' -----------------------------------------------------------
    Private Sub TableStyele()

        '*** かしだしテーブル
        tblRireki.Clear()
        ' Rows are cleared before columns so the schema can be rebuilt from scratch. Load calls
        ' this once; CreateRireki and the query methods rebuild a schema only when a table has no
        ' columns.
        tblRireki.Columns.Clear()

        ' The column order is a contract with the rest of the form. Index 0 is the loan date, 1
        ' the 学科 value, 2 sex, 3 name, 4 user number, 5 return date, 6 due date, 7 status mark, 8
        ' status code. The query methods write by these indexes and CreateRireki copies by
        ' position.
        tblRireki.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
        tblRireki.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
        tblRireki.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
        tblRireki.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
        tblRireki.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
        tblRireki.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
        tblRireki.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
        tblRireki.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
        ' Holds the numeric status the queries return: 1 for overdue, 2 for on loan and not yet
        ' due, 5 for returned.
        tblRireki.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))

        '*** かしだしテーブル
        tblKasidasi_WK1.Clear()
        ' Same layout as tblRireki, so rows can move between the tables as plain ItemArray copies.
        tblKasidasi_WK1.Columns.Clear()

        tblKasidasi_WK1.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
        tblKasidasi_WK1.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
        tblKasidasi_WK1.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
        tblKasidasi_WK1.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
        tblKasidasi_WK1.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
        tblKasidasi_WK1.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
        tblKasidasi_WK1.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
        tblKasidasi_WK1.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
        tblKasidasi_WK1.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))


        '*** かしだしテーブル
        tblKasidasi_WK2.Clear()
        tblKasidasi_WK2.Columns.Clear()

        tblKasidasi_WK2.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
        tblKasidasi_WK2.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
        tblKasidasi_WK2.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
        tblKasidasi_WK2.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
        tblKasidasi_WK2.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
        tblKasidasi_WK2.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
        tblKasidasi_WK2.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
        tblKasidasi_WK2.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
        tblKasidasi_WK2.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))

        '*** かしだしテーブル
        tblKasidasi_WK3.Clear()
        tblKasidasi_WK3.Columns.Clear()

        tblKasidasi_WK3.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
        tblKasidasi_WK3.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
        tblKasidasi_WK3.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
        tblKasidasi_WK3.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
        tblKasidasi_WK3.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
        tblKasidasi_WK3.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
        tblKasidasi_WK3.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
        tblKasidasi_WK3.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
        tblKasidasi_WK3.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))

        '*** かしだしテーブル
        tblKasidasi_WK4.Clear()
        tblKasidasi_WK4.Columns.Clear()

        tblKasidasi_WK4.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
        tblKasidasi_WK4.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
        tblKasidasi_WK4.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
        tblKasidasi_WK4.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
        tblKasidasi_WK4.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
        tblKasidasi_WK4.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
        tblKasidasi_WK4.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
        tblKasidasi_WK4.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
        tblKasidasi_WK4.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))


        '*** かしだしテーブル
        DataTable_WK.Clear()
        DataTable_WK.Columns.Clear()

        DataTable_WK.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
        DataTable_WK.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
        DataTable_WK.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
        DataTable_WK.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
        DataTable_WK.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
        DataTable_WK.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
        DataTable_WK.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
        DataTable_WK.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
        DataTable_WK.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))
    End Sub

    ''' -----------------------------------------------------------
    ''' <summary>
    '''     CreateStyleメソッド
    ''' </summary>
    ''' <remarks>
    '''     DataGridのスタイルを設定する(子供用)
    ''' 
    ''' </remarks>
    ''' -----------------------------------------------------------
    Private Sub CreateStyle()

        ' Builds the child-facing grid. Columns appear in the order they are added: loan date,
        ' return date, status mark, due date, user number, name.
        Dim cmb As System.Windows.Forms.CurrencyManager
        Dim dv As System.Data.DataView

        'TableStyle オブジェクトを作成します。
        Dim myTableStyle As New System.Windows.Forms.DataGridTableStyle
        '行の高さを設定
        myTableStyle.PreferredRowHeight = 24
        '行インジケータ表示
        myTableStyle.RowHeadersVisible = True

        ' MappingName must equal a tblRireki column name exactly. A style whose name matches no
        ' column shows nothing.
        Dim TextCol1 As New DataGridTextAlignColumn
        With TextCol1
            .HeaderText = "かりたひ"
            .MappingName = "貸出年月日"
            .Width = 120
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        ' The order of the Add calls sets the display order of the columns, not the order of the
        ' table's columns.
        myTableStyle.GridColumnStyles.Add(TextCol1)

        Dim TextCol6 As New DataGridTextAlignColumn
        With TextCol6
            .HeaderText = "かえしたひ"
            .MappingName = "返却年月日"
            .Width = 120
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol6)

        Dim TextCol4 As New DataGridTextAlignColumn
        With TextCol4
            .HeaderText = ""
            ' The status column has an empty header and shows the mark each query returns ('×',
            ' '△' or '○').
            .MappingName = "状況"
            .Width = 50
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Center
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol4)

        Dim TextCol5 As New DataGridTextAlignColumn
        With TextCol5
            .HeaderText = "かえすひ"
            .MappingName = "返却予定日"
            .Width = 120
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol5)

        Dim TextCol8 As New DataGridTextAlignColumn
        With TextCol8
            .HeaderText = "ばんごう"
            .MappingName = "利用者番号"
            .Width = 120
            ' The user number is a Double padded to ten digits on display, so 123 shows as
            ' 0000000123. Class loans, whose user number is 0, show as 0000000000.
            .Format = "0000000000"
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol8)

        Dim TextCol2 As New DataGridTextAlignColumn
        With TextCol2
            .HeaderText = "ねん"
            .MappingName = "学年"
            .Width = 60
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With

        Dim TextCol3 As New DataGridTextAlignColumn
        With TextCol3
            .HeaderText = "くみ"
            .MappingName = "クラス"
            .Width = 50
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With

        Dim TextCol7 As New DataGridTextAlignColumn
        With TextCol7
            .HeaderText = "なまえ"
            .MappingName = "利用者氏名"
            ' The name column is the widest, because it holds either a full name, a hiragana
            ' reading, the class-loan label or the asterisk mask.
            .Width = 320
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Left
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol7)

        ' Alternate rows are shaded so long histories stay readable.
        myTableStyle.AlternatingBackColor = System.Drawing.Color.AliceBlue
        myTableStyle.GridLineColor = Color.SlateGray

        ' The style below is given no MappingName, and tblRireki has no TableName. The DataGrid
        ' pairs a style with a list by that name, so naming one and not the other would leave the
        ' grid unstyled.
        DG_Rireki.DataSource = tblRireki

        'TableStyle をフォームの DataGrid に設定します。
        DG_Rireki.TableStyles.Add(myTableStyle)
        '行ヘッダー非表示
        DG_Rireki.CaptionVisible = False
        DG_Rireki.ParentRowsVisible = False
        DG_Rireki.GridLineColor = Color.SlateGray
        'インジケータを表示します（デフォルトでは True に設定されています）。
        DG_Rireki.TableStyles(0).RowHeaderWidth = 25
        'ソートを禁止。
        DG_Rireki.TableStyles(0).AllowSorting = False

        '各行の高さ 
        DG_Rireki.PreferredRowHeight = 15
        'データソースをセット 
        DG_Rireki.DataSource = tblRireki
        'ReadOnly にする
        DG_Rireki.ReadOnly = True

        '行を追加できないようにする 
        cmb = BindingContext.Item(DG_Rireki.DataSource)
        dv = CType(cmb.List, DataView)
        dv.AllowNew = False
    End Sub
    ''' -----------------------------------------------------------
    ''' <summary>
    '''     CreateStyleメソッド
    ''' </summary>
    ''' <remarks>
    '''     DataGridのスタイルを設定する(先生用)
    ''' 
    ''' </remarks>
    ''' -----------------------------------------------------------
    Private Sub CreateStyle_2()
        ' Builds the kanji-labelled grid for modes other than 0. It has the same six columns in
        ' the same order as the child layout, with different headers and header colours.
        Dim cmb As System.Windows.Forms.CurrencyManager
        Dim dv As System.Data.DataView
        'TableStyle オブジェクトを作成します。
        Dim myTableStyle As New System.Windows.Forms.DataGridTableStyle
        '行の高さを設定
        myTableStyle.PreferredRowHeight = 24
        '行インジケータ表示
        myTableStyle.RowHeadersVisible = True

        Dim TextCol1 As New DataGridTextAlignColumn
        With TextCol1
            .HeaderText = "貸出日"
            .MappingName = "貸出年月日"
            .Width = 120
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol1)

        Dim TextCol6 As New DataGridTextAlignColumn
        With TextCol6
            .HeaderText = "返却日"
            .MappingName = "返却年月日"
            .Width = 120
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol6)

        Dim TextCol4 As New DataGridTextAlignColumn
        With TextCol4
            .HeaderText = ""
            .MappingName = "状況"
            .Width = 50
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Center
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol4)

        Dim TextCol5 As New DataGridTextAlignColumn
        With TextCol5
            .HeaderText = "返却予定日"
            .MappingName = "返却予定日"
            .Width = 120
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol5)

        Dim TextCol7 As New DataGridTextAlignColumn
        With TextCol7
            .HeaderText = "利用者番号"
            .MappingName = "利用者番号"
            .Width = 120
            ' Ten-digit padding here matches the child layout, so 45 shows as 0000000045.
            .Format = "0000000000"
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol7)

        Dim TextCol8 As New DataGridTextAlignColumn
        With TextCol8
            .HeaderText = "利用者氏名"
            .MappingName = "利用者氏名"
            .Width = 320
            .NullText = ""
            .Alignment = System.Windows.Forms.HorizontalAlignment.Center
            .TextAlign = System.Windows.Forms.HorizontalAlignment.Left
            .TextBox.BackColor = DG_Rireki.SelectionBackColor
            .TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
            .TextBox.Font = DG_Rireki.Font
        End With
        myTableStyle.GridColumnStyles.Add(TextCol8)

        myTableStyle.AlternatingBackColor = System.Drawing.Color.AliceBlue
        myTableStyle.GridLineColor = Color.SlateGray
        ' The source is assigned before the style is added and again afterwards. The later
        ' ReadOnly and BindingContext steps work on the final binding.
        DG_Rireki.DataSource = tblRireki


        'TableStyle をフォームの DataGrid に設定します。
        DG_Rireki.TableStyles.Add(myTableStyle)
        '行ヘッダー非表示
        DG_Rireki.CaptionVisible = False
        DG_Rireki.ParentRowsVisible = False
        'インジケータを表示します（デフォルトでは True に設定されています）。
        DG_Rireki.TableStyles(0).RowHeaderWidth = 25
        'ソートを禁止。
        DG_Rireki.TableStyles(0).AllowSorting = False

        '各行の高さ 
        DG_Rireki.PreferredRowHeight = 15
        DG_Rireki.HeaderBackColor = Color.Blue
        DG_Rireki.HeaderForeColor = Color.Blue

        'データソースをセット 
        DG_Rireki.DataSource = tblRireki
        'ReadOnly にする
        DG_Rireki.ReadOnly = True
        '行を追加できないようにする 
        cmb = BindingContext.Item(DG_Rireki.DataSource)
        dv = CType(cmb.List, DataView)
        dv.AllowNew = False
    End Sub
    ''' -----------------------------------------------------------
    ''' <summary>
    '''     貸出履歴を検索する
    ''' </summary>
    ''' <remarks>
    '''     貸し出し指定日付間を検索する
    ''' </remarks>
    ''' -----------------------------------------------------------
    Private Function CreateRireki(ByVal IN_Connection As String) As Boolean

        ' Rebuilds a table's schema only if it has no columns, so calling this before Load's
        ' TableStyele still works. It then fills the work tables for Book_No and appends their
        ' rows to DataTable_WK. It does not clear DataTable_WK itself; Jisseki does that first.
        Dim intKensu As Int64
        Dim StrSQLWhere As String = ""

        If tblRireki.Columns.Count = 0 Then

            '*** かしだしテーブル
            tblRireki.Clear()
            tblRireki.Columns.Clear()

            tblRireki.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
            tblRireki.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
            tblRireki.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
            tblRireki.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
            tblRireki.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
            tblRireki.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
            tblRireki.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
            tblRireki.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
            tblRireki.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))
        End If

        If tblKasidasi_WK1.Columns.Count = 0 Then

            '*** かしだしテーブル
            tblKasidasi_WK1.Clear()
            tblKasidasi_WK1.Columns.Clear()

            tblKasidasi_WK1.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))
        End If

        If tblKasidasi_WK2.Columns.Count = 0 Then

            '*** かしだしテーブル
            tblKasidasi_WK2.Clear()
            tblKasidasi_WK2.Columns.Clear()

            tblKasidasi_WK2.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))
        End If

        If tblKasidasi_WK3.Columns.Count = 0 Then

            '*** かしだしテーブル
            tblKasidasi_WK3.Clear()
            tblKasidasi_WK3.Columns.Clear()

            tblKasidasi_WK3.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))
        End If

        If tblKasidasi_WK4.Columns.Count = 0 Then

            '*** かしだしテーブル
            tblKasidasi_WK4.Clear()
            tblKasidasi_WK4.Columns.Clear()

            tblKasidasi_WK4.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK4.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
            tblKasidasi_WK4.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
            tblKasidasi_WK4.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
            tblKasidasi_WK4.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
            tblKasidasi_WK4.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK4.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
            tblKasidasi_WK4.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
            tblKasidasi_WK4.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))
        End If

        If DataTable_WK.Columns.Count = 0 Then

            '*** かしだしテーブル
            DataTable_WK.Clear()
            DataTable_WK.Columns.Clear()

            DataTable_WK.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
            DataTable_WK.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
            DataTable_WK.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
            DataTable_WK.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
            DataTable_WK.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
            DataTable_WK.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
            DataTable_WK.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
            DataTable_WK.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
            DataTable_WK.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))
        End If

        ' The period condition is built once and shared, so all three status queries filter on the
        ' same loan-date range.
        StrSQLWhere = GetWhereKojin()

        ' Each call returns False if its query throws. The result is not checked, so a failed
        ' query simply adds fewer rows, or none, to the merged history.
        CreateKasidasi_WK1(Book_No, IN_Connection, StrSQLWhere)
        CreateKasidasi_WK2(Book_No, IN_Connection, StrSQLWhere)
        CreateKasidasi_WK3(Book_No, IN_Connection, StrSQLWhere)

        ' The loop order sets the grid order: overdue loans first (earliest due date first), then
        ' current loans (newest loan first), then returned loans (newest loan first). With 2
        ' overdue, 1 current and 4 returned loans, the grid shows 7 rows in that order.
        For intKensu = 0 To tblKasidasi_WK1.Rows.Count - 1
            ' ItemArray copies values by position, which relies on every work table keeping the
            ' same column order as DataTable_WK.
            DataTable_WK.Rows.Add(tblKasidasi_WK1.Rows(intKensu).ItemArray())
            DataTable_WK.AcceptChanges()
        Next

        For intKensu = 0 To tblKasidasi_WK2.Rows.Count - 1
            DataTable_WK.Rows.Add(tblKasidasi_WK2.Rows(intKensu).ItemArray())
            DataTable_WK.AcceptChanges()
        Next

        For intKensu = 0 To tblKasidasi_WK3.Rows.Count - 1
            DataTable_WK.Rows.Add(tblKasidasi_WK3.Rows(intKensu).ItemArray())
            DataTable_WK.AcceptChanges()
        Next
        For intKensu = 0 To tblKasidasi_WK4.Rows.Count - 1
            DataTable_WK.Rows.Add(tblKasidasi_WK4.Rows(intKensu).ItemArray())
            DataTable_WK.AcceptChanges()
        Next


    End Function

    ''' -----------------------------------------------------------
    ''' <summary>
    '''     Jissekiメソッド
    ''' </summary>
    ''' <remarks>
    '''     Book_No の貸出履歴を検索し、tblRireki に入れ直す
    ''' </remarks>
    ''' -----------------------------------------------------------
    Private Sub Jisseki()
        ' Rebuilds the grid for the current Book_No and period. Both tables are cleared before the
        ' Book_No check, so a search that ends with no book leaves the grid empty.
        Dim intKensu As Int64

        tblRireki.Rows.Clear()
        DataTable_WK.Rows.Clear()
        If Book_No = 0 Then Exit Sub

        ' The Boolean result is ignored. Failures show up only as missing rows.
        Call CreateRireki(Connection)
        For intKensu = 0 To DataTable_WK.Rows.Count - 1
            ' Rows are copied into the bound table rather than rebinding DG_Rireki, so the grid
            ' styles and the AllowNew setting stay in place.
            tblRireki.Rows.Add(DataTable_WK.Rows(intKensu).ItemArray())
        Next
        ' After this call the rows count as unchanged, so the grid shows no pending-edit state.
        tblRireki.AcceptChanges()
    End Sub

    Private Function GetWhereKojin() As String
        ' Returns a condition on Ｔ＿貸出.貸出年月日 for the period boxes, or an empty string when no
        ' condition applies. The first branch runs when at least one box has text by
        ' MC.Str.IsNull's test.
        Dim StrDate_1 As String                 '検索対象の１こめの日付 
        Dim StrDate_2 As String                 '検索対象の２こめの日付 
        Dim StrWhereCond As String = ""
        Dim StrTemp As String = ""
        Dim oArrWhereCond As ArrayList

        StrTemp = ""

        oArrWhereCond = New ArrayList

        If Not MC.Str.IsNull(txt_Date1.Text) Or Not MC.Str.IsNull(txt_Date2.Text) Then
            ' IsDate is checked on each box's Value, but the quoted string is taken from its Text,
            ' so the SQL uses exactly what the box displays.
            If IsDate(txt_Date1.Value) Then
                StrDate_1 = "'" & txt_Date1.Text & "'"
            End If
            If IsDate(txt_Date2.Value) Then
                StrDate_2 = "'" & txt_Date2.Text & "'"
            End If

            ' The operator passed to ConvWhereCondition follows which dates are valid: ">" when
            ' only the start date is valid, "<" when only the end date is valid, and Nothing when
            ' both are. If either box has text but neither is a valid date, StrTemp stays empty
            ' and no period condition is added.
            If IsDate(txt_Date1.Value) And Not IsDate(txt_Date2.Value) Then
                StrTemp = "Ｔ＿貸出." & "貸出年月日" & MC.Str.ConvWhereCondition(StrDate_1, StrDate_2, ">")
            ElseIf IsDate(txt_Date2.Value) And Not IsDate(txt_Date1.Value) Then
                StrTemp = "Ｔ＿貸出." & "貸出年月日" & MC.Str.ConvWhereCondition(StrDate_1, StrDate_2, "<")
            ElseIf IsDate(txt_Date1.Value) And IsDate(txt_Date2.Value) Then
                StrTemp = "Ｔ＿貸出." & "貸出年月日" & MC.Str.ConvWhereCondition(StrDate_1, StrDate_2, Nothing)
            End If

            If Not StrTemp = "" Then
                'ワイルドカードの置き換え
                StrTemp = Replace(StrTemp, "''", "'")
                '追加
                oArrWhereCond.Add(StrTemp)
            End If
        Else
            ' Reached only when both boxes are empty. The school-year range is computed here
            ' instead of being read from the boxes.
            If Not IsDate(txt_Date1.Value) And Not IsDate(txt_Date2.Value) Then

                ' The school year runs April 1 to March 31. In February of year Y the range is
                ' (Y-1)/04/01 to Y/03/31; in May of year Y it is Y/04/01 to (Y+1)/03/31.
                Select Case Month(Now())
                    Case 1 To 3
                        StrDate_1 = "'" & Year(DateAdd(DateInterval.Year, -1, Now())) & "/04/01'"
                        StrDate_2 = "'" & Year(Now()) & "/03/31'"
                    Case 4 To 12
                        StrDate_1 = "'" & Year(Now()) & "/04/01'"
                        StrDate_2 = "'" & Year(Now()) + 1 & "/03/31'"
                End Select
                If IsDate(StrDate_1) Then
                    StrTemp = "Ｔ＿貸出." & "貸出年月日" & MC.Str.ConvWhereCondition(StrDate_1, StrDate_2, ">")
                ElseIf IsDate(StrDate_2) Then
                    StrTemp = "Ｔ＿貸出." & "貸出年月日" & MC.Str.ConvWhereCondition(StrDate_1, StrDate_2, "<")
                ElseIf IsDate(StrDate_1) And IsDate(txt_Date2.Value) Then
                    StrTemp = "Ｔ＿貸出." & "貸出年月日" & MC.Str.ConvWhereCondition(StrDate_1, StrDate_2, Nothing)
                End If

                If Not StrTemp = "" Then
                    'ワイルドカードの置き換え
                    StrTemp = Replace(StrTemp, "''", "'")
                    '追加
                    oArrWhereCond.Add(StrTemp)
                End If
            End If
        End If

        'WHERE条件文字列の取得
        If Not IsNothing(oArrWhereCond) Then
            ' The list holds at most one condition. The query methods check the result and append
            ' it only when it is not blank after trimming.
            StrWhereCond = MC.Str.ConvWhereAddOfAnd(oArrWhereCond)
            'クリア
            oArrWhereCond.Clear()
        End If

        Return StrWhereCond
    End Function


    '************************************************
    '返却予定日を過ぎた貸出中の履歴を取得する
    '************************************************
    Public Function CreateKasidasi_WK1(ByVal IN_BOOK_NO As Double, ByVal IN_CONNECTION As String, ByVal IN_WHERE As String) As Boolean

        ' Fetches loans of the book that are still flagged on loan and whose due date is before
        ' today. Each row gets status mark '×' and code 1. Earlier rows are cleared first, so
        ' repeated calls do not pile up.
        Dim oConn As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection 'SQLのコネクション
        Dim oCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand    'SQLコマンド
        Dim oDataReader As System.Data.SqlClient.SqlDataReader                                      'SQLデータリーダー

        Dim StrSQL As String

        ' Clearing here keeps the table from holding rows from an earlier book or period.
        tblKasidasi_WK1.Rows.Clear()

        If tblKasidasi_WK1.Columns.Count = 0 Then

            '*** かしだしテーブル
            tblKasidasi_WK1.Clear()
            tblKasidasi_WK1.Columns.Clear()

            tblKasidasi_WK1.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
            tblKasidasi_WK1.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))
        End If

        StrSQL = "SELECT "
        StrSQL = StrSQL & "Ｔ＿貸出.貸出年月日, "
        StrSQL = StrSQL & "ISNULL(Ｔ＿貸出.学科,'') AS 利用者_学科, "
        StrSQL = StrSQL & "(CASE Ｔ＿利用者.性別 WHEN '1' THEN '男' WHEN '2' THEN '女' ELSE '未登録' END) AS 利用者_性別, "
        StrSQL = StrSQL & "Ｔ＿利用者.利用者氏名, "
        StrSQL = StrSQL & "Ｔ＿利用者.ふりがな, "
        StrSQL = StrSQL & "Ｔ＿貸出.生徒番号, "
        StrSQL = StrSQL & "Ｔ＿貸出.返却年月日, "
        StrSQL = StrSQL & "Ｔ＿貸出.返却予定日, "
        StrSQL = StrSQL & "'×' AS 状況, "
        StrSQL = StrSQL & "1 AS 状況_LONG "
        StrSQL = StrSQL & "FROM ((Ｔ＿貸出 "
        ' The LEFT JOIN keeps loans with no matching user, such as user number 0, so class loans
        ' still appear. The INNER JOINs drop any loan whose book has no Ｔ＿図書 or Ｔ＿図書詳細 record.
        StrSQL = StrSQL & "LEFT JOIN Ｔ＿利用者 ON Ｔ＿貸出.生徒番号 = Ｔ＿利用者.利用者番号) "
        StrSQL = StrSQL & "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) "
        StrSQL = StrSQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        ' The book number is passed as a parameter. The period condition from GetWhereKojin is
        ' appended as text.
        StrSQL = StrSQL & "WHERE Ｔ＿貸出.登録番号=@BOOK_NO "
        StrSQL = StrSQL & "AND Ｔ＿貸出.貸出中フラグ=1 "
        ' Today is written in yyyy/MM/dd and compared with "<". A loan due today is not overdue
        ' here; it matches CreateKasidasi_WK2's ">=", so each on-loan row lands in exactly one of
        ' the two tables.
        StrSQL = StrSQL & "AND Ｔ＿貸出.返却予定日 < '" & Format(Now(), "yyyy/MM/dd") & "' "

        ' A blank or whitespace-only condition adds no AND clause, so the query covers every loan
        ' date.
        If Not IN_WHERE.Trim.Length <= 0 Then
            StrSQL = StrSQL & "AND (" & IN_WHERE & ") "
        End If
        ' Overdue rows are listed with the earliest due date first, then by loan date and number.
        StrSQL = StrSQL & "ORDER BY Ｔ＿貸出.返却予定日 ASC ,"
        StrSQL = StrSQL & "Ｔ＿貸出.貸出年月日 ASC, "
        StrSQL = StrSQL & "Ｔ＿貸出.登録番号 ASC "

        Try
            oConn.ConnectionString = IN_CONNECTION
            oCommand.Connection = oConn
            oCommand.CommandText = StrSQL
            ' The value is added as a Double to match Book_No.
            oCommand.Parameters.AddWithValue("@BOOK_NO", IN_BOOK_NO)
            oConn.Open()
            oDataReader = oCommand.ExecuteReader()

            While oDataReader.Read()

                Dim StrName As String
                StrName = ""


                ' Mode 0 shows the reading: furigana is widened and then turned into hiragana, so
                ' half-width ﾀﾛｳ becomes たろう. When furigana is NULL or empty, the stored name is
                ' used instead. Other modes show the stored name, and a missing user (NULL)
                ' becomes an empty string through ToString.
                Select Case Mode
                    Case 0
                        '****************************************
                        '** 子供
                        If oDataReader.Item("ふりがな") Is System.DBNull.Value Then
                            StrName = oDataReader.Item("利用者氏名").ToString
                        ElseIf oDataReader.Item("ふりがな") = "" Then
                            StrName = oDataReader.Item("利用者氏名").ToString
                        Else
                            StrName = oDataReader.Item("ふりがな")

                            StrName = StrConv(StrName, VbStrConv.Wide)
                            StrName = StrConv(StrName, VbStrConv.Hiragana)
                        End If
                    Case Else
                        '****************************************
                        '** 先生
                        StrName = oDataReader.Item("利用者氏名").ToString
                End Select

                ' The mask is applied after the name is chosen, so it hides furigana and full
                ' names alike.
                If Flg_SeitoName = 1 Then
                    StrName = "**************************"
                End If

                ' The row is started with only the loan date, then filled by index on the last
                ' row. The indexes 1–8 follow TableStyele's column order.
                tblKasidasi_WK1.Rows.Add(New Object() {oDataReader.Item("貸出年月日")})
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(1) = oDataReader.Item("利用者_学科")
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(2) = oDataReader.Item("利用者_性別")
                ' A user number of 0 marks a class loan and shows a fixed label instead of a name.
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(3) = IIf(oDataReader.Item("生徒番号") = 0, "*クラス貸出*", StrName)
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(4) = oDataReader.Item("生徒番号")
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(5) = oDataReader.Item("返却年月日")
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(6) = oDataReader.Item("返却予定日")
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(7) = oDataReader.Item("状況")
                tblKasidasi_WK1.Rows(tblKasidasi_WK1.Rows.Count - 1).Item(8) = oDataReader.Item("状況_LONG")
                ' Accepting each row as it is added leaves the table with no pending changes when
                ' it is copied.
                tblKasidasi_WK1.AcceptChanges()

            End While
            ' True means the read loop finished. On an exception the method returns False, and any
            ' rows already added stay in the table.
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' The reader stays Nothing if Open or ExecuteReader threw, which is why it is checked
            ' before Close.
            If Not (oDataReader Is Nothing) Then
                oDataReader.Close()
            End If
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        End Try
    End Function

    '************************************************
    '返却予定日前の貸出中の履歴を取得する
    '************************************************
    Public Function CreateKasidasi_WK2(ByVal IN_BOOK_NO As Double, ByVal IN_CONNECTION As String, ByVal IN_WHERE As String) As Boolean

        ' Fetches loans of the book that are still flagged on loan and due today or later. Each
        ' row gets status mark '△' and code 2, newest loan first. Name handling, masking and row
        ' filling match CreateKasidasi_WK1.
        Dim oConn As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection 'SQLのコネクション
        Dim oCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand    'SQLコマンド
        Dim oDataReader As System.Data.SqlClient.SqlDataReader                                      'SQLデータリーダー

        Dim StrSQL As String

        tblKasidasi_WK2.Rows.Clear()

        If tblKasidasi_WK2.Columns.Count = 0 Then

            '*** かしだしテーブル
            tblKasidasi_WK2.Clear()
            tblKasidasi_WK2.Columns.Clear()

            tblKasidasi_WK2.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
            tblKasidasi_WK2.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))
        End If

        StrSQL = "SELECT "
        StrSQL = StrSQL & "Ｔ＿貸出.貸出年月日, "
        StrSQL = StrSQL & "ISNULL(Ｔ＿貸出.学科,'') AS 利用者_学科, "
        StrSQL = StrSQL & "(CASE Ｔ＿利用者.性別 WHEN '1' THEN '男' WHEN '2' THEN '女' ELSE '未登録' END) AS 利用者_性別, "
        StrSQL = StrSQL & "Ｔ＿利用者.利用者氏名, "
        StrSQL = StrSQL & "Ｔ＿利用者.ふりがな, "
        StrSQL = StrSQL & "Ｔ＿貸出.生徒番号, "
        StrSQL = StrSQL & "Ｔ＿貸出.返却年月日, "
        StrSQL = StrSQL & "Ｔ＿貸出.返却予定日, "
        StrSQL = StrSQL & "'△' AS 状況, "
        StrSQL = StrSQL & "2 AS 状況_LONG "
        StrSQL = StrSQL & "FROM ((Ｔ＿貸出 "
        StrSQL = StrSQL & "LEFT JOIN Ｔ＿利用者 ON Ｔ＿貸出.生徒番号 = Ｔ＿利用者.利用者番号) "
        StrSQL = StrSQL & "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) "
        StrSQL = StrSQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        StrSQL = StrSQL & "WHERE Ｔ＿貸出.登録番号=@BOOK_NO "
        StrSQL = StrSQL & "AND Ｔ＿貸出.貸出中フラグ=1 "

        ' ">=" pairs with CreateKasidasi_WK1's "<" on the same yyyy/MM/dd string, so the two
        ' queries split current loans at today with no gap and no overlap.
        StrSQL = StrSQL & "AND Ｔ＿貸出.返却予定日 >= '" & Format(Now(), "yyyy/MM/dd") & "' "
        If Not IN_WHERE.Trim.Length <= 0 Then
            StrSQL = StrSQL & "AND (" & IN_WHERE & ") "
        End If
        ' Sorted by loan date only, newest first.
        StrSQL = StrSQL & "ORDER BY Ｔ＿貸出.貸出年月日 DESC "

        Try
            oConn.ConnectionString = IN_CONNECTION
            oCommand.Connection = oConn
            oCommand.CommandText = StrSQL
            oCommand.Parameters.AddWithValue("@BOOK_NO", IN_BOOK_NO)
            oConn.Open()
            oDataReader = oCommand.ExecuteReader()

            While oDataReader.Read()

                Dim StrName As String
                StrName = ""


                Select Case Mode
                    Case 0
                        '****************************************
                        '** 子供
                        If oDataReader.Item("ふりがな") Is System.DBNull.Value Then
                            StrName = oDataReader.Item("利用者氏名").ToString
                        ElseIf oDataReader.Item("ふりがな") = "" Then
                            StrName = oDataReader.Item("利用者氏名").ToString
                        Else
                            StrName = oDataReader.Item("ふりがな")

                            StrName = StrConv(StrName, VbStrConv.Wide)
                            StrName = StrConv(StrName, VbStrConv.Hiragana)

                        End If
                    Case Else
                        '****************************************
                        '** 先生
                        StrName = oDataReader.Item("利用者氏名").ToString
                End Select

                If Flg_SeitoName = 1 Then
                    StrName = "**************************"
                End If

                tblKasidasi_WK2.Rows.Add(New Object() {oDataReader.Item("貸出年月日")})
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(1) = oDataReader.Item("利用者_学科")
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(2) = oDataReader.Item("利用者_性別")
                ' A user number of 0 again means a class loan, shown with the fixed label in place
                ' of a name.
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(3) = IIf(oDataReader.Item("生徒番号") = 0, "*クラス貸出*", StrName)
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(4) = oDataReader.Item("生徒番号")
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(5) = oDataReader.Item("返却年月日")
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(6) = oDataReader.Item("返却予定日")
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(7) = oDataReader.Item("状況")
                tblKasidasi_WK2.Rows(tblKasidasi_WK2.Rows.Count - 1).Item(8) = oDataReader.Item("状況_LONG")
                tblKasidasi_WK2.AcceptChanges()

            End While
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not (oDataReader Is Nothing) Then
                oDataReader.Close()
            End If
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        End Try
    End Function

    '************************************************
    '返却済みの履歴を取得する
    '************************************************
    Public Function CreateKasidasi_WK3(ByVal IN_BOOK_NO As Double, ByVal IN_CONNECTION As String, ByVal IN_WHERE As String) As Boolean

        ' Fetches every loan of the book flagged 0 (returned), with no due-date condition. Each
        ' row gets status mark '○' and code 5. The vbCrLf breaks only make the SQL text readable
        ' and do not change the query.
        Dim oConn As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection 'SQLのコネクション
        Dim oCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand    'SQLコマンド
        Dim oDataReader As System.Data.SqlClient.SqlDataReader                                      'SQLデータリーダー

        Dim StrSQL As String
        Dim intCount As Integer

        intCount = 0

        tblKasidasi_WK3.Rows.Clear()

        If tblKasidasi_WK3.Columns.Count = 0 Then

            '*** かしだしテーブル
            tblKasidasi_WK3.Clear()
            tblKasidasi_WK3.Columns.Clear()

            tblKasidasi_WK3.Columns.Add(New DataColumn("貸出年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("利用者", Type.GetType("System.String")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("性別", Type.GetType("System.String")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("利用者氏名", Type.GetType("System.String")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("利用者番号", Type.GetType("System.Double")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("返却年月日", Type.GetType("System.DateTime")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("返却予定日", Type.GetType("System.DateTime")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("状況", Type.GetType("System.String")))
            tblKasidasi_WK3.Columns.Add(New DataColumn("状況_LONG", Type.GetType("System.Int64")))
        End If

        StrSQL = "SELECT " & vbCrLf
        StrSQL = StrSQL & "Ｔ＿貸出.貸出年月日, " & vbCrLf
        StrSQL = StrSQL & "ISNULL(Ｔ＿貸出.学科,'') AS 利用者_学科, " & vbCrLf

        StrSQL = StrSQL & "(CASE Ｔ＿利用者.性別 WHEN '1' THEN '男' WHEN '2' THEN '女' ELSE '未登録' END) AS 利用者_性別, "
        StrSQL = StrSQL & "Ｔ＿利用者.利用者氏名, "
        StrSQL = StrSQL & "Ｔ＿利用者.ふりがな, "
        StrSQL = StrSQL & "Ｔ＿貸出.生徒番号, " & vbCrLf

        StrSQL = StrSQL & "Ｔ＿貸出.返却年月日, " & vbCrLf
        StrSQL = StrSQL & "Ｔ＿貸出.返却予定日, " & vbCrLf
        StrSQL = StrSQL & "'○' AS 状況, " & vbCrLf
        StrSQL = StrSQL & "5 AS 状況_LONG " & vbCrLf
        StrSQL = StrSQL & "FROM ((Ｔ＿貸出 " & vbCrLf
        StrSQL = StrSQL & "LEFT JOIN Ｔ＿利用者 ON Ｔ＿貸出.生徒番号 = Ｔ＿利用者.利用者番号) " & vbCrLf
        StrSQL = StrSQL & "INNER JOIN Ｔ＿図書 ON Ｔ＿貸出.登録番号 = Ｔ＿図書.登録番号) " & vbCrLf
        StrSQL = StrSQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID " & vbCrLf
        StrSQL = StrSQL & "WHERE Ｔ＿貸出.登録番号=@BOOK_NO " & vbCrLf
        StrSQL = StrSQL & "AND Ｔ＿貸出.貸出中フラグ=0 " & vbCrLf
        If Not IN_WHERE.Trim.Length <= 0 Then
            StrSQL = StrSQL & "AND (" & IN_WHERE & ") " & vbCrLf
        End If
        ' Returned loans are listed newest loan date first, with ties broken by due date and then
        ' by number.
        StrSQL = StrSQL & "ORDER BY Ｔ＿貸出.貸出年月日 DESC ,"
        StrSQL = StrSQL & "Ｔ＿貸出.返却予定日 ASC,  " & _
                          "Ｔ＿貸出.登録番号 ASC "


        Try
            oConn.ConnectionString = IN_CONNECTION
            oCommand.Connection = oConn
            oCommand.CommandText = StrSQL
            oCommand.Parameters.AddWithValue("@BOOK_NO", IN_BOOK_NO)
            oConn.Open()
            oDataReader = oCommand.ExecuteReader()

            While oDataReader.Read()

                Dim StrName As String
                StrName = ""


                Select Case Mode
                    Case 0
                        '****************************************
                        '** 子供
                        If oDataReader.Item("ふりがな") Is System.DBNull.Value Then
                            StrName = oDataReader.Item("利用者氏名").ToString
                        ElseIf oDataReader.Item("ふりがな") = "" Then
                            StrName = oDataReader.Item("利用者氏名").ToString
                        Else
                            StrName = oDataReader.Item("ふりがな")
                            StrName = StrConv(StrName, VbStrConv.Wide)
                            StrName = StrConv(StrName, VbStrConv.Hiragana)

                        End If
                    Case Else
                        '****************************************
                        '** 先生
                        StrName = oDataReader.Item("利用者氏名").ToString
                End Select

                If Flg_SeitoName = 1 Then
                    StrName = "**************************"
                End If

                tblKasidasi_WK3.Rows.Add(New Object() {oDataReader.Item("貸出年月日")})
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(1) = oDataReader.Item("利用者_学科")
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(2) = oDataReader.Item("利用者_性別")
                ' The class-loan check and name handling match the other two queries, so all three
                ' tables fill the name column the same way.
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(3) = IIf(oDataReader.Item("生徒番号") = 0, "*クラス貸出*", StrName)
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(4) = oDataReader.Item("生徒番号")
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(5) = oDataReader.Item("返却年月日")
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(6) = oDataReader.Item("返却予定日")
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(7) = oDataReader.Item("状況")
                tblKasidasi_WK3.Rows(tblKasidasi_WK3.Rows.Count - 1).Item(8) = oDataReader.Item("状況_LONG")
                tblKasidasi_WK3.AcceptChanges()

                intCount = intCount + 1
            End While
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not (oDataReader Is Nothing) Then
                oDataReader.Close()
            End If
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Only digits, backspace and letters A–Z (either case) reach the box; every other key is
    ''' marked handled. Enter is not in that set, so it is handled too, yet the rest of the method
    ''' still runs, and that is what starts the search.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_TourokuNo.KeyPress
        If (e.KeyChar < "0"c Or e.KeyChar > "9"c) And e.KeyChar <> vbBack And (Char.ToUpper(e.KeyChar) < "A"c Or Char.ToUpper(e.KeyChar) > "Z"c) Then
            e.Handled = True
        End If
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")

        ' Every key press in the box empties the grid, so a partly typed number never sits beside
        ' an older history.
        tblRireki.Rows.Clear()
        DataTable_WK.Rows.Clear()

        ' Empty or invalid period boxes are refilled with the school-year start and today, so the
        ' search that follows always has dates to use.
        If Not IsDate(txt_Date1.Text) Then
            Select Case Month(Now())
                Case 1 To 3
                    txt_Date1.Text = Year(Now()) - 1 & "/04/01"
                Case Else
                    txt_Date1.Text = Year(Now()) & "/04/01"
            End Select
        End If
        If Not IsDate(txt_Date2.Text) Then
            txt_Date2.Text = Format(Now(), "yyyy/MM/dd")
        End If
        If e.KeyChar = Chr(13) Then
            If 0 < Len(txt_TourokuNo.Text) Then
                '********************************************
                '********************************************
                'BC01052−00書名一覧
                'データー（登録番号）すべて１０桁以上になっている。
                '１０以上で余分なコード付　なのでカット
                If CD_FLG = True Then
                    txt_TourokuNo.Text = Mid(txt_TourokuNo.Text, 1, 10)
                End If

                ' The last character is dropped, so "1234567890" becomes "123456789". A
                ' one-character entry becomes empty, and Book_Name then only clears the title and
                ' call number.
                If CD_FLG2 = True Then
                    Cute_Len = Len(txt_TourokuNo.Text)
                    txt_TourokuNo.Text = Mid(txt_TourokuNo.Text, 1, Cute_Len - 1)
                End If


                ' The order matters: Book_Name sets or resets Book_No, and Jisseki reads it.
                Call Book_Name()
                Call Jisseki()
                LBL.Visible = True
                ' The figure is the number of history rows, so a user who borrowed the book twice
                ' is counted twice.
                If Book_No <> 0 Then

                    Select Case Mode
                        Case 0
                            LBL.Text = "このほんをかりた人は、" & Format(tblRireki.Rows.Count, "#,##0") & "人です。"
                        Case Else
                            LBL.Text = "この資料を借りた人数は、" & Format(tblRireki.Rows.Count, "#,##0") & "人です。"
                    End Select

                    ' The picture is shown only after a book was found. Button6 removes it again.
                    PB_BarcodeLogo1.Image = System.Drawing.Image.FromFile((Application.StartupPath & "\images\イエローヘアブチペガサス.bmp").Replace("\", "/"))
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs when focus leaves the number box. After a successful Enter search, GetBookInfo has
    ''' already cleared the box, so this handler finds it empty and does nothing. A number left in
    ''' the box without pressing Enter is looked up here, but its history is not loaded.
    ''' </summary>
    Private Sub txt_TourokuNo_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txt_TourokuNo.Validating
        Dim oConn As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection
        Dim oCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand
        Dim oDataReader As System.Data.SqlClient.SqlDataReader

        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")
        ' The 10-character cut runs before the empty check and is harmless on an empty box. The
        ' last-character cut below runs only when there is text.
        If CD_FLG = True Then
            txt_TourokuNo.Text = Mid(txt_TourokuNo.Text, 1, 10)
        End If

        If 0 < Len(txt_TourokuNo.Text) Then
            '********************************************
            '********************************************
            'BC01052−00書名一覧
            'データー（登録番号）すべて１０桁以上になっている。
            '１０以上で余分なコード付　なのでカット


            If CD_FLG2 = True Then
                Cute_Len = Len(txt_TourokuNo.Text)
                txt_TourokuNo.Text = Mid(txt_TourokuNo.Text, 1, Cute_Len - 1)
            End If
        End If

        If 0 < Len(txt_TourokuNo.Text) Then
            ' A failed lookup resets the period to the school-year defaults even when the boxes
            ' held valid dates, and returns focus to the registration box. GetBookInfo has already
            ' shown the error for an unknown number.
            If GetBookInfo(txt_TourokuNo.Text) = False Then
                txt_Syomei.Text = "資料が存在しません"
                txt_TourokuNo.Text = ""
                txt_Seikyu.Text = ""
                txt_Date1.Mask = ""
                txt_Date1.Mask = "####/##/##"
                txt_Date2.Mask = ""
                txt_Date2.Mask = "####/##/##"
                Select Case Month(Now())
                    Case 1 To 3
                        txt_Date1.Text = Year(Now()) - 1 & "/04/01"
                    Case Else
                        txt_Date1.Text = Year(Now()) & "/04/01"
                End Select
                txt_Date2.Text = Format(Now(), "yyyy/MM/dd")

                txt_TourokuNo.Focus()
            End If

        End If
    End Sub

    Private Sub txt_TourokuNo_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_TourokuNo.Validated
        ' Full-width characters are turned into half-width ones, so "１２３" becomes "123". An empty
        ' box makes IsHalf return False, and StrConv on an empty string leaves it empty.
        If IsHalf(txt_TourokuNo.Text) = False Then
            txt_TourokuNo.Text = StrConv(txt_TourokuNo.Text, VbStrConv.Narrow)
        End If

    End Sub
    ''' <summary>
    ''' Prepares the typed number and looks it up. With the extra-barcode search active, SerchBookNo
    ''' may replace the entry, which is then cut to 20 Shift_JIS bytes. On a failed lookup the form
    ''' is cleared and Book_No is set to 0. An empty box only clears the title and call number and
    ''' leaves Book_No unchanged.
    ''' </summary>
    Private Sub Book_Name()
        Dim oConn As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection
        Dim oCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand
        Dim oDataReader As System.Data.SqlClient.SqlDataReader
        Dim StrSelectBookNo As String
        Dim enc As System.Text.Encoding
        Dim strBNO As String
        If 0 < Len(txt_TourokuNo.Text) Then
            strBNO = ""
            '余剰文字摘出
            If m_bOthersBookNo1 = True Then
                strBNO = m_ClsSerchCute.SerchBookNo(txt_TourokuNo.Text)
                ' An empty result from SerchBookNo keeps the entry as typed.
                If strBNO <> "" Then
                    txt_TourokuNo.Text = strBNO
                End If

                enc = System.Text.Encoding.GetEncoding("Shift_Jis")
                ' Entries over 19 bytes are cut to their first 20 bytes, so a 25-character ASCII
                ' entry keeps its first 20 characters. The caret is then moved to the end.
                If 19 < enc.GetByteCount(txt_TourokuNo.Text) Then
                    txt_TourokuNo.Text = New String(enc.GetChars(enc.GetBytes(txt_TourokuNo.Text), 0, 20))
                    txt_TourokuNo.SelectionStart = Len(txt_TourokuNo.Text)
                End If
            Else
                enc = System.Text.Encoding.GetEncoding("Shift_Jis")
            End If
        End If

        If 0 < Len(txt_TourokuNo.Text) Then
            If GetBookInfo(txt_TourokuNo.Text) = False Then
                txt_Syomei.Text = ""
                txt_TourokuNo.Text = ""
                txt_Seikyu.Text = ""
                txt_Date1.Mask = ""
                txt_Date1.Mask = "####/##/##"
                txt_Date2.Mask = ""
                txt_Date2.Mask = "####/##/##"
                ' Unlike the Validating handler, this path resets only the dates that are not
                ' valid, keeping a period the user entered.
                If Not IsDate(txt_Date1.Text) Then
                    Select Case Month(Now())
                        Case 1 To 3
                            txt_Date1.Text = Year(Now()) - 1 & "/04/01"
                        Case Else
                            txt_Date1.Text = Year(Now()) & "/04/01"
                    End Select
                End If
                If Not IsDate(txt_Date2.Text) Then
                    txt_Date2.Text = Format(Now(), "yyyy/MM/dd")
                End If

                txt_TourokuNo.Focus()
                ' GetBookInfo resets Book_No only when no rows are found. If it fails with an
                ' exception, Book_No would otherwise keep the previous book, so it is reset here.
                Book_No = 0
            End If

        Else
            txt_Syomei.Text = ""
            txt_Seikyu.Text = ""

        End If
    End Sub

    ''' <summary>
    ''' Looks up the title and call number for a registration number. It returns False with a
    ''' message, in the Mode's wording, when nothing matches, and False with no message when an
    ''' exception occurs. On success it sets Book_No, fills the title and call-number boxes and
    ''' clears the number box.
    ''' </summary>
    Private Function GetBookInfo(ByVal IN_BOOK_NO As String) As Boolean
        Dim oConn As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection 'SQLのコネクション
        Dim oCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand    'SQLコマンド
        Dim oDataReader As System.Data.SqlClient.SqlDataReader                                      'SQLデータリーダー

        Dim StrSQL As String

        StrSQL = "SELECT Ｔ＿図書詳細.書名, Ｔ＿図書詳細.書名かな, Ｔ＿図書.請求番号 "
        StrSQL = StrSQL & "FROM Ｔ＿図書 "
        StrSQL = StrSQL & "INNER JOIN Ｔ＿図書詳細 ON Ｔ＿図書.ID = Ｔ＿図書詳細.ID "
        StrSQL = StrSQL & "WHERE Ｔ＿図書.登録番号 = @BOOK_NO"

        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn

            oCommand.CommandText = StrSQL
            ' The number is converted here, inside the Try, so that letters, which the key filter
            ' lets through, end in the Catch.
            oCommand.Parameters.AddWithValue("@BOOK_NO", CDbl(IN_BOOK_NO))

            oConn.Open()
            oDataReader = oCommand.ExecuteReader()
            ' HasRows is checked before Read so an unknown number can be reported and Book_No
            ' reset to 0.
            If oDataReader.HasRows = False Then
                Book_No = 0
                Select Case Mode
                    Case 0  '子供
                        MessageBox.Show("にゅうりょくされたばんごうが、まちがっています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Case Else
                        MessageBox.Show("入力した登録番号が、間違っています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Select
                ' Returning from inside the Try still runs the Finally block, so the reader and
                ' the connection are closed on this path as well.
                Return False
            End If


            oDataReader.Read()

            ' Book_No is taken from the text box, not from the parameter. Both callers pass the
            ' box text, so the two hold the same number.
            Book_No = txt_TourokuNo.Text
            ' If 書名 is NULL this assignment throws, and the method returns False with Book_No
            ' already set. Book_Name then resets it to 0.
            txt_Syomei.Text = oDataReader.Item("書名")
            If IsDBNull(oDataReader.Item("請求番号")) = True Then
                txt_Seikyu.Text = ""
            Else
                txt_Seikyu.Text = oDataReader.Item("請求番号").ToString
            End If

            ' Clearing the box means the Validating handler that runs when focus leaves it finds
            ' it empty and does not look the number up again.
            txt_TourokuNo.Clear()
        Catch ex As Exception
            Return False
        Finally
            If Not (oDataReader Is Nothing) Then
                oDataReader.Close()
            End If
            If Not (oConn Is Nothing) Then
                oConn.Close()
            End If
        End Try
        Return True
    End Function



    ''' <summary>
    ''' Returns the form to its starting state: the book boxes and Book_No are cleared, the result
    ''' tables emptied, the period reset to the school-year start and today, and the count label and
    ''' picture hidden.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        txt_Seikyu.Text = ""
        txt_Syomei.Text = ""
        txt_TourokuNo.Text = ""
        Book_No = 0

        tblRireki.Rows.Clear()

        tblKasidasi_WK1.Rows.Clear()
        tblKasidasi_WK2.Rows.Clear()
        tblKasidasi_WK3.Rows.Clear()
        tblKasidasi_WK4.Rows.Clear()
        Select Case Month(Now())
            Case 1 To 3
                txt_Date1.Text = Year(Now()) - 1 & "/04/01"
            Case Else
                txt_Date1.Text = Year(Now()) & "/04/01"
        End Select
        txt_Date2.Text = Format(Now(), "yyyy/MM/dd")

        txt_TourokuNo.Focus()

        PB_BarcodeLogo1.Image = Nothing
        LBL.Visible = False

    End Sub

    ''' <summary>
    ''' Returns False when any character takes 2 bytes in Shift_JIS, so "12３" gives False. An empty
    ''' string returns Nothing, which reads as False.
    ''' </summary>
    Private Function IsHalf(ByVal Value As String) As Boolean
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")

        If Len(Value) = 0 Then
            IsHalf = Nothing
        Else
            Dim i As Int64
            For i = 1 To Len(Value) Step 1
                If enc.GetByteCount(Mid(Value, i, 1)) = 2 Then
                    '-- 全角なら値を復帰して終了
                    IsHalf = False
                    Exit Function
                End If
            Next i
            '-- 全部半角
            IsHalf = True
        End If
    End Function

    ''' <summary>
    ''' Moves focus forward on Enter, stopping only at tab stops and wrapping from the last control
    ''' to the first. Marking the key handled stops the Enter from reaching the control. This runs
    ''' only while KeyPreview is True, that is, outside the number box.
    ''' </summary>
    Private Sub frm_22_Rireki_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = ChrW(Keys.Return) Then
            Me.SelectNextControl(Me.ActiveControl, True, True, False, True)

            e.Handled = True
        End If
    End Sub

    Private Sub txt_TourokuNo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_TourokuNo.LostFocus
        ' Turns form-level key handling back on once focus leaves the number box, so Enter moves
        ' between the other controls.
        Me.KeyPreview = True
    End Sub

    Private Sub txt_TourokuNo_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_TourokuNo.GotFocus
        ' Turns form-level key handling off in the number box so its own KeyPress handler gets
        ' Enter and runs the search.
        Me.KeyPreview = False
    End Sub

    ''' <summary>
    ''' Re-runs the search for the current Book_No when the period changes. When a date is invalid,
    ''' a message in the Mode's wording is shown and focus returns to the bad box; the start box is
    ''' checked first.
    ''' </summary>
    Private Sub txt_Date2_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_Date2.Validated
        If IsDate(txt_Date1.Text) And IsDate(txt_Date2.Text) Then
            ' Jisseki runs even when Book_No is 0. In that case it only empties the grid, and the
            ' count label is left as it was.
            Call Jisseki()
            If Book_No <> 0 Then
                LBL.Visible = True

                Select Case Mode
                    Case 0  '子供
                        LBL.Text = "このほんをかりた人は、" & Format(tblRireki.Rows.Count, "#,##0") & "人です。"
                    Case Else
                        LBL.Text = "この資料を借りた人数は、" & Format(tblRireki.Rows.Count, "#,##0") & "人です。"
                End Select

                PB_BarcodeLogo1.Image = System.Drawing.Image.FromFile((Application.StartupPath & "\images\イエローヘアブチペガサス.bmp").Replace("\", "/"))
            End If
        Else
            If Not IsDate(txt_Date1.Text) Then
                Select Case Mode
                    Case 0  '子供
                        MessageBox.Show("きかんのせっていが、まちがっています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Case Else
                        MessageBox.Show("期間の設定が、間違っています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Select

                txt_Date1.Focus()
                Exit Sub
            End If

            If Not IsDate(txt_Date2.Text) Then
                Select Case Mode
                    Case 0  '子供
                        MessageBox.Show("きかんのせっていが、まちがっています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Case Else
                        MessageBox.Show("期間の設定が、間違っています。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Select
                txt_Date2.Focus()
                Exit Sub
            End If

        End If
    End Sub
    ''' <summary>
    ''' Adds the files in the folder that match the pattern, then recurses into each subfolder, so a
    ''' folder's own files are listed before those of its subfolders. The list must already exist,
    ''' since results are added to it. If a folder cannot be read, the Directory call throws and the
    ''' exception is not caught here.
    ''' </summary>
    Private Sub GetAllFiles(ByVal folder As String, ByVal searchPattern As String, _
    ByRef files As ArrayList)
        'ファイルリストに指定フォルダのファイル検索結果を追加する
        Dim list() As String = System.IO.Directory.GetFiles(folder, searchPattern)
        files.AddRange(list)
        'サブフォルダ内のファイルすべてをリストに追加再帰処理
        For Each d As String In System.IO.Directory.GetDirectories(folder)
            GetAllFiles(d, searchPattern, files)
        Next
    End Sub


    ''' -----------------------------------------------------------
    ''' <summary>
    '''     ReadXmlメソッド
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------
    Private Sub ReadXml()

        ' Called from the constructor before InitializeComponent, so it touches no controls. It
        ' resets Cls and TC to 0 and stores the last UseMstDir value found in the config.
        Dim intI                                As Integer

        Dim FoundErr                            As Boolean = False

        Cls = 0
        TC = 0


        If System.IO.File.Exists(School) Then
            intI = 1
            'XmlTextReaderのコンストラクタに読み込むファイルのパスを指定
            Dim xmlr As New System.Xml.XmlTextReader(School)
            xmlr.XmlResolver = Nothing
            '要素を逐次読み込んでいく
            While xmlr.Read()
                If xmlr.LocalName = "UseMstDir" Then
                    m_Strubg = xmlr.ReadString()

                End If

            End While
        End If

    End Sub


End Class

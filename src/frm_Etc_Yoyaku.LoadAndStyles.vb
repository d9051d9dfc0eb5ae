' Code for the reservation form that sets up its two grids and loads initial data. Load reads
' settings from the XML file at School, builds the connection string, defines the reservation and
' ranking table schemas and grid styles, then runs YoyakuSearch and fills the expiry date from the
' basic-information table. Other forms reach the open form through the shared instance properties
' and push user codes or book IDs into it through the property setters, which start the matching
' search. CreateStyle builds tblYoyaku's columns only when it has none, so it can run again
' without losing rows, while CreateStyle1 empties the ranking tables every time.
Option Explicit On 

Imports System.IO
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports System.Data.SqlClient   'SQLServer 
Imports main.MC.Str

Partial Public Class frm_Etc_Yoyaku
    Inherits System.Windows.Forms.Form

#Region " Windows フォーム デザイナによって生成されたコード "

    '他フォームからコントロールを参照するためにシングルトン化
    Public Shared Property frm_Etc_Yoyaku_Instance() As frm_Etc_Yoyaku
        Get
            ' Load stores Me in both this and frm_Etc_Yoyaku_Instance2, so either one gives
            ' callers the same open form unless one is set again elsewhere.
            Return _frm_Etc_Yoyaku_Instance
        End Get
        Set(ByVal Value As frm_Etc_Yoyaku)
            _frm_Etc_Yoyaku_Instance = Value
        End Set
    End Property

    Public Property txt_UserCodeText() As String
        Get
            Return txt_Code.Text
        End Get
        Set(ByVal Value As String)
            ' The text box is written before the search, so SearchUserInfo and anything it reads
            ' from txt_Code see the new code.
            txt_Code.Text = Value
            SearchUserInfo(Value)

        End Set
    End Property

    Public Property txt_BookCodeText() As String
        Get
            Return lbl_BookCode1.Text
        End Get
        Set(ByVal Value As String)

            ' The getter returns lbl_BookCode1.Text, so this property reads the label, but a value
            ' written to it is passed to SearchBookInfo as its first argument.
            SearchBookInfo(Value, 0)

        End Set
    End Property

    Public Property txt_BookID() As String
        Get
            Return Id
        End Get
        Set(ByVal Value As String)
            ' CInt throws InvalidCastException for text that is not a number, before the label or
            ' any settings change.
            Id = CInt(Value)
            lbl_BookCode1.Text = Value

            If System.IO.File.Exists(School) = True Then
                Dim i As Integer = 1
                Dim LocalName As String
                Dim xmlt As New System.Xml.XmlTextReader(School)

                ' Reads the same Mode, UseMstDir and Flg_SeitoName settings as Load, but not
                ' Flg_Yayakumei, so the search below uses current values even when this setter
                ' runs before Load.
                Do While xmlt.Read()
                    Select Case xmlt.LocalName
                        Case "Mode"
                            School_Mode = xmlt.ReadString()
                    End Select
                    If xmlt.LocalName = "UseMstDir" Then
                        Strubg = xmlt.ReadString
                    End If
                    If xmlt.LocalName = "Flg_SeitoName" Then
                        Flg_SeitoName = xmlt.ReadString
                    End If
                Loop
                xmlt.Close()
            End If
            Cn.ConnectionString = GetServerConnection()
            Connection = Cn.ConnectionString
            ' Calls from the search forms and Form1 skip CreateStyle. Id and the label are set
            ' again after SearchBookInfo so that they end up equal to Value whatever the search
            ' assigned. Other callers build the grid style before searching.
            Select Case OwnerFormName
                Case "frm_14_Search", "frm_13_Search", "Form1"
                    SearchBookInfo(0, Value)
                    Id = CInt(Value)
                    lbl_BookCode1.Text = Value
                Case Else
                    lbl_BookCode1.Text = Value
                    CreateStyle()
                    SearchBookInfo(0, Value)
            End Select

        End Set
    End Property

    Public Property SetUkeire_Syousai_FLG() As Integer
        Get
            Return Ukeire_Syousai
        End Get
        Set(ByVal Value As Integer)
            Ukeire_Syousai = Value
        End Set
    End Property

    Public Shared Property frm_Etc_Yoyaku_Instance2() As frm_Etc_Yoyaku
        Get
            Return _frm_Etc_Yoyaku_Instance2
        End Get
        Set(ByVal Value As frm_Etc_Yoyaku)
            _frm_Etc_Yoyaku_Instance2 = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' KeyPreview lets the form's key handlers see keystrokes before the focused control.
    ''' </summary>
    Private Sub Yoyaku_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.KeyPreview = True

        'xMLファイル読み込み
        If System.IO.File.Exists(School) = True Then
            Dim i As Integer = 1
            Dim LocalName As String
            Dim xmlt As New System.Xml.XmlTextReader(School)
            ' Each element name is checked on every node. ReadString returns that element's text,
            ' which moves the settings into the shared fields.
            Do While xmlt.Read()
                Select Case xmlt.LocalName
                    Case "Mode"
                        School_Mode = xmlt.ReadString()
                End Select
                If xmlt.LocalName = "UseMstDir" Then
                    Strubg = xmlt.ReadString
                End If
                If xmlt.LocalName = "Flg_SeitoName" Then
                    Flg_SeitoName = xmlt.ReadString
                End If
                If xmlt.LocalName = "Flg_Yayakumei" Then
                    Flg_Yayakumei = xmlt.ReadString
                End If
            Loop
            xmlt.Close()
        End If

        Cn.ConnectionString = GetServerConnection()
        Connection = Cn.ConnectionString
        ' When detail mode (Ukeire_Syousai = 1) is set and there are already rows or a book Id,
        ' only the grid style is rebuilt. Message loading, instance registration, the ranking
        ' grid, the search and the expiry date are all skipped.
        If (tblYoyaku.Rows.Count > 0 Or Id <> 0) And Ukeire_Syousai = 1 Then
            CreateStyle()
            Grid_Yoyaku.Visible = True
            DG_Ranking.Visible = False

            Exit Sub

        End If

        ' Gives the Images folder under the startup path with forward slashes. For example, C:\App
        ' becomes C:/App/Images/.
        ImagePath = (Application.StartupPath & "\" & "Images" & "\").Replace("\", "/")

        ' LOCAL_MSG must be filled before CreateStyle reads its header texts.
        Local_Msg_Set()
        frm_Etc_Yoyaku.frm_Etc_Yoyaku_Instance = Me
        frm_Etc_Yoyaku.frm_Etc_Yoyaku_Instance2 = Me

        ' The order is needed: the schemas and bindings must exist before YoyakuSearch fills
        ' tblYoyaku.
        CreateStyle()
        CreateStyle1()
        YoyakuSearch()


        ' The panel is centred using the list view's size, not its own. For example, a form 800
        ' wide and a list 400 wide give Left = 200.
        Panel_User.Left = (Me.Width - LV_User.Width) / 2
        Panel_User.Top = (Me.Height - LV_User.Height) / 2
        Call Create_LV_User()

        Grid_Yoyaku.Visible = True
        DG_Ranking.Visible = False

        Dim Dtt As Date
        Dtt = Now
        ' Label sets YoyakuK, so it must run before the expiry date is computed from it.
        Call Label()
        ' The hold deadline is today plus YoyakuK days. With the default 7-day limit, YoyakuK is
        ' 6, so a reservation made on the 1st shows the 7th.
        txt_Kigen.Text = Format(DateAdd(DateInterval.Day, CDbl(YoyakuK), Dtt), "yyyy/MM/dd")
        Select Case OwnerFormName
            Case "frm_21_Rental"
                ' When the book name box holds 返却 or its hiragana reading, every row whose ID
                ' column (index 2) matches the label gets its selection column (index 0) ticked.
                ' The name and code fields are then cleared.
                If txt_BookName.Text = "返却" Or txt_BookName.Text = "へんきゃく" Then
                    Dim i As Integer
                    For i = 0 To tblYoyaku.Rows.Count - 1
                        If tblYoyaku.Rows(i).Item(2) = lbl_BookCode1.Text Then
                            tblYoyaku.Rows(i).Item(0) = True
                        End If
                    Next
                End If
                txt_BookName.Text = ""
                lbl_BookCode1.Text = ""
        End Select


    End Sub



    ''' <summary>
    ''' Defines the reservation table and the grid view of it. Only 予約日, 書名, 利用者氏名, 利用者 and 取消 are
    ''' shown. The selection flag, ID and the other columns stay in the table and are used by index,
    ''' so the order in which columns are added must not change.
    ''' </summary>
    Private Sub CreateStyle()

        Dim tableStyle As DataGridTableStyle = New DataGridTableStyle()

        tableStyle.PreferredRowHeight = 24
        tableStyle.RowHeadersVisible = True
        tableStyle.AllowSorting = False


        ' The schema is built only when the table has no columns, so calling this again, as Load
        ' and the txt_BookID setter can, keeps existing rows.
        If tblYoyaku.Columns.Count = 0 Then
            tblYoyaku.Clear()
            tblYoyaku.Columns.Clear()
            tblYoyaku.Columns.Add(New DataColumn("選択", GetType(Boolean)))
            tblYoyaku.Columns.Add(New DataColumn("予約日", GetType(Date)))
            tblYoyaku.Columns.Add(New DataColumn("ID", GetType(Int64)))
            tblYoyaku.Columns.Add(New DataColumn("書名", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("請求番号", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("利用者番号", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("利用者氏名", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("利用者", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("取消", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("印刷済フラグ", GetType(Boolean)))
            tblYoyaku.Columns.Add(New DataColumn("ふりがな", GetType(String)))
            tblYoyaku.Columns.Add(New DataColumn("性別", GetType(String)))

        End If

        Dim textCol1 As DataGridTextAlignColumn = New DataGridTextAlignColumn()
        ' Header texts come from LOCAL_MSG indices 1, 2, 6, 7 and 8.
        textCol1.HeaderText = LOCAL_MSG(1)
        textCol1.MappingName = "予約日"
        textCol1.Width = 120
        textCol1.NullText = ""
        textCol1.Format = "yyyy/MM/dd"
        textCol1.Alignment = HorizontalAlignment.Center
        textCol1.TextAlign = HorizontalAlignment.Right
        textCol1.TextBox.BackColor = Me.Grid_Yoyaku.SelectionBackColor
        textCol1.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        textCol1.TextBox.Font = Me.Grid_Yoyaku.Font
        textCol1.ReadOnly = True
        tableStyle.GridColumnStyles.Add(textCol1)
        Dim textCol2 As DataGridTextAlignColumn = New DataGridTextAlignColumn()
        textCol2.HeaderText = LOCAL_MSG(2)
        textCol2.MappingName = "書名"
        textCol2.Width = 300
        textCol2.NullText = ""
        textCol2.Alignment = HorizontalAlignment.Center
        textCol2.TextAlign = HorizontalAlignment.Left
        textCol2.TextBox.BackColor = Me.Grid_Yoyaku.SelectionBackColor
        textCol2.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        textCol2.TextBox.Font = Me.Grid_Yoyaku.Font
        textCol2.ReadOnly = True
        tableStyle.GridColumnStyles.Add(textCol2)

        Dim textCol6 As DataGridTextAlignColumn = New DataGridTextAlignColumn()
        textCol6.HeaderText = LOCAL_MSG(6)
        textCol6.MappingName = "利用者氏名"
        textCol6.Width = 150
        textCol6.NullText = ""
        textCol6.Alignment = HorizontalAlignment.Center
        textCol6.TextAlign = HorizontalAlignment.Left
        textCol6.TextBox.BackColor = Me.Grid_Yoyaku.SelectionBackColor
        textCol6.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        textCol6.TextBox.Font = Me.Grid_Yoyaku.Font
        textCol6.ReadOnly = True
        tableStyle.GridColumnStyles.Add(textCol6)

        Dim textCol7 As DataGridTextAlignColumn = New DataGridTextAlignColumn()
        textCol7.HeaderText = LOCAL_MSG(7)
        textCol7.MappingName = "利用者"
        textCol7.Width = 140
        textCol7.NullText = ""
        textCol7.Alignment = HorizontalAlignment.Center
        textCol7.TextAlign = HorizontalAlignment.Left

        textCol7.TextBox.BackColor = Me.Grid_Yoyaku.SelectionBackColor
        textCol7.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        textCol7.TextBox.Font = Me.Grid_Yoyaku.Font
        textCol7.ReadOnly = True
        tableStyle.GridColumnStyles.Add(textCol7)

        ' The cancel column uses the image column type, not the text one used for the other
        ' columns.
        Dim textCol8 As DataGridImageTextBoxColumn = New DataGridImageTextBoxColumn()
        textCol8.HeaderText = LOCAL_MSG(8)
        textCol8.MappingName = "取消"
        textCol8.Width = 60
        textCol8.ReadOnly = True
        tableStyle.GridColumnStyles.Add(textCol8)

        tableStyle.AlternatingBackColor = Color.Lavender
        tableStyle.GridLineColor = Color.SlateGray
        Grid_Yoyaku.TableStyles.Add(tableStyle)
        Grid_Yoyaku.DataSource = tblYoyaku
        Grid_Yoyaku.CaptionVisible = True
        Grid_Yoyaku.ParentRowsVisible = False
        Grid_Yoyaku.GridLineColor = System.Drawing.Color.SlateGray
        Grid_Yoyaku.TableStyles(0).RowHeaderWidth = 50
        Grid_Yoyaku.TableStyles(0).AllowSorting = False
        Grid_Yoyaku.PreferredRowHeight = 15
        Grid_Yoyaku.CaptionVisible = True

        ' A DataTable bound as a data source is shown through its DataView. Turning off AllowNew
        ' and AllowDelete on that view stops the grid from adding or deleting rows, while code can
        ' still change tblYoyaku directly.
        Dim myCurrencyManager As CurrencyManager = CType(Me.BindingContext(Grid_Yoyaku.DataSource), CurrencyManager)
        Dim dv As DataView = CType(myCurrencyManager.List, DataView)

        dv.AllowNew = False

        dv.AllowDelete = False

    End Sub

    ''' <summary>
    ''' Builds the ranking grid. tblRank and tblRank_Print are cleared and given identical
    ''' five-column schemas, so rows can be copied between them by position. Every call drops any
    ''' ranking data already loaded.
    ''' </summary>
    Private Sub CreateStyle1()

        Dim tableStyle As DataGridTableStyle = New DataGridTableStyle()

        tableStyle.PreferredRowHeight = 24
        tableStyle.RowHeadersVisible = True
        tableStyle.AllowSorting = False

        tblRank.Clear()
        tblRank.Columns.Clear()
        tblRank.Columns.Add(New DataColumn("順位_A", GetType(Int64)))
        tblRank.Columns.Add(New DataColumn("冊数_A", GetType(Int64)))
        tblRank.Columns.Add(New DataColumn("ID", GetType(Int64)))
        tblRank.Columns.Add(New DataColumn("書名", GetType(String)))
        tblRank.Columns.Add(New DataColumn("請求番号", GetType(String)))

        tblRank_Print.Clear()
        tblRank_Print.Columns.Clear()
        tblRank_Print.Columns.Add(New DataColumn("順位_A", GetType(Int64)))
        tblRank_Print.Columns.Add(New DataColumn("冊数_A", GetType(Int64)))
        tblRank_Print.Columns.Add(New DataColumn("ID", GetType(Int64)))
        tblRank_Print.Columns.Add(New DataColumn("書名", GetType(String)))
        tblRank_Print.Columns.Add(New DataColumn("請求番号", GetType(String)))

        Dim textCol1 As DataGridTextAlignColumn = New DataGridTextAlignColumn()
        textCol1.HeaderText = "順位"
        textCol1.MappingName = "順位_A"
        textCol1.Width = 50
        textCol1.NullText = ""
        textCol1.Alignment = HorizontalAlignment.Center
        textCol1.TextAlign = HorizontalAlignment.Center
        textCol1.TextBox.BackColor = Me.Grid_Yoyaku.SelectionBackColor
        textCol1.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        ' Fonts come from DG_Ranking, but the edit box colours use Grid_Yoyaku's selection colour.
        textCol1.TextBox.Font = Me.DG_Ranking.Font
        textCol1.ReadOnly = True
        tableStyle.GridColumnStyles.Add(textCol1)

        Dim textCol2 As DataGridTextAlignColumn = New DataGridTextAlignColumn()
        textCol2.HeaderText = "冊数"
        textCol2.MappingName = "冊数_A"
        textCol2.Width = 50
        textCol2.NullText = ""
        textCol2.Alignment = HorizontalAlignment.Center
        textCol2.TextAlign = HorizontalAlignment.Center
        textCol2.TextBox.BackColor = Me.Grid_Yoyaku.SelectionBackColor
        textCol2.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        textCol2.TextBox.Font = Me.DG_Ranking.Font
        textCol2.ReadOnly = True
        tableStyle.GridColumnStyles.Add(textCol2)

        Dim textCol3 As DataGridTextAlignColumn = New DataGridTextAlignColumn()
        textCol3.HeaderText = "書誌番号"
        textCol3.MappingName = "ID"
        textCol3.Width = 80
        textCol3.NullText = ""
        textCol3.Alignment = HorizontalAlignment.Center
        textCol3.TextAlign = HorizontalAlignment.Center
        textCol3.TextBox.BackColor = Me.Grid_Yoyaku.SelectionBackColor
        textCol3.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        textCol3.TextBox.Font = Me.DG_Ranking.Font
        textCol3.ReadOnly = True
        tableStyle.GridColumnStyles.Add(textCol3)

        Dim textCol4 As DataGridTextAlignColumn = New DataGridTextAlignColumn()
        textCol4.HeaderText = "書名"
        textCol4.MappingName = "書名"
        textCol4.Width = 200
        textCol4.NullText = ""
        textCol4.Alignment = HorizontalAlignment.Center
        textCol4.TextAlign = HorizontalAlignment.Center
        textCol4.TextBox.BackColor = Me.Grid_Yoyaku.SelectionBackColor
        textCol4.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        textCol4.TextBox.Font = Me.DG_Ranking.Font
        textCol4.ReadOnly = True
        tableStyle.GridColumnStyles.Add(textCol4)


        Dim textCol5 As DataGridTextAlignColumn = New DataGridTextAlignColumn()
        textCol5.HeaderText = "請求番号"
        textCol5.MappingName = "請求番号"
        textCol5.Width = 100
        textCol5.NullText = ""
        textCol5.Alignment = HorizontalAlignment.Center
        textCol5.TextAlign = HorizontalAlignment.Center
        textCol5.TextBox.BackColor = Me.Grid_Yoyaku.SelectionBackColor
        textCol5.TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        textCol5.TextBox.Font = Me.DG_Ranking.Font
        textCol5.ReadOnly = True
        tableStyle.GridColumnStyles.Add(textCol5)


        tableStyle.AlternatingBackColor = Color.SandyBrown
        tableStyle.GridLineColor = Color.SlateGray
        DG_Ranking.TableStyles.Add(tableStyle)
        DG_Ranking.DataSource = tblRank
        DG_Ranking.CaptionVisible = True
        DG_Ranking.ParentRowsVisible = False
        DG_Ranking.GridLineColor = System.Drawing.Color.SlateGray
        DG_Ranking.TableStyles(0).RowHeaderWidth = 50
        DG_Ranking.TableStyles(0).AllowSorting = False
        DG_Ranking.PreferredRowHeight = 15
        DG_Ranking.CaptionVisible = True

        ' As with the reservation grid, the bound view is locked so users cannot add or delete
        ' ranking rows.
        Dim myCurrencyManager As CurrencyManager = CType(Me.BindingContext(DG_Ranking.DataSource), CurrencyManager)
        Dim dv As DataView = CType(myCurrencyManager.List, DataView)

        dv.AllowNew = False

        dv.AllowDelete = False

    End Sub

    ''' <summary>
    ''' Reads the school name and the reservation hold limit from the basic-information table.
    ''' ISNULL gives a limit of 7 when none is stored.
    ''' </summary>
    Private Sub Label()

        Dim sqlStr As String
        sqlStr = "SELECT 学校名, "
        sqlStr = sqlStr & "ISNULL(Ｔ＿基本情報.予約保管期限,7)AS 予約保管期限 "
        sqlStr = sqlStr & "FROM T＿基本情報 "

        oConn.ConnectionString = Connection

        oCommand.Connection = oConn
        oCommand.CommandText = sqlStr
        oConn.Open()

        oDataReader = oCommand.ExecuteReader()

        While oDataReader.Read()
            '学校取得
            Me.Gakkou.Text = oDataReader("学校名").ToString
            ' The stored limit counts the reservation day itself, so one is subtracted to get the
            ' days to add. A limit of 7 gives 6, and any limit above 99 gives 99. If several rows
            ' come back, the last one read wins.
            If oDataReader("予約保管期限") > 99 Then
                YoyakuK = 99
            Else
                YoyakuK = CInt(oDataReader("予約保管期限")) - 1
            End If
        End While

        ' Closing the reader before the connection lets the shared oConn and oCommand be reused by
        ' the next query.
        If Not oDataReader Is Nothing Then
            oDataReader.Close()
        End If
        If Not oConn Is Nothing Then
            oConn.Close()
        End If

    End Sub


End Class

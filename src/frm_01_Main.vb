Option Explicit On

Imports System.IO


Public Class frm_01_Main

    ''' <summary>
    ''' Only the value 0 selects the elementary path in Local_Msg_Set and MenuButton2_Click; any
    ''' other value from the Mode element takes the other path.
    ''' </summary>
    Private School_Mode As Integer '//  0:小学校  1:中・高

    ''' <summary>
    ''' Filled from the UseMstDir element by the constructor and by Load, and passed to GetBaseinfo
    ''' by CreateBaseInfo, so it must be read before CreateBaseInfo runs.
    ''' </summary>
    Public Strubg As String 'SpJrConfig.xml から読み込んだマスタ格納先のパスを格納する


    '-----------------------------------------------------
    '//  機能名      :  SpJrConfig.xml設定情報取得処理
    '//  処理概要    :  SpJrConfig.xml設定情報取得処理
    '//  作成日      :  20020509
    '-----------------------------------------------------

    Sub New()
        ' Field initializers such as School run after MyBase.New, so the config path is already
        ' set when the XML check below uses it.
        MyBase.New()

        '// この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        '// InitializeComponent() 呼び出しの後で初期化を追加します。

        Dim intFile As Integer '
        Dim strKey As String   '
        'Xmlファイル読込
        If System.IO.File.Exists(School) Then
            ' intFile is assigned here but is not read anywhere in the shown code.
            intFile = 1
            Dim reader As System.Xml.XmlTextReader
            reader = New System.Xml.XmlTextReader(School)
            ' With no resolver, external entities or DTDs named in the XML are not fetched while
            ' reading.
            reader.XmlResolver = Nothing
            ' Every node is visited and matched by LocalName; ReadString returns the element's
            ' text, and CInt throws on a non-numeric value, which is not caught here and would
            ' stop the form from being built.
            Do While reader.Read
                strKey = reader.LocalName
                If strKey = "Mode" Then
                    School_Mode = CInt(reader.ReadString)
                End If
                If reader.LocalName = "UseMstDir" Then
                    Strubg = reader.ReadString
                End If
                If reader.LocalName = "RentReturn" Then
                    RentReturn = reader.ReadString       '//  借りる返す取得
                End If
                If reader.LocalName = "Flg_Jisseki" Then
                    Jisseki = CInt(reader.ReadString)
                End If
                If reader.LocalName = "Flg_Jisseki2" Then
                    Jisseki2 = CInt(reader.ReadString)
                End If
                If reader.LocalName = "Flg_Wor" Then
                    If reader.ReadString = "0" Then
                        ' Only the text "0" disables MenuButton5; any other value leaves the
                        ' button as the designer set it.
                        MenuButton5.Enabled = False
                    End If
                End If
            Loop
            reader.Close()
        End If
        ' Runs after the XML loop so that Strubg already holds the master folder path when base
        ' info is loaded.
        CreateBaseInfo()
    End Sub

    '//2005/8/19カナです入力後エンターしかNextコントロールに行けないという問題があったため修正
    Private RentReturn As Integer '//  借りる返す追加 定義


    Private Jisseki As Integer
    Private Jisseki2 As Integer
    Private RentReturn_indication As Integer
    ''' <summary>
    ''' The config file is always looked up in the application's startup folder; if it is missing,
    ''' all flags keep their default of 0.
    ''' </summary>
    Private School As String = Application.StartupPath & "\SpJrConfig.xml"
    Public OwnerFormName As String '//  メニュー選択時の遷移先フォーム名称

    '2005/08/17コメント
    Private ImagePath As String
    Private ImagePath2 As String
    Private ImagePath3 As String

    ''' <summary>
    ''' Number of days added to today when Load computes the month and day shown in lbl_02 and
    ''' lbl_04; it is 0 when the column is NULL.
    ''' </summary>
    Dim Maxkasidasikikan_Seito As Integer = 0 '//  生徒の最大貸し出し期間を保持する変数

    Private Connection As String
    Private Connection_Kanendo As String '2013.11.04 ADD

    '2005/09/06追加
    Private VerticalScrollBarWidth As Integer


    Private STR_DATES_RENTAL As String ' 2005/09/20 追加 [貸出]期間
    Private STR_DATES_RETURN As String ' 2005/09/20 追加 [返却]期間

    Private T_LibraryMessage As String = ""

    Private mode As System.Drawing.Drawing2D.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Horizontal
    ''' <summary>
    ''' Held only through the UseMstDir property in the shown code; the XML reading fills Strubg,
    ''' not this structure.
    ''' </summary>
    Private SpJrConfig As Type_SpJrConfig
#Region "  SpJrConfig.xml ファイルの内容を保持するための構造体"
    Public Structure Type_SpJrConfig
        Public Mode As Long
        Public Flg_RentReturn As Long
        Public Rireki As Long
        Public Flg_Print As Long
        Public Flg_Yoyaku As Long
        Public Flg_Jisseki As Long
        Public Flg_BookName As Long
        Public Flg_YmdRep As Long
        Public Flg_Cancel As Long
        Public Flg_StudentID As Long
        Public PenColor As Long
        Public Img_OK_On As Long
        Public ConfigPass As String
        Public UseMstDir As String
    End Structure
#End Region

    '=====================================================共通構造体=====================================================================
    Private Shared _Instance As frm_01_Main 'このフォームのインスタンス
    ''' <summary>
    ''' Lazily creates a new form when none exists or the stored one was disposed, so callers always
    ''' get a usable instance; CreateBaseInfo and Load overwrite it with Me.
    ''' </summary>
    Public Shared Property Instance() As frm_01_Main
        Get
            If _Instance Is Nothing OrElse _Instance.IsDisposed Then
                _Instance = New frm_01_Main
            End If
            Return _Instance
        End Get
        Set(ByVal Value As frm_01_Main)
            _Instance = Value
        End Set
    End Property

    Private m_gBaseInfo As BaseInfo         '//  基本情報構造体
    'XMLのプロパティ
    Public Property UseMstDir() As String
        Get
            ' Reads and writes the structure field, which is separate from Strubg.
            Return SpJrConfig.UseMstDir
        End Get
        Set(ByVal Value As String)
            SpJrConfig.UseMstDir = Value
        End Set
    End Property

    Private m_gBaseInfo3 As BaseInfo

    Public Sub CreateBaseInfo()
        ' Registers this form as the shared instance before base info is loaded.
        Instance = Me
        '基本情報取得
        Dim oCommon As New clsCommon
        ' m_gBaseInfo is filled here from the master folder path and is later passed to the rental
        ' and history forms.
        Call oCommon.GetBaseinfo(m_gBaseInfo, Strubg)   '//  SpJrConfig.xmlから読んだマスタ格納先のパス

    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Conn2 As New SqlClient.SqlConnection
        Dim SpJrCmnd As New SqlClient.SqlCommand
        Dim Conn As New SqlClient.SqlConnection
        Me.WindowState = FormWindowState.Normal
        Instance = Me
        ' Connection is set here and used by GetLibraryMessage, so that function needs Load to
        ' have run first.
        Connection = main.MC.Str.GetServerConnection

        '2005/09/22追加
        Dim IntFile As Integer
        Dim strKey As String
        'Xmlファイル読込
        If System.IO.File.Exists(School) Then
            '２００５／０９／２６追加
            Dim reader As System.Xml.XmlTextReader = New System.Xml.XmlTextReader(School)
            reader.XmlResolver = Nothing
            ' Repeats the constructor's XML reading on every Load and also reads Img_OK_On, which
            ' the constructor skips.
            Do While reader.Read
                strKey = reader.LocalName
                If strKey = "Mode" Then
                    School_Mode = CInt(reader.ReadString)
                End If
                If reader.LocalName = "UseMstDir" Then
                    Strubg = reader.ReadString
                End If
                If reader.LocalName = "RentReturn" Then
                    RentReturn = reader.ReadString       '//  借りる返す取得
                End If
                If reader.LocalName = "Flg_Jisseki" Then
                    Jisseki = CInt(reader.ReadString)
                End If
                If reader.LocalName = "Flg_Jisseki2" Then
                    Jisseki2 = CInt(reader.ReadString)
                End If
                '//電子版
                If reader.LocalName = "Flg_Wor" Then
                    If reader.ReadString = "0" Then
                        Me.MenuButton5.Enabled = False
                    End If
                End If
                If reader.LocalName = "Img_OK_On" Then           '//  2007.01.25
                    ' The Img_OK_On text is stored as an integer through implicit conversion.
                    RentReturn_indication = reader.ReadString    '//  借りる返す取得
                End If
            Loop
            reader.Close()
        End If
        ' A flag of 0, including the default when the file or element is missing, disables the
        ' matching button: RentReturn for MenuButton1, Flg_Jisseki for MenuButton3, Flg_Jisseki2
        ' for MenuButton4.
        If RentReturn = 0 Then
            Me.MenuButton1.Enabled = False
        End If
        If Jisseki = 0 Then
            Me.MenuButton3.Enabled = False
        End If
        If Jisseki2 = 0 Then
            Me.MenuButton4.Enabled = False
        End If
        '2005/08/17
        '今日の日時を取得し表示する
        '追加
        '///サーバー版対応
        Dim strSQL As String = ("SELECT * FROM Ｔ＿基本情報")
        ' Any failure here, such as an unreachable server or a missing table, shows the setup
        ' message and ends the application.
        Try
            Dim dr As SqlClient.SqlDataReader
            Dim sql As SqlClient.SqlCommand
            '//  ２００５／０９／２６追加
            conn2.ConnectionString = main.MC.Str.GetServerConnection
            sql = conn2.CreateCommand()
            sql.CommandText = strSQL
            conn2.Open()
            dr = sql.ExecuteReader()
            ' Only the first row of the table is used.
            If dr.HasRows Then
                dr.Read()

                '////2006/01//////////////////////////////////////////
                If Len(dr("学校名")) > 0 Then
                    Me.lbl_00.Text = dr("学校名")
                End If
                '///////////////////////////////////////////////////
                If dr("個人貸出期間(生徒）") Is DBNull.Value Then
                    Maxkasidasikikan_Seito = 0
                Else
                    Maxkasidasikikan_Seito = dr("個人貸出期間(生徒）")
                End If

                ' Example: with a 14-day loan period and today 25 March, the date becomes 8 April,
                ' giving lbl_02 "4" and lbl_04 "9" because of the +1; Local_Msg_Set, called later
                ' in Load, sets both labels again from today's date.
                Me.lbl_02.Text = CStr(DateAdd(DateInterval.Day, Maxkasidasikikan_Seito, Now).Month)
                Me.lbl_04.Text = CStr(DateAdd(DateInterval.Day, Maxkasidasikikan_Seito, Now).Day + 1)
            End If
            If Not (dr Is Nothing) Then
                dr.Close()
            End If
            If Not (conn2 Is Nothing) Then
                conn2.Close()
            End If
        Catch ex As Exception
            MsgBox("環境設定を行ってください。")
            If Not (conn2 Is Nothing) Then
                conn2.Close()
            End If
            If conn2.State <> ConnectionState.Closed Then
                conn2.Close()
            End If
            ' Exit Sub after Application.Exit stops the rest of Load, so the labels and images
            ' below are not set.
            Application.Exit()
            Exit Sub
        Finally
            If conn2.State <> ConnectionState.Closed Then
                conn2.Close()
            End If
        End Try
        If Not conn2 Is Nothing Then
            conn2.Close()
        End If
        Me.lbl_23.Text = ""
        ' Needs Connection, which was set at the start of Load.
        Me.lbl_23.Text = GetLibraryMessage()
        Call Local_Msg_Set()
        ' Shows the assembly's product version.
        Me.txt_SPJr_Version.Text = Application.ProductVersion()

    End Sub
    '追加
    Public Function GetLibraryMessage() As String
        Dim SpJrDR As SqlClient.SqlDataReader = Nothing
        Dim SpJrCmnd As New SqlClient.SqlCommand

        Dim Conn As New SqlClient.SqlConnection
        GetLibraryMessage = ""

        Dim T_Text As String = ""
        Dim sql As String

        'データベースを検索しメッセージを取り出し連結
        sql = "SELECT メッセージ "
        sql = sql & "FROM Ｔ＿メッセージ "
        sql = sql & "WHERE ID=2 "
        sql = sql & "ORDER BY 生徒番号 ASC "

        Try
            Conn.ConnectionString = Connection
            SpJrCmnd.Connection = Conn
            SpJrCmnd.CommandText = sql
            Conn.Open()
            SpJrDR = SpJrCmnd.ExecuteReader()
            ' The Finally block still closes the reader and connection on this early return.
            If SpJrDR.HasRows = False Then
                Return ""
            End If

            Do While SpJrDR.Read

                If T_Text.Trim.Length > 0 Then
                    T_Text = T_Text & ""
                End If
                ' A NULL メッセージ would make CStr throw, which the Catch turns into an empty result
                ' and drops any text gathered so far.
                T_Text = T_Text & CStr(SpJrDR("メッセージ")).ToString


            Loop

        Catch ex As Exception
            Return ""
        Finally
            If Not (SpJrDR Is Nothing) Then SpJrDR.Close()
            If Not (Conn Is Nothing) Then
                Conn.Close()
            End If
        End Try

        Return T_Text
    End Function
    '追加

    'ラベルに月日を表示する
    Private Sub Local_Msg_Set()

        ' Today's month and day go into the labels; the month text is then matched against 1 to 12
        ' below, so exactly one case always sets ImagePath2.
        Me.lbl_02.Text = CStr(Now.Month)
        Me.lbl_04.Text = CStr(Now.Day)

        ' Takes the first character of the local weekday name, for example the single kanji for
        ' the day in a Japanese locale.
        Me.lbl_07.Text = Mid(WeekdayName(Weekday(Now)), 1, 1)
        ImagePath = Application.StartupPath & "\Images\"
        '2005/09/20追加　学校設定判定
        If School_Mode = 0 Then '//  小学校
            ' The label text is compared with integer cases through implicit conversion; each
            ' month chooses its own image file and description text.
            Select Case Me.lbl_02.Text
                Case 4
                    ImagePath2 = ImagePath & "04アカトサカヒヨコ.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　アカトサカヒヨコ" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　あたまのあかい「とさか」。"
                Case 5
                    ImagePath2 = ImagePath & "05アカレンガー.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　アカレンガー" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　おおきいけど、やさしい。"
                Case 6
                    ImagePath2 = ImagePath & "06アルキメンタイ.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　アルキメンタイ" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　「めんたいこ」みたいだけど、たべれない。"
                Case 7
                    ImagePath2 = ImagePath & "07イエロースターソーセージ.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　イエロースターソーセージ" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　しっぽのほしがめじるし。"
                Case 8
                    ImagePath2 = ImagePath & "08イエローポイントアカクジラ.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　イエローポイントアカクジラ" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　おなかのもようがめじるし。"
                Case 9
                    ImagePath2 = ImagePath & "09インペリアルドデカクワガタ.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　インペリアルドデカクワガタ" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　かぶとむしより、つよい。"
                Case 10
                    ImagePath2 = ImagePath & "10ウサカメノハシ.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　ウサカメノハシ" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　みみがうさぎみたい。"
                Case 11
                    ImagePath2 = ImagePath & "11オオミミダンゴムシ.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　オオミミダンゴムシ" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　おおきなみみ。"
                Case 12
                    ImagePath2 = ImagePath & "12ジベタドラゴン.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　ジベタドラゴン" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　カバみたいだけどそらをとべる。"
                Case 1
                    ImagePath2 = ImagePath & "01トロピカルデコキン.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　トロピカルデコキン" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　水がだいすき。"
                Case 2
                    ImagePath2 = ImagePath & "02バーニンググリーンオタマ.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　バーニンググリーンオタマ" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　ずつきがとくい。"
                Case 3
                    ImagePath2 = ImagePath & "03マグネットタヌキ.bmp"
                    Me.lbl_24.Text = "　　（こんげつのモンスター）" & vbCrLf & vbCrLf & "「なまえ」" & vbCrLf & "　マグネットタヌキ" & vbCrLf & vbCrLf & "「とくちょう」" & vbCrLf & "　あかくとがったみみ。"
            End Select
            Dim FS1 As System.IO.FileStream
            Dim FS2 As System.IO.FileStream
            '//  初期画面の上部の画像
            FS1 = New System.IO.FileStream(ImagePath & "wellcome2.bmp", IO.FileMode.Open)
            '//  初期画面のモンスター画像
            FS2 = New System.IO.FileStream(ImagePath2, IO.FileMode.Open)
            ' The streams open with FileMode.Open, so a missing image file throws here, and
            ' nothing in Local_Msg_Set catches it.
            Pic1.Image = LoadImageCopy(FS1)
            Pic2.Image = LoadImageCopy(FS2)
            ' Closing is possible right after loading because LoadImageCopy returns an independent
            ' bitmap.
            FS1.Close()
            FS2.Close()
            Me.lbl_01.Text = "きょうは"
            Me.lbl_03.Text = "がつ"
            Me.lbl_05.Text = "にち"
            Me.lbl_15.Text = "ようび"
            Me.lbl_22.Text = "としょかんからのおしらせ"
            Me.MenuButton1.Text = "本をかりる・本をかえす"
            Me.MenuButton2.Text = "本をさがす"
            Me.MenuButton3.Text = "よんだ本をしらべる"
            Me.MenuButton4.Text = "本のかしだしをしらべる"
            Me.MenuButton5.Text = "せかいりょこう"
            Me.MenuButton6.Text = "おわり"
        Else
            Dim FS1 As System.IO.FileStream
            Dim FS2 As System.IO.FileStream
            FS1 = New System.IO.FileStream(ImagePath & "wellcome.bmp", IO.FileMode.Open)
            FS2 = New System.IO.FileStream(ImagePath & "Medaka.bmp", IO.FileMode.Open)
            Pic1.Image = LoadImageCopy(FS1)
            Pic2.Image = LoadImageCopy(FS2)
            FS1.Close()
            FS2.Close()
            Me.lbl_01.Text = "今日は"
            Me.lbl_03.Text = "月"
            Me.lbl_05.Text = "日"
            Me.lbl_22.Text = "図書館からのお知らせ"
            Me.lbl_15.Text = "曜日"
            ' The string "false" converts implicitly to the Boolean False, hiding the description
            ' label outside elementary mode.
            Me.lbl_24.Visible = "false"
            Me.MenuButton1.Text = "借りる・返す"
            Me.MenuButton2.Text = "探す"
            Me.MenuButton3.Text = "個人実績照会"
            Me.MenuButton4.Text = "本の実績照会"
            Me.MenuButton5.Text = "個人利用実績（世界冒険旅行）"
            Me.MenuButton6.Text = "終了"
        End If

    End Sub
    ''' <summary>
    ''' Image.FromStream needs its stream to stay open for the image's lifetime; copying into a new
    ''' Bitmap and disposing the original lets the caller close the file and avoids keeping it
    ''' locked.
    ''' </summary>
    Private Function LoadImageCopy(ByVal fs As System.IO.Stream) As System.Drawing.Image
        Using img As System.Drawing.Image = System.Drawing.Image.FromStream(fs)
            Return New System.Drawing.Bitmap(img)
        End Using
    End Function
    Private Sub MenuButton6_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Application.Exit()

    End Sub



    ''' <summary>
    ''' Elementary mode opens Form1 and other modes open frm_14_Search, both as children of this
    ''' form's MDI parent.
    ''' </summary>
    Private Sub MenuButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuButton2.Click
        '//学校モードで変わる
        If School_Mode = 0 Then '//  小学校
            Dim ifrm2 As Form1 = New Form1
            ifrm2.MdiParent = Me.ParentForm      '//  表示場所を決定
            ifrm2.Show()

        Else
            Dim ifrm14 As frm_14_Search = New frm_14_Search
            ifrm14.MdiParent = Me.ParentForm      '//  表示場所を決定
            ifrm14.Show()
        End If

    End Sub

    Private Sub MenuButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuButton3.Click

        '//個人実績2015.11パラメーター削除
        Dim ifrm25 As New frm_25_Kojinn
        ' Child forms use ParentForm as MDI parent, so this form itself is expected to sit inside
        ' an MDI container.
        ifrm25.MdiParent = Me.ParentForm
        ifrm25.WindowState = FormWindowState.Normal
        ifrm25.Show()
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
    End Sub


    Private Sub MenuButton4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuButton4.Click
        ' Passes the base info filled by CreateBaseInfo.
        Dim ifrm22 As New frm_22_Rireki(m_gBaseInfo)     '2005/09/20追加
        ifrm22.MdiParent = Me.ParentForm
        ifrm22.WindowState = FormWindowState.Normal
        ifrm22.Show()
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
    End Sub

    Private Sub MenuButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuButton1.Click
        ' Opens the rental form with no frm value set, unlike the txt_no path, which sets it.
        Dim ifrm21 As New frm_21_Rental(m_gBaseInfo)
        ifrm21.MdiParent = Me.ParentForm
        ifrm21.Show()
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
    End Sub


    Private Sub MenuButton5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuButton5.Click
        ' Opens the map form as a normal-sized MDI child.
        Dim ifrm05 As New frm_05_Map
        ifrm05.MdiParent = Me.ParentForm
        ifrm05.WindowState = FormWindowState.Normal
        ifrm05.Show()
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
    End Sub

    Private Sub MenuButton6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuButton6.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Forces the menu back to normal size whenever it is activated, so it is never left minimized
    ''' or maximized.
    ''' </summary>
    Private Sub frm_01_Main_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Me.WindowState = FormWindowState.Normal

    End Sub


    ''' <summary>
    ''' The gradient is painted first, and the title text is drawn over it.
    ''' </summary>
    Private Sub Form1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        '2005/09/07追加
        DrawForm(e.Graphics, mode)
        作成(e)
    End Sub


    Private Sub DrawForm(ByVal g As Graphics, ByVal mode As System.Drawing.Drawing2D.LinearGradientMode)
        '2005/09/07追加
        Try
            ' Any exception from building or using the brush is swallowed; LinearGradientBrush
            ' throws for an empty rectangle, as when the client area has zero size.
            Using b As New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, Color.SpringGreen, Color.White, mode)
                g.FillRectangle(b, Me.ClientRectangle)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Draws the welcome title twice: first in light gray offset by 6 pixels right and down, then
    ''' in blue, giving a shadow effect.
    ''' </summary>
    Private Sub 作成(ByVal e As System.Windows.Forms.PaintEventArgs)
        '2005/09/07追加

        Dim T_Text As String = "図書館へようこそ"
        Dim fontcolor As Color = Color.Blue
        Dim font As Font
        Dim brush_font As Brush
        Dim brush As Brush


        brush = New SolidBrush(Color.LightGray)
        brush_font = New SolidBrush(fontcolor)
        font = New Font("HG創英角ｺﾞｼｯｸUB", 55, _
                FontStyle.Regular, GraphicsUnit.Point, _
                CType(128, Byte))

        e.Graphics.DrawString(T_Text, font, brush, 181, 16)
        e.Graphics.DrawString(T_Text, font, brush_font, 175, 10)
        ' Font and brushes are created on every paint, so they are disposed here to release GDI
        ' resources.
        font.Dispose()
        brush.Dispose()
        brush_font.Dispose()
    End Sub

    ''' <summary>
    ''' Accepts only two codes: the bare 9-digit forms are first prefixed with "F", and any other
    ''' non-empty text is cleared.
    ''' </summary>
    Private Sub txt_no_Validated1(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_no.Validated
        '//   2005/08/26追加
        '//   2005/08/29変更
        '//   2005/09/02変更
        '//   2005/11/30変更
        If txt_no.Text = "" Then
            Exit Sub
        End If


        ' Example: "000000002" becomes "F000000002", which then passes the check below and selects
        ' the second case.
        If txt_no.Text = "000000001" Or txt_no.Text = "000000002" Then
            txt_no.Text = "F" & txt_no.Text
        End If
        If txt_no.Text = "F000000001" Or txt_no.Text = "F000000002" Then

        Else
            txt_no.Text = ""
            txt_no.Focus()
        End If

        ' Each case clears the box and opens a new rental form, setting frm to "kasidasi" or
        ' "henkyaku" before Show.
        Select Case txt_no.Text
            Case "F000000001"
                txt_no.Text = ""
                txt_no.Focus()
                Dim REQ_FORM21 As New frm_21_Rental(m_gBaseInfo)
                REQ_FORM21.frm = "kasidasi" '//   2005/09/02追加：
                REQ_FORM21.MdiParent = Me.ParentForm '//   表示場所を決定
                REQ_FORM21.WindowState = FormWindowState.Normal '//   表示状態を決定
                REQ_FORM21.Show() '//   フォームを表示
                Me.Cursor = System.Windows.Forms.Cursors.Arrow
            Case "F000000002"
                txt_no.Text = ""
                txt_no.Focus()
                ' Only this case shows the wait cursor before opening the form; both cases restore
                ' the arrow afterwards.
                Me.Cursor = Cursors.WaitCursor
                Dim REQ_FORM21 As New frm_21_Rental(m_gBaseInfo)
                REQ_FORM21.frm = "henkyaku"
                REQ_FORM21.MdiParent = Me.ParentForm '//   表示場所を決定
                REQ_FORM21.WindowState = FormWindowState.Normal '//   表示状態を決定
                REQ_FORM21.Show() '//   フォームを表示
                Me.Cursor = System.Windows.Forms.Cursors.Arrow
        End Select
    End Sub


    ''' <summary>
    ''' Enter moves focus to the next control, which makes txt_no fire Validated and run the code
    ''' check above.
    ''' </summary>
    Private Sub txt_no_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txt_no.KeyPress
        '//<Vv追加   20050804
        If (e.KeyChar = Chr(13)) Then
            SelectNextControl(Me.ActiveControl, True, True, True, True)
            ' Marking the key as handled stops the Enter character from reaching the text box.
            e.Handled = True
        End If
        '//>Vv追加   20050804
    End Sub
End Class

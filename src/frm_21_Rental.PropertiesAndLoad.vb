Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class frm_21_Rental
    Inherits System.Windows.Forms.Form

    '***** 個人情報表示改変 *****

    '***** キーコードサイズ検索切り分け *****

    '***** 関数その他保持関連 *****

    '***** 日付格納日時関連 *****

    '***** メッセージ関連 *****

    '***** DB接続関連 *****

    '***** タイマー関連 *****

    '***** 日時変更関連 *****

    '***** その他 *****

    Public Shared Property frm_21_RentalInstance() As frm_21_Rental
        Get
            ' Returns the form registered here by frm_KH_Load, which stores Me during its own
            ' load, so other code can reach the open rental screen through this shared field.
            Return _frm_21_Rental_Instance
        End Get
        Set(ByVal Value As frm_21_Rental)
            _frm_21_Rental_Instance = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this property runs the whole borrower lookup: it writes the code into txt_GuestCode,
    ''' loads the student details, rebuilds the rental history, shows that borrower's library
    ''' message and then moves focus to the book code box for the next scan.
    ''' </summary>
    Public Property txt_UserCodeText() As String
        Get
            Return txt_GuestCode.Text
        End Get
        Set(ByVal Value As String)
            txt_GuestCode.Text = Value
            ' All three lookups pass the text through CDbl, so text that is not numeric throws
            ' here, before the history or the message is refreshed.
            GetStudentInfo(CDbl(txt_GuestCode.Text))
            CreateRentalHistory(CDbl(txt_GuestCode.Text))
            U_LibraryMessage = ""
            ' The message is worked out again for the new borrower and copied into Mssage,
            ' replacing whatever notice the previous borrower left there.
            U_LibraryMessage = GetUserMessage(CDbl(Value), Nothing)
            Mssage.Text = ""
            Mssage.Text = U_LibraryMessage
            txt_BooksCode.Focus()
        End Set
    End Property

    ''' <summary>
    ''' Setting the department only stores it and copies it into SelectGakka; nothing on screen
    ''' changes until UketoriClass is set.
    ''' </summary>
    Public Property Uketorigakka() As String
        Get
            Return _Uketorigakka
        End Get
        Set(ByVal Value As String)
            _Uketorigakka = Value
            SelectGakka = Value
        End Set
    End Property

    ''' <summary>
    ''' The grade is stored the same way and copied into SelectGakunen without a refresh.
    ''' </summary>
    Public Property Uketorigakunen() As Integer
        Get
            Return _Uketorigakunen
        End Get
        Set(ByVal Value As Integer)
            _Uketorigakunen = Value
            SelectGakunen = Value
        End Set
    End Property

    ''' <summary>
    ''' Only this setter calls Update1, using the three Select values, so callers must set
    ''' Uketorigakka and Uketorigakunen before UketoriClass or Update1 runs with stale department or
    ''' grade values.
    ''' </summary>
    Public Property UketoriClass() As String
        Get
            Return _UketoriClass
        End Get
        Set(ByVal Value As String)
            _UketoriClass = Value
            SelectClass = Value
            Update1(SelectGakka, SelectGakunen, SelectClass)
        End Set
    End Property

    Public Property UBackColor() As System.Drawing.Color
        Get
            Return _UBackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _UBackColor = Value
            ' The new colour is applied to the form background at once through CColor.
            CColor(_UBackColor)
        End Set
    End Property

    Private Sub CColor(ByVal BackC As System.Drawing.Color)
        Me.BackColor = BackC
    End Sub

    ''' <summary>
    ''' frm_KH_Load reads this string to choose its start screen: "kasidasi" opens lending,
    ''' "henkyaku" opens returning and "" opens lending with a fresh library message; any other
    ''' value skips all three set-ups.
    ''' </summary>
    Public Property frm() As String
        Get
            Return frm_WK
        End Get
        Set(ByVal Value As String)
            frm_WK = Value
        End Set
    End Property

    '*************************************************************************************
    ' 関数名 ： clsInitialization
    ' 機能説明 ： 各種初期設定
    '
    ' 返り値 ： 無し
    ' 機能  ： 各種初期設定
    ' 備考  ：
    '  
    '*************************************************************************************
    Private Sub clsInitialization()
        'ClsReSql ｸﾗｽの宣言
        m_clsResql = New clsReSql

        'SQLとの接続
        m_oleConn = New SqlClient.SqlConnection
    End Sub

    Private Sub frm_KH_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '***** 個人情報表示改変 *****
        If m_gBaseInfo.BookStartNo <> 0 AndAlso m_gBaseInfo.BookEndNo <> 0 AndAlso m_gBaseInfo.StudentStartNo <> 0 AndAlso m_gBaseInfo.StudentEndNo <> 0 Then
            ' When all four book and student number ranges are nonzero, the combined code box is
            ' shown, and the separate borrower entry and search are locked; the book box stays
            ' enabled and in the tab order but cannot be typed into.
            Group_Code.Visible = True
            txt_GuestCode.ReadOnly = True
            txt_GuestCode.Enabled = False
            txt_GuestCode.TabStop = False
            btn_Search.Enabled = False
            txt_BooksCode.ReadOnly = True
            txt_BooksCode.Enabled = True
            txt_BooksCode.TabStop = True
        End If
        CreateNo() 'メニューバー　2007/03/09
        ' A ClearTime of 0 turns the auto-clear timer off; any other value becomes its interval in
        ' milliseconds, so 30000 clears after 30 seconds.
        If m_gBaseInfo.ClearTime = 0 Then
            Timer_Clear.Enabled = False
        Else
            Timer_Clear.Enabled = True
            Timer_Clear.Interval = m_gBaseInfo.ClearTime
        End If
        ' With KeyPreview on, each keystroke reaches the form's own key events before the focused
        ' control receives it.
        Me.KeyPreview = True
        frm_21_RentalInstance = Me
        lbl_Progress.Visible = False
        lbl_Progress.Text = "現在集計中です。" & vbNewLine & vbNewLine & "しばらくお待ちください。"
        ' These lines centre the progress label; for example, a form 800 wide with a label 200
        ' wide gives Left = (800 - 200) / 2 = 300.
        lbl_Progress.Left = (Me.Width - lbl_Progress.Width) / 2
        lbl_Progress.Top = (Me.Height - lbl_Progress.Height) / 2
        ' Backslashes become forward slashes, so a startup folder of C:\Lib gives C:/Lib/Images/.
        ImagePath = (Application.StartupPath & "\Images\").Replace("\", "/")
        VerticalScrollBarWidth = SystemInformation.VerticalScrollBarWidth
        btu_Torikesi.Enabled = False
        ' InitForm is 1 only while the default dates are written into the labels and pickers, and
        ' goes back to 0 at the end of that block.
        InitForm = 1
        ' The loan date is today; the return date is today plus the student loan period, so with a
        ' 14-day period a loan on the 1st is due on the 15th. STR_DATEW_RENTAL holds that return
        ' date in era form, not the loan date.
        STR_DATES_RENTAL = Format(Now, "yyyy/MM/dd") 'デフォルトのレンタル日付　(2012/04/23)co
        STR_DATEW_RENTAL = MC.Str.GetWareki(CDate(Format(DateAdd(DateInterval.Day, m_gBaseInfo.gIndiviRentalPeriod.IndRenPer_Stu, Now), "yyyy/MM/dd"))) 'デフォルトのレンタル日付　和暦表記
        lbl_Kasidasi.Text = STR_DATES_RENTAL & Format(Now, "(ddd)")
        ' The picker and Nitiji_K take the loan date from the label, and the picker's custom
        ' format shows the era form of that same date.
        dtp_Now.Value = CDate(lbl_Kasidasi.Text)
        dtp_Now.CustomFormat = MC.Str.GetWareki(dtp_Now.Value)
        Nitiji_K = dtp_Now.Value
        STR_DATES_RETURN = Format(DateAdd(DateInterval.Day, m_gBaseInfo.gIndiviRentalPeriod.IndRenPer_Stu, Now), "yyyy/MM/dd") 'デフォルトの返却予定日
        lbl_Yotei.Text = MC.Str.GetWareki(CDate(STR_DATES_RETURN)) & Format(CDate(STR_DATES_RETURN), "(ddd)") 'デフォルトの返却予定日　(2011/12/12)MOD
        dtp_HenkouYotei.Value = CDate(STR_DATES_RETURN)
        dtp_HenkouYotei.CustomFormat = MC.Str.GetWareki(dtp_HenkouYotei.Value)
        ' Nitiji_H keeps the default return date, which is also shown in lbl_Yotei in era form
        ' with its weekday.
        Nitiji_H = dtp_HenkouYotei.Value
        InitForm = 0
        no2.Enabled = False
        ' Today's loan and return counts are shown with thousands separators, so 1234 is displayed
        ' as 1,234.
        txt_Rental.Text = Format(m_clsResql.getRentalDataCount_Today(m_Connection, Nothing), "#,##0")
        txt_Return.Text = Format(getReturnDataCount(Nothing), "#,##0")
        '***** 直前取消　ボタン制御 *****
        If Flg_Cancel = 0 Then
            ' Flg_Cancel and Flg_YmdRep are filled by ReadXml from the settings file; a value of 0
            ' keeps the matching buttons disabled.
            btu_Torikesi.Enabled = False
        End If
        '***** 予定日変更 ボタン制御 *****
        If Flg_YmdRep = 0 Then
            btu_Henkou.Enabled = False
            Button1.Enabled = False
        End If
        '***** LABEL設定 *****
        If m_School_Mode = 0 Then
            ' An m_School_Mode of 0 gives hiragana wording for an elementary school, and any other
            ' value gives kanji wording, matching the two branches in LOCAL_MSG_Set.
            Me.Text = "かりる・かえす"
            lbl_Kasidasi_Etc.Text = "かりる日"
            lbl_Yotei_Etc.Text = "かえす日"
            lbl_Rental.Text = "かりたかず"
            lbl_Return.Text = "かえしたかず"
            Group_Riyousya.Text = "かりる人のばんごうをにゅうりょくしてください。"
            lbl_Riyousya.Text = "ばんごう"
            lbl_Gakunen_Etc.Text = "ねん"
            lbl_KojinKasidasi.Text = "かりたかず"
            lbl_KojinMihenkyaku.Text = "かりている"
            lbl_KojinEntai.Text = "かえしてない"
            lbl_KojinYoyaku.Text = "よやくのかず"
            Group_Siryou.Text = "本のばんごうをにゅうりょくしてください。"
            lbl_Siryou.Text = "ばんごう"
            btu_Kasidasi.Text = "かりる" & vbNewLine & "(F1)" 'グラフィック処理　2007/03/08
            btu_Henkyaku.Text = "かえす" & vbNewLine & "(F2)" 'グラフィック処理　2007/03/08
            btu_Yoyaku.Text = ""
            btu_Torikesi.Text = "とりけし" & vbNewLine & "(F4)" 'グラフィック処理　2007/03/08
            btu_Henkou.Text = "かえす日" & vbNewLine & "(F5)" 'グラフィック処理　2007/03/08
            btu_Class.Text = ""
            btu_Clear.Text = "クリア" & vbNewLine & "(F7)" 'グラフィック処理　2007/03/08
            btn_Rireki.Text = ""
            no2.Text = "-"
            btu_Close.Text = "おわり" & vbNewLine & "(F1 0)" 'グラフィック処理　2007/03/08
            lbl_Proc.Text = "本をかりる"
        Else
            Me.Text = "貸出返却"
            lbl_Kasidasi_Etc.Text = "貸出日"
            lbl_Yotei_Etc.Text = "返却日"
            lbl_Rental.Text = "本日貸出冊数"
            lbl_Return.Text = "本日返却冊数"
            Group_Riyousya.Text = "借りる人の番号を入力して下さい。"
            lbl_Riyousya.Text = "番　号"
            lbl_Gakunen_Etc.Text = "学年"
            lbl_KojinKasidasi.Text = "貸出冊数"
            lbl_KojinMihenkyaku.Text = "未返却冊数"
            lbl_KojinEntai.Text = "延滞冊数"
            lbl_KojinYoyaku.Text = "予約冊数"
            Group_Siryou.Text = "本の番号を入力してください。"
            lbl_Siryou.Text = "番　号"
            btu_Kasidasi.Text = "貸　出" & vbNewLine & "(F1)" 'グラフィック処理　2007/03/08
            btu_Henkyaku.Text = "返　却" & vbNewLine & "(F2)" 'グラフィック処理　2007/03/08
            btu_Yoyaku.Text = ""
            btu_Torikesi.Text = "直前取消" & vbNewLine & "(F4)" 'グラフィック処理　2007/03/08
            btu_Henkou.Text = "予定日変更" & vbNewLine & "(F5)" 'グラフィック処理　2007/03/08
            btu_Class.Text = ""
            btu_Clear.Text = "画面クリア" & vbNewLine & "(F7)" 'グラフィック処理　2007/03/08
            btn_Rireki.Text = ""
            no2.Text = "-"
            btu_Close.Text = "終　了" & vbNewLine & "(F1 0)" 'グラフィック処理　2007/03/08
            lbl_Proc.Text = "貸出"
        End If
        '***** DATATABLE、DataGrid 生成 *****
        CreateTable()
        ' The table and grid style are built before FormInfoClear, which runs once here and again
        ' inside whichever mode branch below is taken.
        CreateDGStyle()
        '
        FormInfoClear(True)
        If frm_WK = "kasidasi" Then
            ' Focusing a visible picker and sending Esc closes any calendar that is still dropped
            ' down; only then is the picker hidden.
            If dtp_HenkouYotei.Visible = True Then
                dtp_HenkouYotei.Focus()
                System.Windows.Forms.SendKeys.Send("{ESC}")
                dtp_HenkouYotei.Visible = False
            End If
            If dtp_Now.Visible = True Then
                dtp_Now.Focus()
                System.Windows.Forms.SendKeys.Send("{ESC}")
                dtp_Now.Visible = False
            End If
            Cls = 0
            ' Index 10 is the lending caption, so m_LOCAL_MSG must already be filled by
            ' LOCAL_MSG_Set before the form loads.
            lbl_Proc.Text = m_LOCAL_MSG(10)
            Color_Chenge()
            FormInfoClear(True)
            lbl_BookName.Text = ""
            lbl_Seikyu.Text = ""
            lbl_Simei.Text = ""
            lbl1.Text = "さんが"
            lbl_siryoumei.Text = ""
            lbl_action.Text = ""
            Mssage.Text = ""
            ' When the combined code box is shown, focus goes there; otherwise the borrower box is
            ' unlocked so that a borrower number can be typed.
            If Group_Code.Visible = True Then
                txt_AllCode.Focus()
                Mssage.BackColor = System.Drawing.Color.LightYellow
            Else
                txt_GuestCode.ReadOnly = False
                txt_GuestCode.Enabled = True
                txt_GuestCode.TabStop = True
                btn_Search.Enabled = True
                txt_GuestCode.Focus()
                Mssage.BackColor = System.Drawing.Color.LightYellow
            End If
            ' This shows the T_LibraryMessage that is already stored; only the "" branch
            ' recomputes it with GetLibraryMessage.
            Mssage.Text = T_LibraryMessage
            Chenge_Color(1)
        ElseIf frm_WK = "henkyaku" Then
            If dtp_HenkouYotei.Visible = True Then
                dtp_HenkouYotei.Focus()
                System.Windows.Forms.SendKeys.Send("{ESC}")
                dtp_HenkouYotei.Visible = False
            End If
            If dtp_Now.Visible = True Then
                dtp_Now.Focus()
                System.Windows.Forms.SendKeys.Send("{ESC}")
                dtp_Now.Visible = False
            End If
            Cls = 0
            ' Index 11 is the return caption.
            lbl_Proc.Text = m_LOCAL_MSG(11)
            Color_Chenge()
            FormInfoClear(True)
            lbl_BookName.Text = ""
            lbl_Seikyu.Text = ""
            lbl_Simei.Text = ""
            lbl1.Text = "さんが"
            lbl_siryoumei.Text = ""
            lbl_action.Text = ""
            Mssage.Text = ""
            If Group_Code.Visible = True Then
                txt_AllCode.Focus()
                Mssage.BackColor = System.Drawing.Color.LightYellow
            Else
                ' In return mode the borrower entry and search stay locked, and input goes
                ' straight to the book code box.
                txt_GuestCode.ReadOnly = True
                txt_GuestCode.Enabled = False
                txt_GuestCode.TabStop = False
                btn_Search.Enabled = False
                txt_BooksCode.Enabled = True
                txt_BooksCode.TabStop = True
                txt_BooksCode.Focus()
            End If
            Mssage.Text = T_LibraryMessage
            Chenge_Color(1)
        ElseIf frm_WK = "" Then
            If dtp_HenkouYotei.Visible = True Then
                dtp_HenkouYotei.Focus()
                System.Windows.Forms.SendKeys.Send("{ESC}")
                dtp_HenkouYotei.Visible = False
            End If
            If dtp_Now.Visible = True Then
                dtp_Now.Focus()
                System.Windows.Forms.SendKeys.Send("{ESC}")
                dtp_Now.Visible = False
            End If
            Cls = 0
            lbl_Proc.Text = m_LOCAL_MSG(10)
            Color_Chenge()
            FormInfoClear(True)
            lbl_BookName.Text = ""
            lbl_Seikyu.Text = ""
            lbl_Simei.Text = ""
            lbl1.Text = "さんが"
            lbl_siryoumei.Text = ""
            lbl_action.Text = ""
            Mssage.Text = ""
            If Group_Code.Visible = True Then
                txt_AllCode.Focus()
                Mssage.BackColor = System.Drawing.Color.LightYellow
            Else
                txt_GuestCode.ReadOnly = False
                txt_GuestCode.Enabled = True
                txt_GuestCode.TabStop = True
                btn_Search.Enabled = True
                txt_GuestCode.Focus()
                Mssage.BackColor = System.Drawing.Color.LightYellow
            End If
            T_LibraryMessage = GetLibraryMessage() '貸出・返却の目的から外れるメッセージを表示
            Mssage.Text = T_LibraryMessage
            Chenge_Color(1)
        End If

        '*****他館から予約分の貸出*****
        If m_bOthersBookNo1 = True Then
            ' A MaxLength of 20 is set when codes from other libraries are allowed for books or
            ' borrowers, or when the second code flag is set.
            txt_BooksCode.MaxLength = 20
            txt_AllCode.MaxLength = 20
        End If
        If m_bOthersGuestNo1 = True Then
            txt_GuestCode.MaxLength = 20
            txt_AllCode.MaxLength = 20
        End If

        '*****QRコードフラグを読み込む *****
        CD_FLG = MC.Ctr.GetCD_FLG()
        CD_FLG2 = MC.Ctr.GetCute_CD_FLG()

        If CD_FLG2 = True Then
            txt_BooksCode.MaxLength = 20
            txt_AllCode.MaxLength = 20
        End If
    End Sub

    ''' <summary>
    ''' This method copies the text of the Mode, UseMstDir, Flg_Cancel, Flg_YmdRep and Flg_Yayakumei
    ''' elements from the settings file into their fields. If the file is missing, those fields keep
    ''' their earlier values, but the connection strings are still set.
    ''' </summary>
    Private Sub ReadXml()
        Dim bRead As Boolean
        bRead = False
        Cls = 0
        TC = 0
        If File.Exists(School) Then
            Dim Read_Mode As Integer
            Dim str As String
            Read_Mode = 1
            Dim xmlTxtReader As New XmlTextReader(School)
            ' With no resolver, the reader does not fetch external entities or DTDs that the file
            ' refers to.
            xmlTxtReader.XmlResolver = Nothing
            With xmlTxtReader
                While (.Read())
                    str = .LocalName
                    If str = "Mode" Then
                        ' ReadString returns the element's text, and the assignment converts it to
                        ' the field's type; for example, <Mode>1</Mode> stores 1 and selects the
                        ' kanji wording.
                        m_School_Mode = .ReadString()
                    End If
                    If xmlTxtReader.LocalName = "UseMstDir" Then
                        m_Strubg = xmlTxtReader.ReadString
                    End If
                    If xmlTxtReader.LocalName = "Flg_Cancel" Then
                        Flg_Cancel = xmlTxtReader.ReadString
                    End If
                    If xmlTxtReader.LocalName = "Flg_YmdRep" Then
                        Flg_YmdRep = xmlTxtReader.ReadString
                    End If
                    If xmlTxtReader.LocalName = "Flg_Yayakumei" Then
                        Flg_Yayakumei = xmlTxtReader.ReadString
                    End If
                End While
            End With
            ' Closing the reader releases the settings file.
            xmlTxtReader.Close()
        End If
        ' The query methods copy m_Connection into Cn before they open it, so these strings must
        ' be set before any lookup runs.
        Cn.ConnectionString = MC.Str.GetServerConnection
        Cn2.ConnectionString = MC.Str.GetKanendoConnection
        m_Connection = Cn.ConnectionString
        m_Connection_Kanendo = Cn2.ConnectionString
    End Sub

End Class

' Runs the application's MDI parent window. Main starts it, and its Load handler maximizes it,
' registers it as the shared instance, trims the system menu, reads an optional XML settings file,
' fetches the connection string and disables every feature menu. Only then does it show the main
' child form. A shared property hands the running window to other code, and a status bar panel can
' be set from outside. A static check counts processes with the same name to detect a second
' running copy.
Imports System.Xml

Public Class frm_00_MDI
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Win32 menu flags and system-command identifiers for the user32 calls below; of these, only
    ''' SC_RESTORE and MF_BYCOMMAND are passed by the code in this class.
    ''' </summary>
    Public Const MF_GRAYED = &H1L
    Private Declare Function GetSystemMenu Lib "USER32.DLL" (ByVal hWnd As IntPtr, ByVal bRevert As Integer) As IntPtr
    Private Declare Function RemoveMenu Lib "USER32.DLL" (ByVal hMenu As IntPtr, ByVal nPosition As Integer, ByVal wFlags As Integer) As Integer
    Private Shared SC_CLOSE As Integer = &HF060
    Private Shared SC_SIZE As Integer = &HF000
    Private Shared SC_MAXIMIZE As Integer = &HF030
    Private Shared SC_RESTORE As Integer = &HF120
    Private Shared SC_MINIMIZE As Integer = &HF020
    Private Shared SC_MOVE As Integer = &HF010
    ''' <summary>
    ''' With MF_BYCOMMAND (zero), RemoveMenu reads its second argument as a command identifier
    ''' rather than a zero-based position.
    ''' </summary>
    Private Shared MF_BYCOMMAND As Integer = &H0

    ''' <summary>
    ''' WinForms needs a single-threaded apartment on the main thread, and Application.Run blocks
    ''' here until this window closes.
    ''' </summary>
    <System.STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New frm_00_MDI)
    End Sub

    'DB 接続文字列
    Private Connection As String
    'ID
    Private ID_WK As String

    ''' <summary>
    ''' Filled only from the Mode and UseMstDir elements of the XML settings file during Load; they
    ''' keep their defaults (0 and Nothing) when that file is absent.
    ''' </summary>
    Private School_Mode As Integer
    Private Strubg As String
    Private School As String

    Private Shared _Instance As frm_00_MDI
    Public Shared Property Instance() As frm_00_MDI
        Get
            ' Creates a new form lazily when none is registered or the registered one has been
            ' closed and disposed, so callers never get a disposed window.
            If _Instance Is Nothing OrElse _Instance.IsDisposed Then
                _Instance = New frm_00_MDI()
            End If
            Return _Instance
        End Get
        Set(ByVal value As frm_00_MDI)
            _Instance = value
        End Set
    End Property
    Public Property Panel3Text() As String
        Get
            Return Panel3.Text
        End Get
        Set(ByVal value As String)
            Panel3.Text = value
            ' Sizing the panel to its contents keeps long messages from being clipped, and Refresh
            ' repaints the status bar at once instead of waiting for the next paint cycle.
            Panel3.AutoSize = StatusBarPanelAutoSize.Contents
            SB_Main.Refresh()
        End Set
    End Property
    ''' <summary>
    ''' IDを保持
    ''' </summary>
    ''' <returns></returns>
    Public Property ID() As String
        Get
            Return Me.ID_WK
        End Get
        Set(ByVal Value As String)
            Me.ID_WK = Value
        End Set
    End Property

    ''' <summary>
    ''' 多重起動防止
    ''' </summary>
    Public Shared Function PrevInstance() As Boolean

        '今動いているプロセスを調べる
        Dim cProcess As String

        cProcess = System.Diagnostics.Process.GetCurrentProcess.ProcessName

        '同じ名前のプロセスを調べる
        If UBound(System.Diagnostics.Process.GetProcessesByName(cProcess)) > 0 Then

            ' GetProcessesByName includes this process, so UBound is the count minus one. With one
            ' copy running, the array has one element, UBound is 0 and the result is False; with a
            ' second copy, there are two elements, UBound is 1 and the result is True.
            PrevInstance = True
        Else
            PrevInstance = False
        End If
    End Function
    Private Sub frmMDI_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.WindowState = FormWindowState.Maximized
        ' Main creates this form without going through Instance, so without this line the Instance
        ' getter would build a second, separate MDI window.
        frm_00_MDI.Instance() = Me
        ' The child is attached to this parent now but is shown only at the end, after the menus
        ' have been disabled.
        Dim myChild As New frm_01_Main()
        myChild.MdiParent = Me
        myChild.WindowState = FormWindowState.Normal

        '最大化
        Dim sysMenu As IntPtr
        Dim ret As Integer
        Try
            ' Passing 0 as bRevert returns the window's own system menu for editing rather than
            ' resetting it; removing Restore leaves the maximized parent without that command.
            sysMenu = GetSystemMenu(Me.Handle, 0)

            ret = RemoveMenu(sysMenu, SC_RESTORE, MF_BYCOMMAND)     '最小化選択時の矩形表示
        Catch ex As TypeLoadException
            ' user32 exists only on Windows; elsewhere the system menu stays as it is.
        End Try


        Dim intWork As Integer
        Dim strWork As String
        If IO.File.Exists(School) Then
            intWork = 1
            Dim XMLtxtReader As XmlTextReader
            XMLtxtReader = New XmlTextReader(School)
            ' Clearing the resolver stops the reader from fetching external DTDs or entities that
            ' the file references.
            XMLtxtReader.XmlResolver = Nothing

            While XMLtxtReader.Read()
                Dim bbb As String = XMLtxtReader.LocalName
                If XMLtxtReader.LocalName = "Mode" Then
                    ' ReadString returns the element's text, and a non-numeric Mode value makes
                    ' CInt throw. When an element occurs more than once, the last one wins.
                    Me.School_Mode = CInt(XMLtxtReader.ReadString())
                End If
                If XMLtxtReader.LocalName = "UseMstDir" Then
                    Me.Strubg = XMLtxtReader.ReadString()
                End If
            End While

            XMLtxtReader.Close()
        End If

        '接続文字列の作成
        Me.Connection = Global.main.MC.Str.GetServerConnection()

        '一括で使用可\不可にする
        Call ButtonALLEnableFalse()

        myChild.Show()
    End Sub

    Private Sub mnuHelpVer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuHelpVer.Click
        Dim frm As New frm_Z9_Version
        frm.ShowDialog()
        ' A form shown with ShowDialog is hidden, not disposed, when it closes, so it is released
        ' here explicitly.
        frm.Dispose()

    End Sub
    ''' <summary>
    ''' ウィンドウズのリサイズ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frm_00_MDI_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize


    End Sub

#Region "ボタンの使用可、不可を設定"
    '-----------------------------------------------------------------------------------------------------
    ' プロシージャ名    : ボタンの使用可、不可を設定
    ' 機能              : ボタンの使用可、不可を設定する
    ' 返り値            : 
    ' 機能説明          : 
    '-----------------------------------------------------------------------------------------------------
    Private Sub ButtonALLEnableFalse()
        'プルダウンメニューを非アクティブにする
        Me.MenuItem1.Enabled = False '資料管理
        ' Disables the top-level feature menus together with their submenu items.
        ' ButtonALLEnableTrue sets the same items in the same order, so an item added to one list
        ' must also be added to the other.
        Me.MenuItem2.Enabled = False '発注
        Me.MenuItem3.Enabled = False '受入
        Me.MenuItem6.Enabled = False '検索＆予約
        Me.MenuItem8.Enabled = False '点検
        Me.MenuItem5.Enabled = False '廃棄
        Me.MenuItem7.Enabled = False '統計
        Me.MenuItem27.Enabled = False '貸出傾向分析
        Me.MenuItem28.Enabled = False '統計
        Me.MenuItem9.Enabled = False '貸出・履歴
        Me.MenuItem10.Enabled = False '貸出返却
        Me.MenuItem19.Enabled = False '履歴検索
        Me.MenuItem20.Enabled = False '未返資料の編集
        Me.MenuItem22.Enabled = False '未返却催促
        Me.MenuItem24.Enabled = False '個人貸出履歴
        Me.MenuItem17.Enabled = False 'メッセージ登録
        Me.MenuItem59.Enabled = False '利用者管理
        Me.MenuItem60.Enabled = False '名簿
        Me.MenuItem61.Enabled = False '新入生登録
        Me.MenuItem63.Enabled = False 'クラス替え
        Me.MenuItem37.Enabled = False '運用データ管理
        Me.MenuItem38.Enabled = False '基本情報の設定
        Me.MenuItem39.Enabled = False 'マスター管理
        Me.MenuItem43.Enabled = False 'データベースの最適化
        Me.MenuItem44.Enabled = False '保存&復元
        Me.MenuItem45.Enabled = False '書誌データ追録
        Me.MenuItem48.Enabled = False 'ID設定
    End Sub

    '-----------------------------------------------------------------------------------------------------
    ' プロシージャ名    : ボタンの使用可、不可を設定
    ' 機能              : ボタンの使用可、不可を設定する
    ' 返り値            : 
    ' 機能説明          : 
    '-----------------------------------------------------------------------------------------------------
    Private Sub ButtonALLEnableTrue()
        'プルダウンメニューをアクティブにする
        Me.MenuItem1.Enabled = True '資料管理
        ' Mirror of ButtonALLEnableFalse, re-enabling exactly the same menu items.
        Me.MenuItem2.Enabled = True '発注
        Me.MenuItem3.Enabled = True '受入
        Me.MenuItem6.Enabled = True '検索＆予約
        Me.MenuItem8.Enabled = True '点検
        Me.MenuItem5.Enabled = True '廃棄
        Me.MenuItem7.Enabled = True '統計
        Me.MenuItem27.Enabled = True '貸出傾向分析
        Me.MenuItem28.Enabled = True '統計
        Me.MenuItem9.Enabled = True '貸出・履歴
        Me.MenuItem10.Enabled = True '貸出返却
        Me.MenuItem19.Enabled = True '履歴検索
        Me.MenuItem20.Enabled = True '未返資料の編集
        Me.MenuItem22.Enabled = True '未返却催促
        Me.MenuItem24.Enabled = True '個人貸出履歴
        Me.MenuItem17.Enabled = True 'メッセージ登録
        Me.MenuItem59.Enabled = True '利用者管理
        Me.MenuItem60.Enabled = True '名簿
        Me.MenuItem61.Enabled = True '新入生登録
        Me.MenuItem63.Enabled = True 'クラス替え
        Me.MenuItem37.Enabled = True '運用データ管理
        Me.MenuItem38.Enabled = True '基本情報の設定
        Me.MenuItem39.Enabled = True 'マスター管理
        Me.MenuItem43.Enabled = True 'データベースの最適化
        Me.MenuItem44.Enabled = True '保存&復元
        Me.MenuItem45.Enabled = True '書誌データ追録
        Me.MenuItem48.Enabled = True 'ID設定
    End Sub
#End Region

End Class

' A modal message dialog: the caller sets the text and a numeric type, and the type picks which
' pictures load from the images folder under the startup path. Type 1 also starts a timer that
' swaps two pictures every half second. Load records the form in a shared property and puts images
' on the buttons, and Disposed releases all four images. OK returns DialogResult.OK and the quit
' button returns Abort.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class frm_Ex_Msgbox

    ''' <summary>
    ''' InitializeComponent must run here, before any SetMsg assignment, because the setter writes
    ''' straight into txt_Msg.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    '****************************************   Public Variable ******************************************
    Private Shared _frm_Ex_Msgbox_Instance As frm_Ex_Msgbox

    ''' <summary>
    ''' SetImg reads this: 1 animates two pictures, 2 or 3 loads one, and any other value loads
    ''' none.
    ''' </summary>
    Private MsgType As Integer
    Private StrMsg As String
    ''' <summary>
    ''' Timer state: 1 means the next tick shows PB_1 and 2 means it shows PB_2. SetImg resets it to
    ''' 1.
    ''' </summary>
    Private ImgFlg As Integer

    ''' <summary>
    ''' Stays Nothing until a form has loaded, and each later load overwrites it.
    ''' </summary>
    Public Shared Property frm_Ex_MsgboxInstance() As frm_Ex_Msgbox

        Get
            Return frm_Ex_Msgbox._frm_Ex_Msgbox_Instance
        End Get

        Set(ByVal Value As frm_Ex_Msgbox)
            frm_Ex_Msgbox._frm_Ex_Msgbox_Instance = Value
        End Set

    End Property

    Property SetMsg() As String
        Get
            Dim ret_value As String = StrMsg            'プロパティの戻り値を格納するローカル変数

            SetMsg = ret_value
        End Get

        Set(ByVal Value As String)

            StrMsg = Value
            ' The value must not be Nothing, since ToString is called on it.
            txt_Msg.Text = StrMsg.ToString
        End Set
    End Property

    Property SetMsgType() As Integer
        Get
            Dim ret_value As Integer = MsgType            'プロパティの戻り値を格納するローカル変数

            SetMsgType = ret_value
        End Get

        Set(ByVal Value As Integer)

            MsgType = Value
            ' Images load at once, so the type can be set before the form is shown.
            Call SetImg()
        End Set
    End Property
    '----------------------------------------- Form Load -----------------------------------------
    '     機能: フォームロードで呼ばれる
    '     返り: 無し
    'パラメタ: sender     通知元オブジェクト
    '          e          イベント引数
    '---------------------------------------------------------------------------------------------
    Private Sub frm_Ex_Msgbox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        frm_Ex_MsgboxInstance = Me
        '画像ファイルをロード
        Btn_OK.Image = Image.FromFile(Application.StartupPath & "\images\Button_OK.bmp")
        Btn_Quit.Image = Image.FromFile(Application.StartupPath & "\images\Button_Cancel.bmp")
    End Sub

    Private Sub frm_Ex_Msgbox_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Image.FromFile keeps each file locked until its image is disposed.
        If Btn_OK.Image IsNot Nothing Then Btn_OK.Image.Dispose()
        If Btn_Quit.Image IsNot Nothing Then Btn_Quit.Image.Dispose()
        If PB_1.Image IsNot Nothing Then PB_1.Image.Dispose()
        If PB_2.Image IsNot Nothing Then PB_2.Image.Dispose()
    End Sub
    Private Sub SetImg()
        Select Case MsgType
            Case 1
                PB_1.Image = Image.FromFile(Application.StartupPath & "\images\10ウサカメノハシ.bmp")
                PB_2.Image = Image.FromFile(Application.StartupPath & "\images\イエローラインファイアーバード.bmp")
                Timer1.Interval = 500
                Timer1.Enabled = True
            Case 2
                PB_1.Image = Image.FromFile(Application.StartupPath & "\images\ピンクロール.bmp")
            Case 3
                PB_1.Image = Image.FromFile(Application.StartupPath & "\images\ピンクロール.bmp")
        End Select
        ImgFlg = 1
    End Sub
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Trace: ImgFlg 1 shows PB_1 and sets 2, and the next tick shows PB_2 and sets 1, so a
        ' full cycle takes 1000 ms.
        Select Case ImgFlg
            Case 1
                PB_1.Visible = True
                PB_2.Visible = False
                ImgFlg = 2
            Case 2
                PB_1.Visible = False
                PB_2.Visible = True
                ImgFlg = 1
        End Select
    End Sub

    Private Sub Btn_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_OK.Click
        ' Assigning DialogResult closes a modal form, and ShowDialog returns this value.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub Btn_Quit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Quit.Click
        DialogResult = DialogResult.Abort
    End Sub
End Class

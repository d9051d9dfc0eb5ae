' Fixed-size, screen-centered wait dialog that reports progress through a progress bar and message
' label. Set Max before Value, because the bar rejects a value outside its range. Setting Value
' clears the message, so Msg must come after it to stay visible. Setting Title also loads two
' images, starts Timer1 at 300 ms and sets ImgFlg to 1. Cancel returns Abort.
Partial Class frm_Ex_Wait

    Dim ImgFlg As Integer

    Public Sub New()
        MyBase.New()

        'この呼び出しはデザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.StartPosition = FormStartPosition.CenterScreen

    End Sub

    Public Property Max() As Integer
        Get
            Return Me.ProgressBar.Maximum
        End Get
        Set(ByVal Maxnum As Integer)
            Me.ProgressBar.Maximum = Maxnum
        End Set
    End Property

    Public Property Value() As Integer
        Get
            Return Me.ProgressBar.Value
        End Get
        Set(ByVal Valuenum As Integer)
            ' Cleared on every progress update, so a Msg set beforehand disappears.
            Me.lblMsg.Text = ""
            Me.ProgressBar.Value = Valuenum
        End Set
    End Property

    Public WriteOnly Property Msg() As String
        Set(ByVal MsgRtn As String)
            Me.lblMsg.Text = MsgRtn
        End Set
    End Property

    Public WriteOnly Property Title() As String
        Set(ByVal TitleRtn As String)
            Me.Text = TitleRtn
            SetImg()
        End Set
    End Property

    Private Sub SetImg()
        ' Backslashes become forward slashes; FromFile throws if the image file is missing.
        PB_1.Image = Image.FromFile((Application.StartupPath & "\images\Medaka.bmp").Replace("\", "/"))
        PB_2.Image = Image.FromFile((Application.StartupPath & "\images\イエローラインファイアーバード.bmp").Replace("\", "/"))

        Timer1.Interval = 300
        Timer1.Enabled = True

        ImgFlg = 1
    End Sub

    Private Sub fWait_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '　大きさを固定
        Me.MinimumSize = New Size(Me.Width, Me.Height)
        Me.MaximumSize = New Size(Me.Width, Me.Height)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        btn_Cancel.Image = Image.FromFile((Application.StartupPath & "\images\Button_Cancel.bmp").Replace("\", "/"))
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Cancel.Click
        ' On a form shown with ShowDialog, this closes it and returns Abort to the caller.
        Me.DialogResult = System.Windows.Forms.DialogResult.Abort
    End Sub

End Class
